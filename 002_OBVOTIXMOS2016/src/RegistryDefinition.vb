' Plain data holders describing one registry key path and its named values, each carrying the
' registry data kind used to store it.
Imports Microsoft.Win32

Class RegistryDefinitionValue
    Public Property Name As String
    Public Property Value As Object
    Public Property ValueKind As RegistryValueKind
End Class

Class RegistryDefinition
    Public Property RegistryKey As String
    Public Property RegistryValues As Dictionary(Of String, RegistryDefinitionValue)

End Class
