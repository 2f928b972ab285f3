Namespace My

    ''' <summary>
    ''' The program's settings (Settings.settings); user settings are saved when the program closes.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' The user slot last chosen on a multi-user meter.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property SUserNo() As Integer
            Get
                Return CType(Me("SUserNo"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("SUserNo") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.Teldalor.My.MySettings
            Get
                Return Global.Teldalor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
