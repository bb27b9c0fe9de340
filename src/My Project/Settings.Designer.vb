Namespace My

    ''' <summary>
    ''' The user settings of Settings.settings, saved between runs.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SelectedFolder() As String
            Get
                Return CType(Me("SelectedFolder"), String)
            End Get
            Set(ByVal value As String)
                Me("SelectedFolder") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.PC_DMIS_PRT.My.MySettings
            Get
                Return Global.PC_DMIS_PRT.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
