''' <summary>
''' Abstraction that reports the current connectivity as an ENetWorkStatus value.
''' </summary>
Public Interface IJudgeNetWorks
    Function GetNetWorkStatus() As ENetWorkStatus
End Interface
