Namespace My

    ''' <summary>
    ''' The user settings of My Project\Settings.settings: the sick-leave print window's last
    ''' printer index (TPNyomtDest) and alignment (TPNyomtAlign, 0 centred, 1 not).
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        ''' <summary>The one settings object.</summary>
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Alignment of the sick-leave print: "0" centred, "1" not.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property TPNyomtAlign() As String
            Get
                Return CType(Me("TPNyomtAlign"), String)
            End Get
            Set(value As String)
                Me("TPNyomtAlign") = value
            End Set
        End Property

        ''' <summary>Index of the printer chosen for the sick-leave print.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property TPNyomtDest() As String
            Get
                Return CType(Me("TPNyomtDest"), String)
            End Get
            Set(value As String)
                Me("TPNyomtDest") = value
            End Set
        End Property
    End Class

    ''' <summary>My.Settings: the project's settings object.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Nucleus.My.MySettings
            Get
                Return Global.Nucleus.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
