' Code-behind for a window that picks custom columns for inspection checks. The applicable checks
' pass straight to the view model. Selections in the two list boxes are mirrored into the view
' model's left and right selected-column collections.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View

    Public Class InspectCustColView

        Private _viewModel As InspectCustColViewModel

        Public Sub New(applicableChecks As List(Of InspectScheduleViewModel.InspectCheckData))
            InitializeComponent()
            _viewModel = New InspectCustColViewModel(Me, applicableChecks)
            DataContext = _viewModel
        End Sub

        Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim listBox As ListBox = TryCast(sender, ListBox)
            If listBox IsNot Nothing Then
                ' Dispatch uses the Name set in XAML; list boxes with other names are ignored.
                Select Case listBox.Name
                    Case "AvailableCols"
                        UpdateSelectedColumns(listBox, _viewModel.LeftSelectedCustomCols)
                    Case "SelectedCols"
                        UpdateSelectedColumns(listBox, _viewModel.RightSelectedCustomCols)
                End Select
            End If
        End Sub

        Private Sub UpdateSelectedColumns(listBox As ListBox, collection As ObservableCollection(Of ProjFieldData))
            ' WPF's ListBox.SelectedItems cannot be bound, so the collection is cleared and
            ' refilled from the whole current selection on every change.
            collection.Clear()
            For Each item As Object In listBox.SelectedItems
                ' Items that are not ProjFieldData are added as Nothing.
                collection.Add(TryCast(item, ProjFieldData))
            Next
        End Sub

    End Class

End Namespace
