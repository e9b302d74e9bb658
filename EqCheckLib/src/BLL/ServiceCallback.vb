' Carries a result string and a description; both are plain auto-properties.
Namespace BLL

Public Class ServiceCallback

    Property Result As String

    Property DESC As String

End Class

End Namespace
