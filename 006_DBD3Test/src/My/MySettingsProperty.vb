Namespace My

    ''' <summary>
    ''' HideModuleName lets code write My.Settings; the property returns the shared Default
    ''' instance.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.DBD3Test.My.MySettings
            Get
                Return Global.DBD3Test.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
