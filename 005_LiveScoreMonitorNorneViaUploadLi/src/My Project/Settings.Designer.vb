Option Strict On
Option Explicit On

Namespace My

    'The settings of Settings.settings. An application-scoped setting is read from the host's
    'configuration file (applicationSettings/LiveScoreMonitor.NorneVia.UploadLiveScores.My.MySettings),
    'else it has the default below.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://NorneVia.com/WebServices/PostLiveResults.asmx")> _
        Public ReadOnly Property LiveScoreMonitor_NorneVia_UploadLiveScores_PostLiveResults() As String
            Get
                Return CType(Me("LiveScoreMonitor_NorneVia_UploadLiveScores_PostLiveResults"), String)
            End Get
        End Property
    End Class
End Namespace
