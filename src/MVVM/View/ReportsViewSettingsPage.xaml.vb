' Binds a caller-supplied reports view model as data context, letting this page share one instance
' with the run page.
Imports System.Windows.Controls

Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for ReportsViewSettingsPage.xaml
    ''' </summary>
    Partial Public Class ReportsViewSettingsPage

        Private _viewModel As ViewModel.ReportsViewModel

        Public Sub New(viewModel As ViewModel.ReportsViewModel)
            InitializeComponent()
            _viewModel = viewModel
            DataContext = _viewModel
        End Sub
    End Class

End Namespace
