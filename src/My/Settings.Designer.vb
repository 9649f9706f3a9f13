Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.idxMemObj.My.MySettings
            Get
                Return Global.idxMemObj.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
