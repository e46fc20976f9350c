Imports System.Windows
Imports System.Windows.Controls

Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View

    ''' <summary>
    ''' Code-behind for the prefix/suffix dialog. Both select-all checkboxes share one handler and
    ''' are told apart by CommandParameter.
    ''' </summary>
    Public Class AddAffixView

        Private _viewModel As AddAffixViewModel

        ''' <summary>
        ''' While True, select-all changes are ignored, so the checkbox can change without toggling
        ''' every row.
        ''' </summary>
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
                ' CommandParameter must convert to an integer that is a member of AffixSwitch.
                Dim CallerSwitch As AffixSwitch = CType(CInt(senderCheckBox.CommandParameter), AffixSwitch)
                _viewModel.ToggleAllSelection(senderCheckBox.IsChecked.Value, CallerSwitch)
            End If
        End Sub

    End Class

End Namespace
