Imports System.Configuration

Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        <UserScopedSetting, DefaultSettingValue("")>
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
