Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        ''' <summary>
        ''' Returns the shared MySettings.Default instance, so every My.Settings use in the program
        ''' reads and writes the same values.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.CAREWare_CMS_File_Manager.My.MySettings
            Get
                Return Global.CAREWare_CMS_File_Manager.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
