Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        'Mono's settings provider writes a setting that still holds its default back empty, and on Upgrade writes
        'every setting empty: so each value is set before it is saved, and there is nothing to upgrade from on Mono.
        Protected Overrides Sub OnSettingsSaving(sender As Object, e As Global.System.ComponentModel.CancelEventArgs)
            For Each value As Global.System.Configuration.SettingsPropertyValue In Me.PropertyValues
                value.PropertyValue = value.PropertyValue
            Next
            MyBase.OnSettingsSaving(sender, e)
        End Sub

        Public Overrides Sub Upgrade()
            If Global.System.Type.GetType("Mono.Runtime") Is Nothing Then MyBase.Upgrade()
        End Sub

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property UpgradeRequired() As Boolean
            Get
                Return CType(Me("UpgradeRequired"), Boolean)
            End Get
            Set
                Me("UpgradeRequired") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property ServerIP() As String
            Get
                Return CType(Me("ServerIP"), String)
            End Get
            Set
                Me("ServerIP") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("30000")>
        Public Property ServerPort() As String
            Get
                Return CType(Me("ServerPort"), String)
            End Get
            Set
                Me("ServerPort") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("30001")>
        Public Property ServerSSLPort() As String
            Get
                Return CType(Me("ServerSSLPort"), String)
            End Get
            Set
                Me("ServerSSLPort") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("30002")>
        Public Property WebsocketPort() As String
            Get
                Return CType(Me("WebsocketPort"), String)
            End Get
            Set
                Me("WebsocketPort") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property UseSSL() As Boolean
            Get
                Return CType(Me("UseSSL"), Boolean)
            End Get
            Set
                Me("UseSSL") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("admin")>
        Public Property Username() As String
            Get
                Return CType(Me("Username"), String)
            End Get
            Set
                Me("Username") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("admin")>
        Public Property Password() As String
            Get
                Return CType(Me("Password"), String)
            End Get
            Set
                Me("Password") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property UpdateInS() As Integer
            Get
                Return CType(Me("UpdateInS"), Integer)
            End Get
            Set
                Me("UpdateInS") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property StartingReaderNumber() As Integer
            Get
                Return CType(Me("StartingReaderNumber"), Integer)
            End Get
            Set
                Me("StartingReaderNumber") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property SendActivityInSeconds() As Integer
            Get
                Return CType(Me("SendActivityInSeconds"), Integer)
            End Get
            Set
                Me("SendActivityInSeconds") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property NumReadersToAdd() As Integer
            Get
                Return CType(Me("NumReadersToAdd"), Integer)
            End Get
            Set
                Me("NumReadersToAdd") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CheckDataMatches() As Boolean
            Get
                Return CType(Me("CheckDataMatches"), Boolean)
            End Get
            Set
                Me("CheckDataMatches") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ShowChecksums() As Boolean
            Get
                Return CType(Me("ShowChecksums"), Boolean)
            End Get
            Set
                Me("ShowChecksums") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property InMemoryDB() As Boolean
            Get
                Return CType(Me("InMemoryDB"), Boolean)
            End Get
            Set
                Me("InMemoryDB") = Value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ManyReadersTestApp.My.MySettings
            Get
                Return Global.ManyReadersTestApp.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
