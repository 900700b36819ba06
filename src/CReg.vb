''' <summary>
''' Registry reader used by GetApplicationPath. It hands on to Utilities.GetRegistryValue and
''' its HKEY_LOCAL_MACHINE value.
''' </summary>
Class CReg
    Public ReadOnly Property HKeyLocalMachine() As Integer
        Get
            Return HKEY_LOCAL_MACHINE
        End Get
    End Property

    Public Function ReadValue(ByVal hKey As Integer, ByVal KeyName As String, ByVal ValueName As String, Optional ByVal DefaultValue As Object = Nothing) As Object
        Return GetRegistryValue(hKey, KeyName, ValueName, DefaultValue)
    End Function
End Class
