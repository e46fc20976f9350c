' Shows a message with a list of result rows and two configurable button captions, and sets the
' window's own title and icon.
Imports System.Windows.Media

Namespace MVVM.View
    Public Class ErrorResultsView
        Private _viewModel As ViewModel.ErrorResultsViewModel

        Public Sub New(message As String, title As String, icon As ImageSource, displayData As List(Of Object), okButtonText As String, cancelButtonText As String)

            InitializeComponent()
            _viewModel = New ViewModel.ErrorResultsViewModel(message, displayData, okButtonText, cancelButtonText, Me)
            Me.DataContext = _viewModel

            ' The title and icon are set on the window here, while the message, rows and button
            ' texts go to the view model.
            Me.Title = title
            Me.Icon = icon

        End Sub

    End Class
End Namespace
