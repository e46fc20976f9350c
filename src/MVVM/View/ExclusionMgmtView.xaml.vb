Namespace MVVM.View
    Public Class ExclusionMgmtView
        Private _viewModel As ViewModel.ExclusionMgmtViewModel

        ''' <summary>
        ''' InitializeComponent runs first, so the XAML-defined elements exist before the view model
        ''' receives this window.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            ' This window always uses the ExclusionMgmtView_All mode.
            _viewModel = New ViewModel.ExclusionMgmtViewModel(Me, Core.ViewManagerViews.ExclusionMgmtView_All)
            ' Bindings declared in the XAML resolve against this view model once it is the
            ' DataContext.
            Me.DataContext = _viewModel
        End Sub
    End Class
End Namespace
