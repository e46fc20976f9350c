' Page whose bindings use a ReportsViewModel supplied by its caller rather than one it creates.
Imports System.Windows
Imports System.Windows.Controls

Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View

    Public Class ReportsViewIncludePage

        Private _viewModel As ReportsViewModel

        Public Sub New(viewModel As ReportsViewModel)

            InitializeComponent()

            _viewModel = viewModel
            DataContext = _viewModel
        End Sub

    End Class

End Namespace
