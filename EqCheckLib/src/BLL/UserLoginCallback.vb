' Plain record of user ID, login ID, status and message strings.
Namespace BLL

Public Class UserLoginCallback

    Public Property UserID As String

    Public Property LoginID As String
    Public Property Status As String

    Public Property Message As String

End Class

End Namespace
