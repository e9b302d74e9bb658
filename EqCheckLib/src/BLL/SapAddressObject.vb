' Province, city and area address tree in two forms. ProvList and CityList hold their children in
' arrays, while the Observable variants hold ObservableCollections and expose a Count.
Imports System.Collections.ObjectModel

Namespace BLL
Public Class AreaList
    Public Property Node As String
    Public Property Postcode As String
End Class

Public Class CityList
    Property Node As String
    Property Children As AreaList()
End Class

Public Class ProvList
    Property Node As String
    Property Index As String
    Property First As String

    Public Property Children As CityList()

End Class

Public Class ObservableCityList
    Property Node As String
    ''' <summary>
    ''' Count is computed from Children on each read, not stored, so Children must be set before
    ''' Count is read.
    ''' </summary>
    ReadOnly Property Count As Integer
        Get
            Return Children.Count
        End Get
    End Property
    Public Property Children As ObservableCollection(Of AreaList)

End Class

Public Class ObservableProvList
    Property Node As String
    Property Index As String
    Property First As String
    ReadOnly Property Count As Integer
        Get
            Return Children.Count
        End Get
    End Property
    Public Property Children As ObservableCollection(Of ObservableCityList)

End Class
End Namespace
