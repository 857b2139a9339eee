Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.HgLoggerPlus.HgLoggerPlus.Properties.Settings
            Get
                Return Global.HgLoggerPlus.HgLoggerPlus.Properties.Settings.Default
            End Get
        End Property
    End Module
End Namespace
