' Binds a new view model, handed a reference to this view, as the data context.
Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for ImpactTrackerView.xaml
    ''' </summary>
    Partial Public Class ImpactTrackerView
        Public Sub New()
            InitializeComponent()
            Dim viewModel As New ViewModel.ImpactTrackerViewModel(Me)
            DataContext = viewModel
        End Sub
    End Class
End Namespace
