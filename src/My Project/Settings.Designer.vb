Namespace My

    ''' <summary>
    ''' The plug-in's settings (My Project/Settings.settings): the layer of a block's largest outline and
    ''' the prefix of the attribute columns.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("INFO")>
        Public ReadOnly Property as_InfoLayer() As String
            Get
                Return CType(Me("as_InfoLayer"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("ATT_")>
        Public ReadOnly Property as_AttFieldPref() As String
            Get
                Return CType(Me("as_AttFieldPref"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.TORTERIO.BrinoRo.My.MySettings
            Get
                Return Global.TORTERIO.BrinoRo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
