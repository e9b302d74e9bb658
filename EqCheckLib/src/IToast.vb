''' <summary>
''' Abstraction for showing a message as either a short or a long toast.
''' </summary>
Public Interface IToast
    Sub ToastShort(ByVal msg As String)
    Sub ToastLong(ByVal msg As String)
End Interface
