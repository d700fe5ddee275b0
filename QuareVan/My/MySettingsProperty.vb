Namespace My
    ''' <summary>Gives the project's settings as My.Settings.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeyword("My.Settings")>
        Friend ReadOnly Property Settings() As MySettings
            Get
                ' Reads go straight to MySettings.Default; this property creates or caches no
                ' settings object of its own.
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
