Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports mshtml
Imports Normelia.A2.WpfUIControls

Partial Public Class TBrowser
	Inherits UserControl

	''' <summary>
	''' Changes to this property call OnLocationUrlChanged, which navigates to the URL once the
	''' control is loaded; it navigates on Loaded too, and when the data context raises "LocationUrl".
	''' </summary>
	Public Shared ReadOnly LocationUrlProperty As DependencyProperty = DependencyProperty.Register(PName.LocationUrlProperty, GetType(String), GetType(TBrowser), New PropertyMetadata(New PropertyChangedCallback(AddressOf OnLocationUrlChanged)))
	Public Property LocationUrl() As String
		Get
			Return CStr(GetValue(LocationUrlProperty))
		End Get
		Set(ByVal value As String)
			SetValue(LocationUrlProperty, value)
		End Set
	End Property

	Private Shared Sub OnLocationUrlChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
		DirectCast(d, TBrowser).OnLocationUrlChanged(e)
	End Sub

	Protected Overridable Sub OnLocationUrlChanged(ByVal e As DependencyPropertyChangedEventArgs)
		If Me.IsLoaded Then NavigateTo(CStr(e.NewValue))
	End Sub

	Private WithEvents _htmlDoc As HTMLDocument
	Private WithEvents _htmlDoc2 As HTMLDocumentEvents2_Event
	Private WithEvents _htmlBody As HTMLBody

	Private _notifier As INotifyPropertyChanged

	''' <summary>
	''' The commands are plain properties with no change notification, so they are created before
	''' InitializeComponent and before any binding reads them.
	''' </summary>
	Public Sub New()
		GoBackCommand = New TXCommand(PName.GoBack, AddressOf GoBack, AddressOf CanExecuteGoBack)
		GoForwardCommand = New TXCommand(PName.GoForward, AddressOf GoForward, AddressOf CanExecuteGoForward)
		InitializeComponent()
		AddHandler Browser.LoadCompleted, AddressOf wb_LoadCompleted
	End Sub

	Public ReadOnly Property CanGoBack() As Boolean
		Get
			Return Browser.CanGoBack
		End Get
	End Property
	Public ReadOnly Property CanGoForward() As Boolean
		Get
			Return Browser.CanGoForward
		End Get
	End Property

	Public Property GoBackCommand As TXCommand
	Public Property GoForwardCommand As TXCommand

	''' <summary>
	''' The old context is unhooked first so it no longer triggers navigation. The new DataContext
	''' must be Nothing or implement INotifyPropertyChanged, or DirectCast throws.
	''' </summary>
	Private Sub TBrowser_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		If Me._notifier IsNot Nothing Then RemoveHandler Me._notifier.PropertyChanged, AddressOf _PropertyChanged
		Me._notifier = DirectCast(e.NewValue, INotifyPropertyChanged)
		If Me._notifier IsNot Nothing Then AddHandler Me._notifier.PropertyChanged, AddressOf _PropertyChanged
	End Sub

	''' <summary>
	''' Only an ordinal match on "LocationUrl" navigates. The page comes from this control's own
	''' property, not from the sender.
	''' </summary>
	Private Sub _PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		If String.Equals(e.PropertyName, "LocationUrl", StringComparison.Ordinal) Then
			NavigateTo(Me.LocationUrl)
		End If
	End Sub

	''' <summary>
	''' Loaded can fire more than once, so the page is loaded again each time the control re-enters
	''' the tree.
	''' </summary>
	Private Sub TBrowser_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
		NavigateTo(Me.LocationUrl)
	End Sub

	''' <summary>With no URL the page shown stays.</summary>
	Private Sub NavigateTo(url As String)
		If Not String.IsNullOrEmpty(url) Then Browser.Navigate(url)
	End Sub

	Private Sub wb_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles Browser.Navigating
		'WebBrowser control doesn't have a way to suppress script errors via
		'any exposed properties, but the ActiveX control which is being wrapped
		'does expose this feature. We'll need to use reflection to get at the underlying
		'ActiveX control and set the property that way.
		Dim fInfo As FieldInfo = GetType(System.Windows.Controls.WebBrowser).GetField("_axIWebBrowser2", BindingFlags.Instance Or BindingFlags.NonPublic)
		' If the private field is absent or the ActiveX control is not created yet, script errors
		' are left as they are.
		If fInfo IsNot Nothing Then
			Dim obj As Object = fInfo.GetValue(Browser)
			If obj IsNot Nothing Then
				obj.GetType().InvokeMember("Silent", BindingFlags.SetProperty, Nothing, obj, New Object() {True})
			End If
		End If
	End Sub

	''' <summary>
	''' A loaded page may change whether the browser can go back or forward.
	''' </summary>
	Private Sub wb_LoadCompleted(sender As Object, e As NavigationEventArgs)
		System.Windows.Input.CommandManager.InvalidateRequerySuggested()
	End Sub

	Private Sub GoForward()
		Me.Browser.GoForward()
	End Sub

	Private Function CanExecuteGoForward() As Boolean
		Return Me.Browser.CanGoForward
	End Function

	Private Sub GoBack()
		Me.Browser.GoBack()
	End Sub

	Private Function CanExecuteGoBack() As Boolean
		Return Me.Browser.CanGoBack
	End Function

End Class
