' Observable counterparts of the defect tree classes; unlike them, no level holds a Children
' array, so any nesting must be kept elsewhere. Setters of the base class and EqID route through
' SetProperty and raise change events only when the value differs.
Imports CommunityToolkit.Mvvm.ComponentModel

Namespace BLL.TS
Public Class ObservableDefectBase
    Inherits ObservableObject

    Property GuidID As String
        Get
            Return _GuidID
        End Get
        Set(ByVal value As String)
            SetProperty(_GuidID, value)
        End Set
    End Property
    Dim _GuidID As String

    Property Node As String
        Get
            Return _Node
        End Get
        Set(ByVal value As String)
            SetProperty(_Node, value)
        End Set
    End Property
    Dim _Node As String

    Property Order As Integer
        Get
            Return _Order
        End Get
        Set(value As Integer)
            SetProperty(_Order, value)
        End Set
    End Property
    Dim _Order As Integer

End Class


Public Class ObservableDefectDescList
    Inherits ObservableDefectBase

    Property EqID As String
        Get
            Return _EqID
        End Get
        Set(ByVal value As String)
            SetProperty(_EqID, value)
        End Set
    End Property
    Dim _EqID As String

End Class

Public Class ObservableRootCauseList
    Inherits ObservableDefectBase

    ''' <summary>
    ''' DefectType and the three keywords are auto-properties that bypass SetProperty, so changing
    ''' them raises no PropertyChanged and bound views won't refresh.
    ''' </summary>
    Property DefectType As String

    Property KeyWord1 As String
    Property KeyWord2 As String
    Property KeyWord3 As String

End Class

Public Class ObservableCorrectActionList
    Inherits ObservableDefectBase

End Class
End Namespace
