Imports System.Windows.Input

Namespace ViewModels
''' <summary>
''' View model for the About page. It sets only its title and exposes a command property.
''' </summary>
Public Class AboutViewModel
    Inherits BaseViewModel
    Public Sub New()
        Title = "关于"
    End Sub

    Public Property OpenWebCommand As ICommand

End Class
End Namespace
