' Menu entry: display name, URL, image and the Type it targets.
Namespace BLL
Public Class MenuModel

    Public Property Name As String
    Public Property Url As String
    Public Property Image As String
    Public Property TargetType As Type

End Class
End Namespace
