' Shared base for the page view models. It holds the busy flag, the title and a pair of empty
' flags, and raises change notifications through ObservableObject.SetProperty when a value
' actually changes. Derived models set IsBusy around loads and IsEmpty after them.
Imports System.Runtime.CompilerServices
Imports CommunityToolkit.Mvvm.ComponentModel
Imports CommunityToolkit.Mvvm.Input

Namespace ViewModels
	''' <summary>
	''' 核心VIEWMODEL类
	''' </summary>
	Public Class BaseViewModel
		Inherits ObservableObject

		<ObservableProperty>
		Private _isBusy As Boolean = False

		<ObservableProperty>
		Private _title As String = String.Empty

		<ObservableProperty>
		Private _isEmpty As Boolean = False

		<ObservableProperty>
		Private _isNotEmpty As Boolean

		Public Property IsBusy As Boolean
			Get
				Return _isBusy
			End Get
			Set(value As Boolean)
				SetProperty(_isBusy, value, "IsBusy")
			End Set
		End Property

		Public Property Title As String
			Get
				Return _title
			End Get
			Set(value As String)
				SetProperty(_title, value, "Title")
			End Set
		End Property

		Public Property IsEmpty As Boolean
			Get
				Return _isEmpty
			End Get
			Set(value As Boolean)
				' IsNotEmpty is set first, so bindings see it change before IsEmpty. Setting
				' IsNotEmpty directly leaves IsEmpty untouched.
				IsNotEmpty = Not value
				SetProperty(_isEmpty, value, "IsEmpty")
			End Set
		End Property

		Public Property IsNotEmpty As Boolean
			Get
				Return _isNotEmpty
			End Get
			Set(value As Boolean)
				SetProperty(_isNotEmpty, value, "IsNotEmpty")
			End Set
		End Property

	End Class
End Namespace
