' Detail model for one EqCheckData record, titled with its name. It uploads a check photo with its
' status and description to the logged-in server.
Imports EqCheckLib.BLL
Imports EqCheckLib.Services
Imports CommunityToolkit.Mvvm.Input

Namespace ViewModels
	Public Class EqCheckDetailViewModel
		Inherits BaseViewModel
		Public Property Item As EqCheckData

        Public Sub New(Optional item As EqCheckData = Nothing)
            Title = item?.Name
            Me.Item = item
        End Sub


        Public Async Function PhotoSaveCommand(id As String, fp As String, status As String, desc As String) As Task(Of UploadCallback)

            ' A second call while one upload runs returns Nothing, so callers must handle a null
            ' callback.
            If IsBusy Then
                Return Nothing
            End If

            IsBusy = True

			Try
                ' The doubled braces survive interpolation as {0} to {3} for String.Format. Only
                ' the description is URL-encoded.
                Dim url = $"http://{UserLoginInfo.ServerIP}/handler/uploadHandler.ashx?opt=check&eqId={{0}}&status={{1}}&DESC={{2}}&HMAC={{3}}"
                Return Await EqListCenter.UploadFileAsync(String.Format(url, id, status, System.Web.HttpUtility.UrlEncode(desc), UserLoginInfo.HMAC), fp)

            Catch ex As Exception
                ' Failures come back as a FAIL callback carrying the message instead of throwing.
                Return New UploadCallback() With {.result = "FAIL", .desc = ex.Message}
            Finally
                IsBusy = False
            End Try

        End Function

	End Class
End Namespace
