' Three-level defect tree: a defect description holds root causes in an array, and each root cause
' holds corrective actions. All three share an ID, node text and an order from DefectBase.
Namespace BLL.TS
Public Class DefectBase

    Property GuidID As String

    Property Node As String

    Property Order As Integer

End Class


Public Class DefectDescList
    Inherits DefectBase

    Property EqID As String

    Property Children As RootCauseList()
End Class

Public Class RootCauseList
    Inherits DefectBase
    Property DefectType As String

    Property KeyWord1 As String
    Property KeyWord2 As String
    Property KeyWord3 As String

    Property Children As CorrectActionList()
End Class

Public Class CorrectActionList
    Inherits DefectBase

End Class

End Namespace
