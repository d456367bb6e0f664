Imports System.Windows.Forms

Namespace Global.TORTERIO.TORTERIOTools
    ''' <summary>Messages for the user on the active drawing's command line.</summary>
    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            Undefined
        End Enum

        ''' <summary>Writes text, with the exception's message when one is given; showMessageBox shows it in a message box as well.</summary>
        Public Shared Sub MessageAdd2(text As String, ex As Exception, msgType As MsgTypes, showMessageBox As Boolean, owner As IWin32Window)
            If ex IsNot Nothing Then text &= " " & ex.Message
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & text & vbLf)
            If showMessageBox Then MessageBox.Show(owner, text)
        End Sub
    End Class
End Namespace
