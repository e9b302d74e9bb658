' Observable base carrying creation and update timestamps plus a version string; these
' auto-properties raise no change notifications.
Imports CommunityToolkit.Mvvm.ComponentModel

Namespace BLL
Public Class BaseDataObject
    Inherits ObservableObject

    Public Property CreatedAt As System.DateTimeOffset

    Public Property UpdatedAt As System.DateTimeOffset

    Public Property AzureVersion As String

End Class

End Namespace
