' Licence-server stand-in: the maker's licence server can't be had here, so it refuses every module.
Namespace TORTERIO.TORTERIOLicensing
    Public Module LicenceServer
        Public Function IsModuleActivated(regAppName As String, regAppID As String, assemblyName As String) As Boolean
            Return False
        End Function
    End Module
End Namespace
