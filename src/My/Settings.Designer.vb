Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The settings of Settings.settings: the VID/PID strings that clsLsDevices looks for in each
    ''' port's PNPDeviceID.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("VID_04D8&PID_000A")> _
        Public ReadOnly Property iLoadVidPid() As String
            Get
                Return CType(Me("iLoadVidPid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("VID_0403&PID_6001")> _
        Public ReadOnly Property ftdiVidPid() As String
            Get
                Return CType(Me("ftdiVidPid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("VID_04D8&PID_F2C4")> _
        Public ReadOnly Property ds2500VidPid() As String
            Get
                Return CType(Me("ds2500VidPid"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.LoadVUE.My.MySettings
            Get
                Return Global.LoadVUE.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
