Imports System.Windows.Forms

Namespace Global.TORTERIO.TORTERIOTools
    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            Undefined
        End Enum

        ' Writes text and the exception's message on the command line.
        Public Shared Sub MessageAdd2(text As String, ex As Exception, msgType As MsgTypes, showMessageBox As Boolean, owner As IWin32Window)
            If ex IsNot Nothing Then text &= " " & ex.Message
            ' Line feeds on both sides keep the text on a line of its own. The text goes to the
            ' active document's editor, so a document must be open.
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & text & vbLf)
            ' The message box repeats the same text and is owned by owner.
            If showMessageBox Then MessageBox.Show(owner, text)
        End Sub
    End Class
End Namespace
