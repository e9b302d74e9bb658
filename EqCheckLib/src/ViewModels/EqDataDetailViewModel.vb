' Holds one EqData record for a detail page and uses its name as the title; Title is Nothing when
' no record is given.
Imports EqCheckLib.BLL
Imports EqCheckLib.Services
Imports CommunityToolkit.Mvvm.Input

Namespace ViewModels
    Public Class EqDataDetailViewModel
        Inherits BaseViewModel
        Public Property Item As EqData

        Public Sub New(Optional item As EqData = Nothing)
            Title = item?.Name
            Me.Item = item
        End Sub

    End Class
End Namespace
