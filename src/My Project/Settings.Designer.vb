Namespace My
    ''' <summary>The user's settings of this plug-in.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        ''' <summary>The IFC file that ISHIFC2D imported last.</summary>
        <Global.System.Configuration.UserScopedSetting, Global.System.Configuration.DefaultSettingValue("")>
        Public Property IFCFile2DSelectedPreviously As String
            Get
                Return CType(Me("IFCFile2DSelectedPreviously"), String)
            End Get
            Set(value As String)
                Me("IFCFile2DSelectedPreviously") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
