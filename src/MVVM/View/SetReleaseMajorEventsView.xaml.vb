' Hosts the release major-events screen and saves its settings whenever the window closes.
Imports System.ComponentModel

Namespace MVVM.View
    Public Class SetReleaseMajorEventsView
        Private _viewModel As ViewModel.SetReleaseMajorEventsViewModel

        Public Sub New()
            InitializeComponent()
            _viewModel = New ViewModel.SetReleaseMajorEventsViewModel(Me)
            Me.DataContext = _viewModel
        End Sub

        ''' <summary>
        ''' The close is never cancelled here, so settings are saved on every close, whatever closed
        ''' the window.
        ''' </summary>
        Private Sub SetReleaseMajorEventsView_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
            _viewModel.SaveSettings()
        End Sub
    End Class
End Namespace
