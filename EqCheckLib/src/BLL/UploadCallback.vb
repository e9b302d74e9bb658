' Result and description strings, with lower-case names unlike ServiceCallback.
Namespace BLL

Public Class UploadCallback

    Public Property result As String

    Public Property desc As String

End Class

End Namespace
