' Loads the province, city and area hierarchy from the logged-in user's check service and exposes
' it in two forms. Items is a flat list used for postcode lookup. ItemSource groups provinces by
' their Index, and IndexList holds the distinct index keys in the same order. LoadItemsCommand
' runs the load. IsBusy blocks re-entry, and IsEmpty marks the not-logged-in, empty-data and
' failure cases.
Imports CommunityToolkit.Mvvm.ComponentModel
Imports EqCheckLib.BLL
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel
Imports Microsoft.Maui.Controls

Namespace ViewModels
Public Class RegisterViewModel
    Inherits BaseViewModel


    ''' <summary>
    ''' Every province in source order, each rebuilt with observable children; getFullName searches
    ''' only this list.
    ''' </summary>
    Public Property Items As ObservableCollection(Of ObservableProvList)

    ''' <summary>
    ''' One group per distinct province Index, holding its own ObservableProvList wrappers that are
    ''' separate from the ones in Items.
    ''' </summary>
    Public Property ItemSource As ObservableCollection(Of ListViewGroup(Of ObservableProvList))

    ''' <summary>
    ''' Distinct Index values in order of first appearance, which matches the group order of
    ''' ItemSource because both are built from the same sequence.
    ''' </summary>
    Public Property IndexList As ObservableCollection(Of String)

    Public Property LoadItemsCommand As Command

    ''' <summary>
    ''' Searches only Items, so a postcode is found only after a load has filled it; the result
    ''' joins province, city and area names as "A, B, C", or is empty for a postcode not found.
    ''' </summary>
    Public Function getFullName(Postcode As String) As String
        ' Nested From clauses flatten the province, city and area levels; FirstOrDefault takes the
        ' earliest match, so a duplicate postcode resolves to the first province loaded.
        Dim res = From prov In Items
                  From city In prov.Children
                  From area In city.Children
                  Where area.Postcode = Postcode
                  Select prov, city, area

        Dim found = res.FirstOrDefault()
        If found Is Nothing Then Return String.Empty

        Return $"{found.prov.Node}, {found.city.Node}, {found.area.Node}"
    End Function

    Private Async Function ExecuteLoadItemsCommand() As Task
        ' A repeated invocation while a load is running returns at once instead of clearing the
        ' collections mid-build.
        If IsBusy Then
            Return
        End If


        ' Without a login there is no service to call, so the view is marked empty and IsBusy is
        ' never set.
        If Not UserLoginInfo.IsLogin Then
            IsEmpty = True
            Return
        End If

        IsBusy = True
        Try
            ' Clearing all three collections first means a failed reload leaves them empty or
            ' partial rather than stale.
            Items.Clear()
            IndexList.Clear()
            ItemSource.Clear()

            Dim data = Await UserLoginInfo.eqCheckService.getProvList()
            ' A null or empty result is turned into an exception, so the catch block handles it
            ' like a service failure: IsEmpty is set and the message is toasted.
            If data Is Nothing OrElse data.Count = 0 Then Throw New Exception("数据源为空，请检查。")

            IsEmpty = False

            ' For example, provinces with Index values A, B, A yield A, B.
            Dim Indexs = (From d In data Select d.Index).Distinct().ToArray()
            For Each index In Indexs
                IndexList.Add(index)
            Next

            ' Groups keep source order, so A, B, A gives group A with the first and third
            ' provinces, then group B.
            Dim group = From d In data
                        Group d By Key = d.Index Into g = Group
                        Select Index = Key, g

            For Each item In group
                Dim e = New ListViewGroup(Of ObservableProvList) With {
                    .GroupTitle = item.Index,
                    .ShortName = item.Index
                }
                For Each prov In item.g
                    Dim p = New ObservableProvList With {
                        .Node = prov.Node,
                        .Index = prov.Index,
                        .First = prov.First,
                        .Children = New ObservableCollection(Of ObservableCityList)
                    }
                    For Each city In prov.Children
                        Dim c = New ObservableCityList With {
                            .Node = city.Node,
                            .Children = New ObservableCollection(Of AreaList)
                        }
                        For Each area In city.Children
                            c.Children.Add(area)
                        Next

                        p.Children.Add(c)
                    Next
                    e.Add(p)
                Next
                ItemSource.Add(e)
            Next

            ' Builds a second tree for Items, with new province and city wrappers distinct from
            ' those placed in ItemSource.
            For Each prov In data
                Dim p = New ObservableProvList With {
                    .Node = prov.Node,
                    .Index = prov.Index,
                    .First = prov.First,
                    .Children = New ObservableCollection(Of ObservableCityList)
                }
                For Each city In prov.Children
                    Dim c = New ObservableCityList With {
                        .Node = city.Node,
                        .Children = New ObservableCollection(Of AreaList)
                    }
                    For Each area In city.Children
                        c.Children.Add(area)
                    Next

                    p.Children.Add(c)
                Next
                Items.Add(p)
            Next

        Catch ex As Exception
            ' Whatever was added before the failure stays in the collections.
            IsEmpty = True
            MsgToast.Short(ex.Message)

        Finally
            ' Reset in Finally, so a failed load does not block later ones.
            IsBusy = False

        End Try

    End Function

    Public Sub New()
        ' The collections are created only here and afterwards only cleared and refilled, so
        ' bindings to them stay attached.
        IsEmpty = False
        Items = New ObservableCollection(Of ObservableProvList)
        ItemSource = New ObservableCollection(Of ListViewGroup(Of ObservableProvList))
        IndexList = New ObservableCollection(Of String)

        ' Command takes a Sub, so the load runs without being awaited by the caller;
        ' ExecuteLoadItemsCommand handles its own errors inside its Try block.
        LoadItemsCommand = New Command(
                Async Sub()
                    Await ExecuteLoadItemsCommand()

                End Sub)
    End Sub
End Class

End Namespace
