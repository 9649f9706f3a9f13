''' <summary>
''' Gives the library's code the My.Computer object (file system access).
''' </summary>
Friend Module MyServices2
    Friend Function GetComputer() As Microsoft.VisualBasic.Devices.Computer
        Return My.Computer
    End Function
End Module
