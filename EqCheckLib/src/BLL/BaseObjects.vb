' Equipment check records meant for data binding. EqBaseDataObject holds the shared fields, while
' EqCheckData adds status, description and text colour and EqData adds a line ID. Every setter in
' those three classes goes through SetProperty, so PropertyChanging and PropertyChanged fire only
' when the new value differs from the stored one. EqList is a plain class with no notifications
' and stores Period as an Integer rather than as text.
Imports CommunityToolkit.Mvvm.ComponentModel

Namespace BLL

Public Class EqBaseDataObject
    Inherits ObservableObject

    Property GuidID As String
        Get
            Return _GuidID
        End Get
        Set(ByVal value As String)
            ' The backing field is passed ByRef so SetProperty can compare and write it; every
            ' property below follows the same pattern.
            SetProperty(_GuidID, value)
        End Set
    End Property
    Dim _GuidID As String
    Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            SetProperty(_Name, value)
        End Set
    End Property
    Dim _Name As String
    Property EqID As String
        Get
            Return _EqID
        End Get
        Set(ByVal value As String)
            SetProperty(_EqID, value)
        End Set
    End Property
    Dim _EqID As String
    Property LeftDays As Integer
        Get
            Return _LeftDays
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LeftDays, value)
        End Set
    End Property
    Dim _LeftDays As Integer
    Property PeriodLen As Integer
        Get
            Return _PeriodLen
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PeriodLen, value)
        End Set
    End Property
    Dim _PeriodLen As Integer
    Property Period As String
        Get
            Return _Period
        End Get
        Set(ByVal value As String)
            SetProperty(_Period, value)
        End Set
    End Property
    Dim _Period As String

    Property PeriodImg As String
        Get
            Return _PeriodImg
        End Get
        Set(ByVal value As String)
            SetProperty(_PeriodImg, value)
        End Set
    End Property
    Dim _PeriodImg As String
    Public Property Percent As Double
        Get
            ' Only reads are rounded to two decimals. The field keeps full precision, so 0.12567
            ' is stored and read back as 0.13. SetProperty compares the unrounded values, so a
            ' change is raised even when the rounded result stays the same.
            Return System.Math.Round(_Percent, 2)
        End Get
        Set(value As Double)
            SetProperty(_Percent, value)
        End Set
    End Property
    Dim _Percent As Double
End Class

Public Class EqCheckData
    Inherits EqBaseDataObject

    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            SetProperty(_Status, value)
        End Set
    End Property
    Dim _Status As String
    Public Property Desc As String
        Get
            Return _Desc
        End Get
        Set(ByVal value As String)
            SetProperty(_Desc, value)
        End Set
    End Property
    Dim _Desc As String
    Public Property TextColor As String
        Get
            Return _TextColor
        End Get
        Set(ByVal value As String)
            SetProperty(_TextColor, value)
        End Set
    End Property
    Dim _TextColor As String
End Class

Public Class EqData
    Inherits EqBaseDataObject

    Property LineID As String
        Get
            Return _LineID
        End Get
        Set(ByVal value As String)
            SetProperty(_LineID, value)
        End Set
    End Property
    Dim _LineID As String

End Class

''' <summary>
''' Unlike the classes above, it raises no change notifications, and Period holds an Integer where
''' EqBaseDataObject keeps a String Period beside an Integer PeriodLen.
''' </summary>
Public Class EqList
    Public Property GuidID As String
    Public Property EqID As String
    Public Property Name As String
    Public Property LineID As String
    Public Property LeftDays As Integer
    Public Property Period As Integer
    Public Property Percent As Double

End Class

End Namespace
