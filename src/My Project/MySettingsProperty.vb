Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.LFS_MSNStat.Settings
            Get
                ' Hands back Settings.Default, the instance that the Settings class exposes, so
                ' every My.Settings access goes through it.
                Return Global.LFS_MSNStat.Settings.Default
            End Get
        End Property
    End Module
End Namespace
