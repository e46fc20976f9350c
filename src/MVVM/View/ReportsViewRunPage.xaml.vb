' A user control whose data context is a reports view model supplied by the caller, so several
' pages can share one instance.
Imports System.Windows.Controls

Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for ReportsViewRunPage.xaml
    ''' </summary>
    Partial Public Class ReportsViewRunPage
        Inherits UserControl

        Private _viewModel As ViewModel.ReportsViewModel

        Public Sub New(viewModel As ViewModel.ReportsViewModel)
            InitializeComponent()
            _viewModel = viewModel
            DataContext = _viewModel
        End Sub
    End Class

End Namespace
