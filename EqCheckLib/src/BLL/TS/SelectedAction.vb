' Plain record of a chosen action with its ID, description, cause and action text.
Namespace BLL.TS
Public Class SelectedAction

    Public Property actionId As String
    Public Property desc As String
    Public Property cause As String
    Public Property action As String

End Class

End Namespace
