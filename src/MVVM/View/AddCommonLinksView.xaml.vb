Imports ScheduleAssistant.Core.ExtensionMethods
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View
''' <summary>
'''     Interaction logic for AddCommonLinksView.xaml
''' </summary>
Public Partial Class AddCommonLinksView


    Private _viewModel As AddCommonLinksViewModel
    Public Sub New()

        InitializeComponent()

        _viewModel = New AddCommonLinksViewModel(Me)

        DataContext = _viewModel


    End Sub

End Class

End Namespace
