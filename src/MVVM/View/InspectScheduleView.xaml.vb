Imports System.Windows.Controls

Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for InspectScheduleView.xaml
    ''' </summary>
    Partial Public Class InspectScheduleView

        Private _viewModel As ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel

        ''' <summary>
        ''' viewIndex is only forwarded to the view model; the window itself does not use it.
        ''' </summary>
        Public Sub New(ByVal viewIndex As ScheduleAssistant.Core.ViewManagerViews)
            InitializeComponent()

            ' Bind the view model to the UI
            _viewModel = New ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel(Me, viewIndex)
            DataContext = _viewModel
        End Sub
    End Class

End Namespace
