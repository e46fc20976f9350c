Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for NavigateTasksView.xaml
    ''' </summary>
    Partial Public Class NavigateTasksView

        Private Property _viewModel As ViewModel.NavigateTasksViewModel

        ''' <summary>
        ''' Builds the controls first, then hands this window to its new view model.
        ''' </summary>
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Initialize the view model and set it as the data context
            _viewModel = New ViewModel.NavigateTasksViewModel(Me)
            DataContext = _viewModel

        End Sub
    End Class
End Namespace
