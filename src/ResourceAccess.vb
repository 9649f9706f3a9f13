Imports System.Resources
Imports System.Globalization

'''<summary>
'''  A strongly-typed resource module, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module ResourceAccess

    Private resourceMan As ResourceManager

    Private resourceCulture As CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this module.
    '''</summary>
    Friend Function GetResourceManager() As ResourceManager
        ' The manager is created on the first call and reused after that.
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            ' The base name must match the embedded resource name in this assembly. A mismatch
            ' fails at lookup time, not here.
            Dim temp As ResourceManager = New ResourceManager("balloon_sign_warning", GetType(ResourceAccess).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    '''<summary>
    '''  Returns the culture used for resource lookups.
    '''</summary>
    Friend Function GetResourceCulture() As CultureInfo
        ' Returns Nothing until SetResourceCulture is called.
        Return resourceCulture
    End Function

    '''<summary>
    '''  Sets the culture used for resource lookups.
    '''</summary>
    Friend Sub SetResourceCulture(ByVal value As CultureInfo)
        resourceCulture = value
    End Sub
End Module
