' A window that forwards check-all toggles and exclusion grid edit events to its title-case view
' model. Setting IgnoreCheckAllChanges makes the check-all handler stop forwarding.
Imports System.Windows
Imports System.Windows.Controls

Namespace MVVM.View
    ''' <summary>
    ''' Interaction logic for TitleCaseTextView.xaml
    ''' </summary>
    Partial Public Class TitleCaseTextView
        Inherits Window

        Private _viewModel As ViewModel.TitleCaseTextViewModel

        Public Property IgnoreCheckAllChanges As Boolean

        Public Sub New()
            InitializeComponent()
            _viewModel = New ViewModel.TitleCaseTextViewModel(Me)
            DataContext = _viewModel

            ' This runs after the view model is assigned, so any handler it triggers finds it set.
            CheckAll.IsChecked = True
        End Sub

        Private Sub CheckBoxAll_CheckedChange(sender As Object, e As RoutedEventArgs)
            If Not IgnoreCheckAllChanges Then
                Dim cb = CType(sender, CheckBox)
                _viewModel.ToggleAllSelection(cb.IsChecked.Value)
            End If
        End Sub

        Private Sub DataGridExclusions_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
            ' This fires before CellEditEnding, so the value is stored before the update command
            ' runs.
            _viewModel.StoreEditValueCommand.Execute(Nothing)
        End Sub

        Private Sub DataGridExclusions_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
            ' The event args let the command read the edited element and whether the edit was
            ' committed or cancelled.
            _viewModel.UpdateExcludeTextCommand.Execute(e)
        End Sub
    End Class

End Namespace
