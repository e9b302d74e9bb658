' Plain pair of an equipment ID and its name.
Namespace BLL.TS
Public Class EqInfo

    Public Property ID As String

    Public Property Name As String

End Class
End Namespace
