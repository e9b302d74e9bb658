' Asynchronous contract for the equipment-check backend: login, then lookups of equipment info,
' data lists, check records, the province list and defect descriptions. RegisterViewModel reaches
' it through UserLoginInfo.eqCheckService and builds its province tree from getProvList.
Imports EqCheckLib.BLL
Imports EqCheckLib.BLL.TS

Public Interface IEqCheckService

    '登录验证
    Function Login(ByVal userName As String, ByVal userPwd As String) As Task(Of UserLoginCallback)

    Function getEqInfo(ByVal objId As String) As Task(Of EqInfo)

    Function getEqDataList(ByVal ty As String) As Task(Of EqData())

    Function getEqCheckList(ByVal eqId As String) As Task(Of EqCheckData())

    Function getProvList() As Task(Of ProvList())

    Function getTSList(ByVal EqId As String) As Task(Of DefectDescList())

End Interface
