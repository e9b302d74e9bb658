''' <summary>
''' Network connectivity states returned by IJudgeNetWorks.GetNetWorkStatus; Disconnect is the zero
''' default.
''' </summary>
Public Enum ENetWorkStatus
    Disconnect
    Mobile
    Wifi
End Enum
