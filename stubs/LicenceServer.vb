' Stand-in for TORTERIO's licence server, which can't be had here: it refuses every module.
Namespace TORTERIO.Licensing
    Public Class LicenceServer
        Public Shared Function IsActivated(regAppName As String, regAppId As String, assemblyName As String) As Boolean
            Return False
        End Function
    End Class
End Namespace
