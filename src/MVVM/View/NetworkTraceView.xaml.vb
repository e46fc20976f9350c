' Window code-behind that creates its view model, passing itself, and uses it as the data context.
Imports System.Windows

Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View

    Public Class NetworkTraceView

        Private _viewModel As NetworkTraceViewModel

        Public Sub New()
            InitializeComponent()
            _viewModel = New NetworkTraceViewModel(Me)
            DataContext = _viewModel
        End Sub

    End Class

End Namespace
