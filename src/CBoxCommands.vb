Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>The AutoCAD commands of this plug-in.</summary>
Public Class CBoxCommands
    ''' <summary>ISHIFC2D: imports an IFC file into the active drawing as 2D geometry.</summary>
    <CommandMethod("ISHIFC2D")>
    Public Shared Sub ISHIFC2D()
        Dim func As New AcScriptObjects_ISHIFC2D
        func.initAssembly(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location))
        func.executeFunction(Application.DocumentManager.MdiActiveDocument)
    End Sub
End Class
