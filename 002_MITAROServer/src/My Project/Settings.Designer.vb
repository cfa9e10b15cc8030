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

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1999-12-31 00:00:00")>
        Public Property ProgrammErsterStart() As Date
            Get
                Return CType(Me("ProgrammErsterStart"), Date)
            End Get
            Set(value As Date)
                Me("ProgrammErsterStart") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property CallSettingsUpgrade() As Boolean
            Get
                Return CType(Me("CallSettingsUpgrade"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CallSettingsUpgrade") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01 00:00:00")>
        Public Property LizenzLetzterUpdateCheck() As Date
            Get
                Return CType(Me("LizenzLetzterUpdateCheck"), Date)
            End Get
            Set(value As Date)
                Me("LizenzLetzterUpdateCheck") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Normal")>
        Public Property Form1Window() As Global.System.Windows.Forms.FormWindowState
            Get
                Return CType(Me("Form1Window"), Global.System.Windows.Forms.FormWindowState)
            End Get
            Set(value As Global.System.Windows.Forms.FormWindowState)
                Me("Form1Window") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("652")>
        Public Property Form1Height() As Integer
            Get
                Return CType(Me("Form1Height"), Integer)
            End Get
            Set(value As Integer)
                Me("Form1Height") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1088")>
        Public Property Form1Width() As Integer
            Get
                Return CType(Me("Form1Width"), Integer)
            End Get
            Set(value As Integer)
                Me("Form1Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("-1, -1")>
        Public Property Form1LastPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("Form1LastPosition"), Global.System.Drawing.Point)
            End Get
            Set(value As Global.System.Drawing.Point)
                Me("Form1LastPosition") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.MITARO_Server.My.MySettings
            Get
                Return Global.MITARO_Server.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
