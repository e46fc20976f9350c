Imports ScheduleAssistant.Core.ExtensionMethods
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View
''' <summary>
'''     Interaction logic for AddCommonLinksView.xaml
''' </summary>
Public Partial Class AddCommonLinksView


    ''' <summary>
    ''' The view model gets a reference to this view and becomes the DataContext, so the XAML
    ''' bindings resolve against it.
    ''' </summary>
    Private _viewModel As AddCommonLinksViewModel
    Public Sub New()

        InitializeComponent()

        _viewModel = New AddCommonLinksViewModel(Me)

        DataContext = _viewModel


    End Sub

    Private Sub dgvTasks_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The grid itself is passed as the command parameter, so the view model can read the
        ' current selection; this runs on every selection change.
        _viewModel.OnSelectionChangedCommand.Execute(dgvTasks)
    End Sub

End Class

End Namespace
