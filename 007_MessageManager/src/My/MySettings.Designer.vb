Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property sLastDate() As String
            Get
                Return CType(Me("sLastDate"), String)
            End Get
            Set
                Me("sLastDate") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastVersionWhatsNewShown() As Integer
            Get
                Return CType(Me("LastVersionWhatsNewShown"), Integer)
            End Get
            Set
                Me("LastVersionWhatsNewShown") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Theme() As Integer
            Get
                Return CType(Me("Theme"), Integer)
            End Get
            Set
                Me("Theme") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property bSentAutoComputer() As Boolean
            Get
                Return CType(Me("bSentAutoComputer"), Boolean)
            End Get
            Set
                Me("bSentAutoComputer") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastTeamChatID() As Integer
            Get
                Return CType(Me("LastTeamChatID"), Integer)
            End Get
            Set
                Me("LastTeamChatID") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property UserID() As String
            Get
                Return CType(Me("UserID"), String)
            End Get
            Set
                Me("UserID") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property UserLocationID() As String
            Get
                Return CType(Me("UserLocationID"), String)
            End Get
            Set
                Me("UserLocationID") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property ShowTeamChatNotifications() As Boolean
            Get
                Return CType(Me("ShowTeamChatNotifications"), Boolean)
            End Get
            Set
                Me("ShowTeamChatNotifications") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property ShowTeamChatSystemMessages() As Boolean
            Get
                Return CType(Me("ShowTeamChatSystemMessages"), Boolean)
            End Get
            Set
                Me("ShowTeamChatSystemMessages") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property IsMessageSoundEnabled() As Boolean
            Get
                Return CType(Me("IsMessageSoundEnabled"), Boolean)
            End Get
            Set
                Me("IsMessageSoundEnabled") = Value
            End Set
        End Property
    End Class
End Namespace
