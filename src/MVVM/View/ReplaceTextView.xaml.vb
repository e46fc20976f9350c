' Binds a new view model as data context and gives it this window.
Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for ReplaceTextView.xaml
    ''' </summary>
    Partial Public Class ReplaceTextView
        Public Sub New()
            InitializeComponent()
            Dim viewModel As New ViewModel.ReplaceTextViewModel
            DataContext = viewModel
            viewModel.ViewWindow = Me
            ' Requests keyboard focus for the find box.
            txtFind.Focus()
        End Sub
    End Class
End Namespace
