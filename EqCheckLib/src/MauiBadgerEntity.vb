''' <summary>
''' Holds a count, a title and a text as plain settable properties.
''' </summary>
Public Class MauiBadgerEntity
    Public Property Count As Integer
    Public Property Title As String
    Public Property Text As String


End Class
