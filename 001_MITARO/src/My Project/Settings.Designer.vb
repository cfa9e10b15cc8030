Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Normal")>
        Public Property FrmEDokuWindow() As Global.System.Windows.Forms.FormWindowState
            Get
                Return CType(Me("FrmEDokuWindow"), Global.System.Windows.Forms.FormWindowState)
            End Get
            Set(value As Global.System.Windows.Forms.FormWindowState)
                Me("FrmEDokuWindow") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("800")>
        Public Property FrmEDokuHeight() As Integer
            Get
                Return CType(Me("FrmEDokuHeight"), Integer)
            End Get
            Set(value As Integer)
                Me("FrmEDokuHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1180")>
        Public Property FrmEDokuWidth() As Integer
            Get
                Return CType(Me("FrmEDokuWidth"), Integer)
            End Get
            Set(value As Integer)
                Me("FrmEDokuWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("-1, -1")>
        Public Property FrmEDokuLastPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("FrmEDokuLastPosition"), Global.System.Drawing.Point)
            End Get
            Set(value As Global.System.Drawing.Point)
                Me("FrmEDokuLastPosition") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ZeitenBeiEinheiten() As Boolean
            Get
                Return CType(Me("ZeitenBeiEinheiten"), Boolean)
            End Get
            Set(value As Boolean)
                Me("ZeitenBeiEinheiten") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property EDokuTermineUeberwachen() As Boolean
            Get
                Return CType(Me("EDokuTermineUeberwachen"), Boolean)
            End Get
            Set(value As Boolean)
                Me("EDokuTermineUeberwachen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property EDokuTTS() As Boolean
            Get
                Return CType(Me("EDokuTTS"), Boolean)
            End Get
            Set(value As Boolean)
                Me("EDokuTTS") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Details")>
        Public Property FrmTELEinhListstyle() As Global.System.Windows.Forms.View
            Get
                Return CType(Me("FrmTELEinhListstyle"), Global.System.Windows.Forms.View)
            End Get
            Set(value As Global.System.Windows.Forms.View)
                Me("FrmTELEinhListstyle") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.MITARO.My.MySettings
            Get
                Return Global.MITARO.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
