Namespace My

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
        Public Property LastPath() As String
            Get
                Return CType(Me("LastPath"), String)
            End Get
            Set
                Me("LastPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastInterval() As Integer
            Get
                Return CType(Me("LastInterval"), Integer)
            End Get
            Set
                Me("LastInterval") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastX() As Integer
            Get
                Return CType(Me("LastX"), Integer)
            End Get
            Set
                Me("LastX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastY() As Integer
            Get
                Return CType(Me("LastY"), Integer)
            End Get
            Set
                Me("LastY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastW() As Integer
            Get
                Return CType(Me("LastW"), Integer)
            End Get
            Set
                Me("LastW") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastH() As Integer
            Get
                Return CType(Me("LastH"), Integer)
            End Get
            Set
                Me("LastH") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.Bookmap_Pressure_Screenshots.My.MySettings
            Get
                Return Global.Bookmap_Pressure_Screenshots.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
