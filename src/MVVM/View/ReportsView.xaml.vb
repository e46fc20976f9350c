' Hosts the reports screen, with its view model as the data context.
Namespace MVVM.View
    Public Class ReportsView
        Private _viewModel As ViewModel.ReportsViewModel

        Public Sub New()
            InitializeComponent()

            _viewModel = New ViewModel.ReportsViewModel(Me)
            Me.DataContext = _viewModel
        End Sub
    End Class
End Namespace
