Namespace My

    ''' <summary>
    ''' My.Settings: the default instance of MySettings (MySettings.Designer.vb).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.DSLS.My.MySettings
            Get
                Return Global.DSLS.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
