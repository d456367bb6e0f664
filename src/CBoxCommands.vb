Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Public Class CBoxCommands
    <CommandMethod("ISHIFC2D")>
    Public Shared Sub ISHIFC2D()
        Dim func As New AcScriptObjects_ISHIFC2D
        ' initAssembly receives this DLL's folder before executeFunction runs on the active
        ' drawing; neither Boolean result is checked.
        func.initAssembly(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location))
        func.executeFunction(Application.DocumentManager.MdiActiveDocument)
    End Sub
End Class
