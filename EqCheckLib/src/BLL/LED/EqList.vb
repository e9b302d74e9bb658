' Plain equipment record kept apart from BLL.EqList by its namespace; eqId and stat use the EqType
' and EqStatus types.
Namespace BLL.LED
Public Class EqList

    Public Property lineId As String

    Public Property eqId As EqType

    Public Property stat As EqStatus

    Public Property std As Integer

    Public Property h_std As Integer

    Public Property d_std As Integer

    Public Property h_val As Integer

    Public Property d_val As Integer

    Public Property stock As Integer

End Class
End Namespace
