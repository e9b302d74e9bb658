''' <summary>
''' Carries the outcome of an operation as a numeric code with optional message, topic and remark,
''' plus two untyped result slots that start as an empty string rather than Nothing.
''' </summary>
Public Class MqttClientResultEntity

    Public Property Topic As String
    Public Property Code As Integer
    Public Property Message As String
    Public Property Remark As Object

    Public Property ResultObject1 As Object = String.Empty
    Public Property ResultObject2 As Object = String.Empty

    Public Sub New()

    End Sub

    Public Sub New(Code As Integer)
        Me.Code = Code
    End Sub
    ''' <summary>
    ''' 操作结果
    ''' </summary>
    Public Sub New(Code As Integer, Message As String)
        Me.Code = Code
        Me.Message = Message
    End Sub

End Class
