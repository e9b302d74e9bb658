Imports CommunityToolkit.Maui.Alerts
Imports CommunityToolkit.Maui.Core

Public Class MsgToast
    ''' <summary>
    ''' This is an Async Sub, so callers get control back at the first Await and cannot await or
    ''' catch anything from the toast.
    ''' </summary>
    Public Shared Async Sub [Short](msg As String)

        ' 弹出时长和文本大小。和传统使用模式一样。最后一个是代表文本大小的
        Dim toastAlert = Toast.Make(msg, ToastDuration.Short, 12)
        ' The token source exists only inside this call, so nothing outside can cancel the toast.
        Dim tokenSource = New System.Threading.CancellationTokenSource()
        Await toastAlert.Show(tokenSource.Token)

    End Sub

    ''' <summary>
    ''' Same flow as Short, but uses ToastDuration.Long for a longer display.
    ''' </summary>
    Public Shared Async Sub [Long](msg As String)

        ' 弹出时长和文本大小。和传统使用模式一样。最后一个是代表文本大小的
        Dim toastAlert = Toast.Make(msg, ToastDuration.Long, 12)
        ' As in Short, the token source is local and is never cancelled.
        Dim tokenSource = New System.Threading.CancellationTokenSource()
        Await toastAlert.Show(tokenSource.Token)
    End Sub

End Class
