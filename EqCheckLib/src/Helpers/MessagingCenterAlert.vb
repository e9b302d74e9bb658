' Holds the text for an alert (title, message, cancel label) and an Action callback stored in
' OnCompleted.
Imports CommunityToolkit.Mvvm.Messaging
Imports CommunityToolkit.Mvvm.Messaging.Messages

Namespace Helpers

Public Class MessagingCenterAlert

    Public Shared Sub Init()

    End Sub

    Public Property Title As String

    Public Property Message As String

    Public Property Cancel As String

    Public Property OnCompleted As Action

End Class

End Namespace
