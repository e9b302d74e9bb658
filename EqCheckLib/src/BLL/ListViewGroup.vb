' Observable collection of T carrying a title and short name; neither of those two notifies on
' change.
Imports System.Collections.ObjectModel

Namespace BLL

Public Class ListViewGroup(Of T)
    Inherits ObservableCollection(Of T)

    Public Property GroupTitle As String
    Public Property ShortName As String

End Class

End Namespace
