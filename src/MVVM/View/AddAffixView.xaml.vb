' Code-behind for an affix editing window. It creates its view model, passing itself in, and sets
' it as the data context. It forwards check-all checkbox changes and grid edit events to the view
' model. While IgnoreCheckAllChanges is True, the check-all handler does nothing, so checkbox
' states can be set without triggering mass toggles.
Imports System.Windows
Imports System.Windows.Controls

Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View

    Public Class AddAffixView

        Private _viewModel As AddAffixViewModel

        Public Property IgnoreCheckAllChanges As Boolean

        Public Sub New()
            InitializeComponent()
            _viewModel = New AddAffixViewModel(Me)
            DataContext = _viewModel
        End Sub

        Private Sub AddAffixView_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
            _viewModel = Nothing
        End Sub

        Private Sub CheckBoxAll_CheckedChange(sender As Object, e As RoutedEventArgs)
            If Not Me.IgnoreCheckAllChanges Then
                Dim senderCheckBox As CheckBox = CType(sender, CheckBox)
                ' CommandParameter must hold a value convertible to Integer, which is then cast to
                ' the AffixSwitch naming the grid the checkbox controls.
                Dim CallerSwitch As AffixSwitch = CType(CInt(senderCheckBox.CommandParameter), AffixSwitch)
                ' IsChecked.Value requires the checkbox to be True or False rather than Nothing.
                _viewModel.ToggleAllSelection(senderCheckBox.IsChecked.Value, CallerSwitch)
            End If
        End Sub

        ' Each grid's Tag holds its AffixSwitch. The commands are read here, since the view model
        ' creates them anew whenever it reloads.
        Private Sub AffixGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
            _viewModel.StoreEditValueCommand.Execute(CType(sender, DataGrid).Tag)
        End Sub

        Private Sub AffixGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
            _viewModel.UpdateAffixCommand.Execute(New Core.ContextualEventArgs(e, CType(sender, DataGrid).Tag))
        End Sub

    End Class

End Namespace
