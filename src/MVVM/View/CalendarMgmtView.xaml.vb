' Hosts the calendar management screen, with a view model that receives this window as its data
' context.
Namespace MVVM.View
    Public Class CalendarMgmtView
        Private _viewModel As ViewModel.CalendarMgmtViewModel

        Public Sub New()
            InitializeComponent()
            _viewModel = New ViewModel.CalendarMgmtViewModel(Me)
            Me.DataContext = _viewModel
        End Sub
    End Class
End Namespace
