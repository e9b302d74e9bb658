' Lists EqData records of one type passed to the constructor, which also becomes the title.
' LoadItemsCommand runs ExecuteLoadItemsCommand, which refills Items from eqCheckService. It shows
' a short toast and sets IsEmpty when the user is not logged in, when no records come back, or
' when the call fails.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Microsoft.Maui.Controls
Imports EqCheckLib.BLL
Imports EqCheckLib.Services
Imports CommunityToolkit.Mvvm.Input

Namespace ViewModels
	Public Class EqDataViewModel
		Inherits BaseViewModel

		Public Property Items As ObservableCollection(Of EqData)
        Public Property LoadItemsCommand As Command

		Private Property ty As String

		''' <summary>
		''' Always returns True, so the command stays enabled.
		''' </summary>
		Public Function CanExecuteCommand() As Boolean
			Return True
		End Function

        Public Async Function ExecuteLoadItemsCommand() As Task

            If UserLoginInfo.IsLogin = False Then
                IsEmpty = True
                MsgToast.Short("请先登录.")
                Return
            End If

            IsBusy = True

            ' The 0.3-second pause comes after IsBusy is raised and lies outside the Try.
            Await Task.Delay(TimeSpan.FromSeconds(0.3))

            Try
				Items.Clear()
				Dim list As EqData() = Await UserLoginInfo.eqCheckService.getEqDataList(Me.ty)
                If list Is Nothing OrElse list.Count = 0 Then
                    IsEmpty = True
                    MsgToast.Short("未查询到数据.")
                    ' Returning here still runs the Finally block, so IsBusy is reset.
                    Return
                End If
                ' Reached only with at least one record, so IsNotEmpty turns true before rows are
                ' added.
                IsEmpty = False
                For Each item As EqData In list
					Me.Items.Add(item)
				Next

			Catch ex As Exception
                IsEmpty = True
                MsgToast.Short(ex.Message)
			Finally
				IsBusy = False
			End Try
		End Function

		Public Sub New(ByVal _ty As String)
            Try
                Title = _ty
                ty = _ty
                ' Starts as not empty, so IsNotEmpty is true until the first load.
                IsEmpty = False
                Items = New ObservableCollection(Of EqData)()
                LoadItemsCommand = New Command(Async Sub()
                                                   Await ExecuteLoadItemsCommand()
                                               End Sub, AddressOf CanExecuteCommand)
            Catch ex As Exception

            End Try
        End Sub
    End Class
End Namespace
