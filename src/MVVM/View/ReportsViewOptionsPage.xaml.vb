' Options page for three report sections, TasksNeedingStatus, LookAhead and Cei, all on a
' ReportsViewModel supplied by the caller. Each section has an available and a selected column
' list box. Their selections are copied into that section's left and right collections, and a
' search box filters the available list. List boxes with no visible scrollbar of their own pass
' mouse-wheel scrolling to the enclosing scroll viewer.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.View

    Public Class ReportsViewOptionsPage

        Private _viewModel As ReportsViewModel

        Public Sub New(viewModel As ReportsViewModel)

            InitializeComponent()

            _viewModel = viewModel
            DataContext = _viewModel
        End Sub

        Private Sub ListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim listBox As ListBox = TryCast(sender, ListBox)
            If listBox IsNot Nothing Then
                ' The XAML names pair each list box with a section and side; unmatched names
                ' change nothing.
                Select Case listBox.Name
                    Case "AvailableColsTNS"
                        UpdateSelectedColumns(listBox, _viewModel.TasksNeedingStatus.SelectedLeftCustomCols)
                    Case "SelectedColsTNS"
                        UpdateSelectedColumns(listBox, _viewModel.TasksNeedingStatus.SelectedRightCustomCols)
                    Case "AvailableColsLA"
                        UpdateSelectedColumns(listBox, _viewModel.LookAhead.SelectedLeftCustomCols)
                    Case "SelectedColsLA"
                        UpdateSelectedColumns(listBox, _viewModel.LookAhead.SelectedRightCustomCols)
                    Case "AvailableColsCEI"
                        UpdateSelectedColumns(listBox, _viewModel.Cei.SelectedLeftCustomCols)
                    Case "SelectedColsCEI"
                        UpdateSelectedColumns(listBox, _viewModel.Cei.SelectedRightCustomCols)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Each section's search box filters its available columns by display name, ignoring case;
        ''' a blank search shows them all.
        ''' </summary>
        Private Sub SearchText_TextChanged(sender As Object, e As TextChangedEventArgs)
            Dim searchBox As TextBox = CType(sender, TextBox)
            Dim available As ListBox = Nothing
            ' Each search box maps to the available list of the same section; an unknown name
            ' leaves nothing to filter.
            Select Case searchBox.Name
                Case "SearchTextTNSTextBox"
                    available = AvailableColsTNS
                Case "SearchTextLATextBox"
                    available = AvailableColsLA
                Case "SearchTextCEITextBox"
                    available = AvailableColsCEI
            End Select
            If available Is Nothing Then Exit Sub

            Dim searchText As String = searchBox.Text
            ' The filter is replaced on every keystroke, capturing the current text. When that
            ' text is not blank, items that are not ProjFieldData are hidden.
            available.Items.Filter = Function(item As Object) String.IsNullOrWhiteSpace(searchText) OrElse
                                         (TypeOf item Is ProjFieldData AndAlso DirectCast(item, ProjFieldData).FieldDisplayName.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
        End Sub

        Private Sub UpdateSelectedColumns(listBox As ListBox, collection As ObservableCollection(Of ProjFieldData))
            ' The collection is rebuilt from the full selection, since ListBox.SelectedItems
            ' cannot be bound.
            collection.Clear()
            For Each item As Object In listBox.SelectedItems
                collection.Add(TryCast(item, ProjFieldData))
            Next
        End Sub

        Private Sub PreventInvalidScrollCapture(sender As Object, e As MouseWheelEventArgs)
            ' If the scrollbar is not visible, try to pass the scroll event to the
            ' parent UI element. This prevents when scrolling the main screen up/down
            ' the screen from getting caught when scrolling over a list box.

            Dim senderObject As DependencyObject = TryCast(sender, DependencyObject)
            ' A hidden or collapsed inner scrollbar means the list box cannot use the wheel
            ' itself.
            If Common.FindVisualChild(Of ScrollViewer)(senderObject).ComputedVerticalScrollBarVisibility <> Visibility.Visible Then
                Dim parentScrollViewer As ScrollViewer = Common.FindVisualParent(Of ScrollViewer)(senderObject)
                ' The event is passed on only when the outer viewer has an offset or room to
                ' scroll.
                If parentScrollViewer.VerticalOffset > 0 OrElse parentScrollViewer.ScrollableHeight > 0 Then
                    ' A wheel notch usually reports a Delta of 120, moving 40 units. A positive
                    ' Delta (wheel up) lowers the offset. Marking the event handled stops the list
                    ' box from swallowing it.
                    parentScrollViewer.ScrollToVerticalOffset(parentScrollViewer.VerticalOffset - (e.Delta / 3))
                    e.Handled = True
                End If
            End If
        End Sub

    End Class

End Namespace
