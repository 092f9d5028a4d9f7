Imports Microsoft.Win32

''' <summary>
''' Reads and writes named values under a key of a registry hive.
''' </summary>
Public Class clsRegistry
    Public ReadOnly HKeyCurrentUser As RegistryKey = Registry.CurrentUser

    ''' <summary>
    ''' Hands the value back through value and returns True; returns False when the key or the
    ''' value is missing.
    ''' </summary>
    Public Function ReadValue(ByVal hive As RegistryKey, ByVal key As String, ByVal name As String, ByRef value As Object) As Boolean
        Using myKey As RegistryKey = hive.OpenSubKey(key)
            If myKey Is Nothing Then
                Return False
            End If
            value = myKey.GetValue(name)
        End Using

        Return value IsNot Nothing
    End Function

    'Creates the key when it is missing
    Public Sub WriteValue(ByVal hive As RegistryKey, ByVal key As String, ByVal name As String, ByVal value As Object)
        Using myKey As RegistryKey = hive.CreateSubKey(key)
            myKey.SetValue(name, value)
        End Using
    End Sub
End Class
