<Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Friend Module SettingsAccess

    Friend Function GetSettings() As Global.idxMemObj.My.MySettings
        Return Global.idxMemObj.My.MySettings.Default
    End Function
End Module
