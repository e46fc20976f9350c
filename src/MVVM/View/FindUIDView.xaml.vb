Imports System.Windows
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View
Public Class FindUIDView

    Public Sub New()
        InitializeComponent()

        ' The view model is set as DataContext and then given a back-reference to this window.
        Dim _fuViewModel As New FindUidViewModel
        DataContext = _fuViewModel
        _fuViewModel.ViewWindow = Me
    End Sub

    ''' <summary>
    ''' The UID box gets focus both on first load and on every reactivation, so typing can begin at
    ''' once.
    ''' </summary>
    Private Sub FindUIDView_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.txtUID.Focus()
    End Sub
    Private Sub FindUIDView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.txtUID.Focus()
    End Sub
End Class
End Namespace
