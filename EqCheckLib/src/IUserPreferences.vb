''' <summary>
''' String key-value store: set a value under a key, read it back, or delete it.
''' </summary>
Public Interface IUserPreferences
    Sub SetString(ByVal key As String, ByVal value As String)
    Function GetString(ByVal key As String) As String
    Sub DeleteString(ByVal key As String)
End Interface
