' Hosts the trend-data window for one report, passing the report name, calendar, status date and
' weekly flag to the view model.
Namespace MVVM.View
    Public Class TrendDataView
        Private _viewModel As ViewModel.TrendDataViewModel

        ''' <summary>
        ''' isWeekly is False when callers omit it.
        ''' </summary>
        Public Sub New(reportName As String, calendar As Object, statusDate As Date, Optional isWeekly As Boolean = False)
            InitializeComponent()

            _viewModel = New ViewModel.TrendDataViewModel(Me, calendar, reportName, statusDate, isWeekly)
            Me.DataContext = _viewModel

        End Sub
    End Class
End Namespace
