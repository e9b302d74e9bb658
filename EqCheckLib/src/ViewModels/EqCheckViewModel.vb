' Lists the check records for one equipment id, which also becomes the title. LoadItemsCommand
' runs ExecuteLoadItemsCommand, which refills Items from eqCheckService. It sets IsEmpty when the
' user is not logged in, when nothing comes back, or when the call throws.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Microsoft.Maui.Controls
Imports EqCheckLib.BLL
Imports EqCheckLib.Services

Namespace ViewModels
	Public Class EqCheckViewModel
		Inherits BaseViewModel

		Public Property Items As ObservableCollection(Of EqCheckData)
        Public Property LoadItemsCommand As Command
        Public Property EqId As String


        Private Async Function ExecuteLoadItemsCommand() As Task

            ' Triggers that arrive while a load is running are ignored, so Clear and Add never
            ' interleave on Items.
            If IsBusy Then
				Return
			End If

            ' When not logged in, the page is flagged empty without any message.
            If UserLoginInfo.IsLogin = False Then
                IsEmpty = True
                Return
            End If

            IsBusy = True
            IsEmpty = False

			Try
				' Items is cleared before the request, so a failed load shows an empty list rather
				' than stale rows.
				Items.Clear()
				Dim list As EqCheckData() = Await UserLoginInfo.eqCheckService.getEqCheckList(EqId)
                If list Is Nothing OrElse list.Count = 0 Then
                    IsEmpty = True
                Else
                    For Each item As EqCheckData In list
                        Me.Items.Add(item)
                    Next
                End If

			Catch ex As Exception
                IsEmpty = True
                ' The exception message is shown briefly and the list stays empty.
                MsgToast.Short(ex.Message)
			Finally
				IsBusy = False
			End Try
		End Function


		Public Sub New(ByVal eqId As String)
            Me.EqId = eqId
            Title = eqId

            Items = New ObservableCollection(Of EqCheckData)()
			LoadItemsCommand = New Command(Async Sub()
                                           Await ExecuteLoadItemsCommand()
                                       End Sub)

        End Sub
    End Class
End Namespace
