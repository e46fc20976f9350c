Imports System.ComponentModel
Imports System.Windows.Controls

Namespace Core

    ''' <summary>
    ''' Remembers a DataGrid's column widths and sort order. Replacing the grid's items drops the sort,
    ''' so ApplyState puts it back after a reload.
    ''' </summary>
    Public Class SortState

        Private _sortDescriptions As New List(Of SortDescription)

        ''' <summary>
        ''' The columns' widths in DIPs, in column order; Nothing until widths are stored.
        ''' </summary>
        Public Property ColumnWidths As List(Of Double)

        ''' <summary>
        ''' Stores the columns' actual widths and the grid's current sort descriptions.
        ''' </summary>
        Public Sub SaveState(grid As DataGrid)
            ColumnWidths = grid.Columns.Select(Function(c) c.ActualWidth).ToList()
            _sortDescriptions = grid.Items.SortDescriptions.ToList()
        End Sub

        ''' <summary>
        ''' Re-applies the stored sort to the grid's items and the sort arrows of the sorted columns.
        ''' The stored widths then take the widths now set on the columns, so a width set in code
        ''' before this call is not later read as a change made by the user.
        ''' </summary>
        Public Sub ApplyState(grid As DataGrid)
            grid.Items.SortDescriptions.Clear()
            For Each column As DataGridColumn In grid.Columns
                column.SortDirection = Nothing
            Next
            For Each description As SortDescription In _sortDescriptions
                grid.Items.SortDescriptions.Add(description)
                For Each column As DataGridColumn In grid.Columns
                    If column.SortMemberPath = description.PropertyName Then column.SortDirection = description.Direction
                Next
            Next
            ColumnWidths = grid.Columns.Select(Function(c) If(c.Width.IsAbsolute, c.Width.Value, c.ActualWidth)).ToList()
        End Sub

    End Class

End Namespace
