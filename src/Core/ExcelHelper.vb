Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports Microsoft.Office.Interop

Namespace Core
Public Class ExcelHelper

    ' Excel objects
    Private _targetBook As Excel.Workbook
    Private Const TEMPLATEDEFAULTCELLCOLOR As Integer = 16312794

    ' Properties
    Public Property ExcelApp As Excel.Application
    Public Property ExcelWkbks As Excel.Workbooks

    Public Property TargetBook As Excel.Workbook
        Get
            Return _targetBook
        End Get
        Set(value As Excel.Workbook)
            _targetBook = value
            ' Setting the book also caches its Sheets collection. Assigning Nothing leaves
            ' TargetSheets as it was.
            If _targetBook IsNot Nothing Then
                TargetSheets = _targetBook.Sheets
            End If
        End Set
    End Property
    Public Property TargetSheets As Excel.Sheets
    Public Property MessageFilter As ExcelOleMessageFilter

    Private _TemplateFile As FileInfo
    Public Property TemplateFile() As FileInfo
        Get
            Return _TemplateFile
        End Get
        Set(value As FileInfo)
            _TemplateFile = value
        End Set
    End Property

    ''' <summary>
    ''' Create an instance of the ExcelHelper with the provided template file.
    ''' Template must be available locally on the file system.
    ''' </summary>
    ''' <param name="templateFileText">Template file path on local file system.</param>
    Public Sub New(templateFileText As String)
        If String.IsNullOrWhiteSpace(templateFileText) Then
            Throw New Exception("Cannot instantiate the ExcelHelper without a valid template file location provided.")
        End If
        ' Only an empty or whitespace path is rejected here. A missing template file shows up
        ' later, when CopyTo runs.
        Me.TemplateFile = New FileInfo(templateFileText)
    End Sub

    ''' <summary>
    ''' Prompt the user for a file location to save the schedule template,
    ''' copy the template to the user location and return the saved location with filename present.
    ''' </summary>
    ''' <returns>The schedule template file location and name; empty string if failed.</returns>
    Public Function CopyTemplateToUserLocation(viewWindow As Window) As String

        Dim fileFilter As String = "Microsoft Excel Files (*.xls*)|*.xls*"
        Dim fileSelectTitle As String = "Inspect Schedule Export Save As"
        Dim defaultFilePath As String = Path.Combine(
             Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
             "Inspect Schedule Export.xlsx")
        Dim userSelectLocation = Message.GetUserSaveFile(viewWindow, fileSelectTitle, fileFilter, 1, defaultFilePath)

        If String.IsNullOrWhiteSpace(userSelectLocation) Then
            Return String.Empty
        End If

        ' Any name that does not end in .xlsx gets the extension added. For example, "Report"
        ' becomes "Report.xlsx".
        If Not userSelectLocation.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
            userSelectLocation &= ".xlsx"
        End If

        Try
            ' An existing file at the chosen path is overwritten. Errors from the file copy land
            ' in the general catch, and COM errors from Excel while opening land in the first
            ' catch.
            Me.TemplateFile.CopyTo(userSelectLocation, True)
            TargetBook = ExcelWkbks.Open(userSelectLocation)
        Catch comEx As COMException
            Message.ShowMessage(New ShowMessageBoxArgs(
                "Excel was unable to save the file. This may be due to:" & vbCrLf & "- The file is open in another program" & vbCrLf & "- You do not have write permissions to the location" & vbCrLf & "- The file name or path is invalid" & vbCrLf & "Please check the file and try again." & vbCrLf & "Error details: " & comEx.Message,
                "OBTEREL Schedule Assistant",
                Forms.MessageBoxButtons.OK,
                Forms.MessageBoxIcon.Error),
                viewWindow)
            Return String.Empty
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs(
                "An unexpected error occurred while saving the file: " & ex.Message,
                "OBTEREL Schedule Assistant",
                Forms.MessageBoxButtons.OK,
                Forms.MessageBoxIcon.Error),
                viewWindow)
            Return String.Empty
        End Try

        Return userSelectLocation ' Return the file path
    End Function

    Public Shared Sub DeleteSheet(fromBook As Excel.Workbook, sheetName As String)
        Dim deleteSheets As Excel.Sheets = Nothing
        Dim deleteSheet As Excel.Worksheet = Nothing
        Try
            deleteSheets = fromBook.Sheets
            deleteSheet = deleteSheets.Item(sheetName)
            ' Any failure, including a sheet name that is not found, is swallowed. The references
            ' are released in Finally either way.
            deleteSheet.Delete()
        Catch ex As Exception
            ' Sheet was not removed    
        Finally
            If deleteSheets IsNot Nothing Then
                Marshal.ReleaseComObject(deleteSheets)
            End If
            If deleteSheet IsNot Nothing Then
                Marshal.ReleaseComObject(deleteSheet)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills the destination range with the values from the source range
    ''' using a "bricklaying" pattern if the source and destination ranges are not the same size.
    ''' This matches the behavior of the Excel Paste Special "Values Only" option.
    ''' </summary>
    ''' <param name="source">The source range.</param>
    ''' <param name="destination">The destination range.</param>
    Private Shared Sub ApplyValues(source As Excel.Range, destination As Excel.Range)
        Dim sourceRowCount As Integer = source.Rows.Count
        Dim sourceColCount As Integer = source.Columns.Count
        Dim destRowCount As Integer = destination.Rows.Count
        Dim destColCount As Integer = destination.Columns.Count

        ' Get the source values in an array
        Dim sourceValues(sourceRowCount - 1, sourceColCount - 1) As Object
        ' Every source value is read into the array before any destination cell is written. When
        ' the two ranges overlap, as they can in MoveRange, writing first would overwrite source
        ' cells that have not been read yet.
        For r As Integer = 1 To sourceRowCount
            For c As Integer = 1 To sourceColCount
                sourceValues(r - 1, c - 1) = source.Cells(r, c).value
            Next
        Next

        ' "Bricklay" the source values into the destination range
        For destRow As Integer = 1 To destRowCount
            For destCol As Integer = 1 To destColCount
                ' Determine the corresponding source cell indices using modulo arithmetic
                Dim srcRowIndex As Integer = (destRow - 1) Mod sourceRowCount
                Dim srcColIndex As Integer = (destCol - 1) Mod sourceColCount
                Dim valueFromArray As Object = sourceValues(srcRowIndex, srcColIndex)
                destination.Cells(destRow, destCol).value = valueFromArray
            Next
        Next
    End Sub

    ''' <summary>
    ''' A class to store the formatting properties of a single Excel cell.
    ''' </summary>
    Private Class CellFormat
        ' --- Interior Properties ---
        Public InteriorPattern As Excel.XlPattern
        Public InteriorPatternColorIndex As Integer
        Public InteriorColorIndex As Integer ' Corresponds to cell.Interior.ColorIndex
        Public InteriorColor As Integer ' Corresponds to cell.Interior.Color

        ' --- Font Properties ---
        Public FontColor As Integer
        Public FontBold As Boolean
        Public FontItalic As Boolean
        Public FontUnderline As Object ' Can be Boolean or Integer
        Public FontName As String
        Public FontSize As Double

        ' --- Alignment & Other Properties ---
        Public HorizontalAlignment As Object
        Public VerticalAlignment As Object
        Public WrapText As Boolean
        Public NumberFormat As String

        ' Edge properties
        Public MergeCells As Object
        Public IndentLevel As Integer
        Public ShrinkToFit As Boolean
        Public Orientation As Integer

        ' --- Borders ---
        Public Borders As Dictionary(Of Excel.XlBordersIndex, (LineStyle As Object, Weight As Object, Color As Integer))
    End Class

    ''' <summary>
    ''' Replicates formatting from the source range to the destination range.
    ''' </summary>
    ''' <param name="source">The source range to copy formatting from.</param>
    ''' <param name="destination">The destination range to apply formatting to.</param>
    Private Shared Sub ApplyFormatting(source As Excel.Range, destination As Excel.Range)
        Dim sourceRowCount As Integer = source.Rows.Count
        Dim sourceColCount As Integer = source.Columns.Count
        Dim destRowCount As Integer = destination.Rows.Count
        Dim destColCount As Integer = destination.Columns.Count

        Dim sourceFormats(sourceRowCount - 1, sourceColCount - 1) As CellFormat

        ' All source formats are captured before any destination cell is changed, for the same
        ' reason as in ApplyValues. Overlapping ranges would otherwise copy formats that were
        ' already rewritten.
        For sRow As Integer = 1 To sourceRowCount
            For sCol As Integer = 1 To sourceColCount
                Dim currentCell = source.Cells(sRow, sCol)
                Dim format As New CellFormat() With {
                    .InteriorPattern = currentCell.Interior.Pattern,
                    .InteriorPatternColorIndex = currentCell.Interior.PatternColorIndex,
                    .InteriorColorIndex = currentCell.Interior.ColorIndex,
                    .InteriorColor = currentCell.Interior.Color,
                    .FontColor = currentCell.Font.Color,
                    .FontBold = currentCell.Font.Bold,
                    .FontItalic = currentCell.Font.Italic,
                    .FontUnderline = currentCell.Font.Underline,
                    .FontName = currentCell.Font.Name,
                    .FontSize = currentCell.Font.Size,
                    .HorizontalAlignment = currentCell.HorizontalAlignment,
                    .VerticalAlignment = currentCell.VerticalAlignment,
                    .WrapText = currentCell.WrapText,
                    .NumberFormat = currentCell.NumberFormat,
                    .MergeCells = currentCell.MergeCells,
                    .IndentLevel = currentCell.IndentLevel,
                    .ShrinkToFit = currentCell.ShrinkToFit,
                    .Orientation = currentCell.Orientation,
                    .Borders = New Dictionary(Of Excel.XlBordersIndex, (Object, Object, Integer))()
                }

                ' --- Store original borders ---
                For Each borderIndex As Excel.XlBordersIndex In System.Enum.GetValues(GetType(Excel.XlBordersIndex))
                    ' Only the edge and inside borders are stored and reapplied. Diagonal borders
                    ' on the destination are left as they were.
                    If borderIndex <> Excel.XlBordersIndex.xlDiagonalDown AndAlso borderIndex <> Excel.XlBordersIndex.xlDiagonalUp Then
                        Dim borderStyle = currentCell.Borders(borderIndex)
                        format.Borders(borderIndex) = (borderStyle.LineStyle, borderStyle.Weight, borderStyle.Color)
                    End If
                Next

                sourceFormats(sRow - 1, sCol - 1) = format
            Next
        Next

        ' --- Apply all formatting to the destination range ---
        For destRow As Integer = 1 To destRowCount
            For destCol As Integer = 1 To destColCount
                Dim currentCell = destination.Cells(destRow, destCol)
                ' This uses the same modulo tiling as ApplyValues. Through MoveRange the sizes
                ' always match, so each cell maps to its own counterpart.
                Dim srcRowIndex As Integer = (destRow - 1) Mod sourceRowCount
                Dim srcColIndex As Integer = (destCol - 1) Mod sourceColCount
                Dim formatToApply As CellFormat = sourceFormats(srcRowIndex, srcColIndex)

                ' --- Re-apply core formatting ---
                With currentCell.Interior
                    ' Color is assigned after ColorIndex, so the RGB value read from the source is
                    ' the fill that remains.
                    .Pattern = formatToApply.InteriorPattern
                    .PatternColorIndex = formatToApply.InteriorPatternColorIndex
                    .ColorIndex = formatToApply.InteriorColorIndex
                    .Color = formatToApply.InteriorColor
                End With
                With currentCell.Font
                    .Color = formatToApply.FontColor
                    .Bold = formatToApply.FontBold
                    .Italic = formatToApply.FontItalic
                    .Underline = formatToApply.FontUnderline
                    .Name = formatToApply.FontName
                    .Size = formatToApply.FontSize
                End With
                currentCell.HorizontalAlignment = formatToApply.HorizontalAlignment
                currentCell.VerticalAlignment = formatToApply.VerticalAlignment
                currentCell.WrapText = formatToApply.WrapText
                currentCell.NumberFormat = formatToApply.NumberFormat

                ' edge formatting
                currentCell.MergeCells = formatToApply.MergeCells
                currentCell.IndentLevel = formatToApply.IndentLevel
                currentCell.ShrinkToFit = formatToApply.ShrinkToFit
                currentCell.Orientation = formatToApply.Orientation

                ' --- Re-apply borders ---
                For Each borderEntry In formatToApply.Borders
                    With currentCell.Borders(borderEntry.Key)
                        .LineStyle = borderEntry.Value.LineStyle
                        .Weight = borderEntry.Value.Weight
                        .Color = borderEntry.Value.Color
                    End With
                Next
            Next
        Next
    End Sub

    Public Shared Sub PaintFormatting(source As Excel.Range, destination As Excel.Range)
        If source Is Nothing OrElse destination Is Nothing Then
            Exit Sub
        End If

        ' For PaintFormatting, rely solely on thorough formatting.
        ApplyFormatting(source, destination)
    End Sub

    ''' <summary>
    ''' Moves the values from the source range to the destination range,
    ''' and replicates the formatting, leaving the source range blank.
    ''' "Blank out" can be configured to apply the "TEMPLATEDEFAULTCELLCOLOR", otherwise
    ''' just "Generic" the cells with no interior fill color.
    ''' For most scenarios, supply "True". Use "False" for Inspect Export, where blank out should be "0"
    ''' and formatting should always replicate the template.
    ''' </summary>
    ''' <param name="source">The source range to move from.</param>
    ''' <param name="destination">The destination range to move to.</param>
    Public Shared Sub MoveRange(source As Excel.Range, destination As Excel.Range,
                                Optional fillInTemplateColor As Boolean = False)
        If source Is Nothing OrElse destination Is Nothing Then
            Exit Sub
        End If

        ' --- Validate matching dimensions ---
        If source.Rows.Count <> destination.Rows.Count OrElse
            source.Columns.Count <> destination.Columns.Count Then
            ' Because the dimensions must match, the tiling in ApplyValues and ApplyFormatting
            ' becomes a one-to-one copy.
            Throw New ArgumentException("Source and destination ranges must have the same dimensions to be moved.")
        End If

        ' Move cell values from source range to destination range
        ApplyValues(source, destination)
        ' Values and formats are written before the source is cleared. The clear step relies on
        ' the destination already holding the data.
        ApplyFormatting(source, destination)

        ' Clear formatting from cells in the source range that do not intersect with the destination range
        Dim cellsToClear As Excel.Range = Nothing
        ' Only source cells outside the destination are cleared, so an overlapping move keeps its
        ' new contents. For example, moving A1:A3 to A2:A4 clears only A1.
        If source.Application.Intersect(source, destination) Is Nothing Then
            ' No overlap — clear the entire source range
            cellsToClear = source
        Else
            ' Partial overlap — clear only the non-overlapping portion of the source range
            For Each sourceCell In source.Cells
                If source.Application.Intersect(sourceCell, destination) Is Nothing Then
                    If cellsToClear Is Nothing Then
                        cellsToClear = sourceCell
                    Else
                        cellsToClear = source.Application.Union(cellsToClear, sourceCell)
                    End If
                End If
            Next
        End If

        If cellsToClear Is Nothing Then
            Exit Sub
        End If

        ' Capture default template cell color from the template before clearing the source range
        Dim sourceDefaultCellColor = cellsToClear.Parent.Cells(1, 1).Interior.Color

        ' Clear just the formatting of the source range
        cellsToClear.Clear()
        ' The fill applied here was read from cell A1 of the source sheet before the clear. That
        ' read must come first because A1 may be one of the cleared cells. Range.Clear removes
        ' both contents and formats, so without this flag the vacated cells have no fill.
        If fillInTemplateColor Then
            With cellsToClear.Interior
                .Pattern = Excel.XlPattern.xlPatternSolid
                .PatternColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                .Color = sourceDefaultCellColor
                .TintAndShade = 0
                .PatternTintAndShade = 0
            End With
        End If

    End Sub

    ''' <summary>
    ''' Checks if a worksheet exists in the specified Excel workbook.
    ''' </summary>
    ''' <param name="scopeWorkbook">The Excel workbook to check for the worksheet.</param>
    ''' <param name="sheetName">The name of the worksheet to check for existence.</param>
    ''' <returns>Returns true if the worksheet exists in the workbook; otherwise, returns false.</returns>
    Public Shared Function SheetExists(scopeWorkbook As Excel.Workbook, sheetName As String) As Boolean
        ' A name that is not found makes the lookup throw. Any exception is treated as "not
        ' found".
        Try
            ' Attempt to access the sheet
            Dim sheet = scopeWorkbook.Sheets(sheetName)
            Return True ' Sheet exists
        Catch ex As Exception
            Return False ' Sheet does not exist
        End Try
    End Function

    ''' <summary>
    ''' Checks if a range exists in the given worksheet.
    ''' </summary>
    ''' <param name="scopeWorksheet">The worksheet to check for the range.</param>
    ''' <returns>True if the range exists in the worksheet; otherwise, false.</returns>
    Public Shared Function RangeExists(scopeWorksheet As Excel.Worksheet, rangeName As String) As Boolean
        Try
            ' Any address Excel accepts returns True, not only defined names. For example, "A1"
            ' counts as existing.
            Dim namedRange = scopeWorksheet.Range(rangeName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks if a shape exists in the given worksheet.
    ''' </summary>
    ''' <param name="scopeWorksheet">The worksheet to check for the shape.</param>
    ''' <param name="shapeName">The name of the shape to check.</param>
    ''' <returns>True if the shape exists in the worksheet; otherwise, false.</returns>
    Public Shared Function ShapeExists(scopeWorksheet As Excel.Worksheet, shapeName As String) As Boolean
        Try
            ' Item throws for an unknown shape name, and that exception becomes False.
            scopeWorksheet.Shapes.Item(shapeName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Excel column letter for a given 1-based column index.
    ''' </summary>
    ''' <param name="columnIndex">The 1-based index of the column (e.g., 1 for "A").</param>
    ''' <returns>The Excel column letter as a string (e.g., "A", "AA", "BCZ").</returns>
    Public Shared Function GetExcelColumnLetter(columnIndex As Integer) As String
        Dim columnLetter As String = String.Empty
        While columnIndex > 0
            ' Column letters count in base 26 with no zero digit, which is why 1 is subtracted
            ' before each step. For 28: (27 Mod 26) = 1 gives B, 27 \ 26 = 1 gives A, so the
            ' result is "AB". Zero or a negative index returns an empty string.
            Dim remainder As Integer = (columnIndex - 1) Mod 26
            columnLetter = Strings.Chr(65 + remainder) & columnLetter
            columnIndex = (columnIndex - 1) \ 26
        End While
        Return columnLetter
    End Function

    Public Class ConditionalFormatData
        ' General Properties
        Public Type As Integer ' xlExpression, xlCellValue, xlTextString, etc.
        Public Formula1 As String
        Public Formula2 As String
        Public OperatorValue As Integer ' xlEqual, xlGreater, etc.

        ' Formatting Properties (stored as primitive types)
        Public InteriorPattern As Object
        Public InteriorColor As Integer
        Public InteriorColorIndex As Integer
        Public FontBold As Object
        Public FontItalic As Object
        Public FontColor As Integer
        Public FontColorIndex As Integer
        Public BorderLineStyle As Object
        Public BorderWeight As Object
        Public BorderColorIndex As Integer
        Public StopIfTrue As Boolean
        Public Priority As Integer

        ' Breakpoints/Thresholds
        Public IconSetType As Object ' XlIconSet constant
        Public IconSetReverse As Boolean
        Public IconSetShowIconOnly As Boolean
        Public IconCriteria As List(Of (Type As Integer, Value As Object, [Operator] As Integer)) ' To store icon thresholds

        Public ColorScaleCriteria As List(Of (Type As Integer, Value As Object, Color As Integer)) ' To store color scale thresholds

        ' DataBar Properties
        Public DataBarColor As Integer
        Public DataBarMinType As Object
        Public DataBarMinValue As Object
        Public DataBarMaxType As Object
        Public DataBarMaxValue As Object
        Public DataBarShowValue As Boolean
        Public DataBarDirection As Object
        Public DataBarNegativeColor As Integer
        Public DataBarBorderColor As Integer
        Public DataBarAxisColor As Integer
    End Class

    Public Sub AutoFitWorkbook(Optional excludeSheetNames As List(Of String) = Nothing)
        Dim lastColumnInUse As Integer
        Dim lastRowInUse As Integer

        Dim maxColWidth As Integer = 200
        Dim maxRowHeight As Integer = 100

        Dim minColWidth As Integer = 8
        Dim minRowHeight As Integer = 10

        Dim usedRange As Excel.Range = Nothing

        For Each sheet As Excel.Worksheet In TargetBook.Sheets
            ' Sheet names are excluded only on an exact, case-sensitive match.
            If excludeSheetNames Is Nothing OrElse Not excludeSheetNames.Contains(sheet.Name) Then
                usedRange = sheet.UsedRange
                If usedRange IsNot Nothing Then
                    ' Loop through all columns to auto-fit, with specified max width override
                    lastColumnInUse = usedRange.Columns.Count
                    ' Loop through all columns to auto-fit, but with a budget
                    For lastCol As Integer = 1 To lastColumnInUse
                        ' Check if column is empty before processing
                        If Not IsEmptyRange(usedRange.Columns(lastCol)) Then
                            ' Columns(lastCol) is relative to UsedRange, so when the used range
                            ' starts at column C, index 1 is column C.
                            With usedRange.Columns(lastCol)
                                ' Due to a quirk in ColumnWidth I cannot set a max column width with a single attempt at autofit
                                .ColumnWidth = 255 ' Set the column width to maximum
                                .AutoFit() ' Then autofit the column
                                ' After AutoFit, the width is clamped to the range 8 to 200 and
                                ' the height to 10 to 100. Empty columns and rows keep their
                                ' current size.
                                If .ColumnWidth > maxColWidth Then ' Then reset the width if it's const variable maxColWidth 
                                    .ColumnWidth = maxColWidth
                                ElseIf .ColumnWidth < minColWidth Then ' Then reset width if minColWidth 
                                    .ColumnWidth = minColWidth
                                End If
                            End With
                        End If
                    Next lastCol

                    ' Loop through all rows to auto-fit, but with a budget
                    lastRowInUse = usedRange.Rows.Count
                    For lastRow As Integer = 1 To lastRowInUse
                        ' Check if row is empty before processing
                        If Not IsEmptyRange(usedRange.Rows(lastRow)) Then
                            With usedRange.Rows(lastRow)
                                ' Due to a quirk in RowHeight I cannot set a max row height with a single attempt at autofit
                                .RowHeight = 409 ' Set the row height to maximum
                                .AutoFit() ' Then autofit the row
                                If .RowHeight > maxRowHeight Then ' Then reset if its const variable maxRowHeight
                                    .RowHeight = maxRowHeight
                                ElseIf .RowHeight < minRowHeight Then ' Then reset if min height
                                    .RowHeight = minRowHeight
                                End If
                            End With
                        End If
                    Next lastRow
                End If
            End If
            If usedRange IsNot Nothing Then
                Marshal.ReleaseComObject(usedRange)
                usedRange = Nothing
            End If
            Marshal.ReleaseComObject(sheet)
        Next sheet
    End Sub

    ''' <summary>
    ''' Helper method to determine whether a given column or row is empty.
    ''' </summary>
    ''' <param name="checkRange">The range to check if it's empty.</param>
    ''' <returns>True if the range is empty, false otherwise.</returns>
    Private Function IsEmptyRange(checkRange As Excel.Range) As Boolean
        ' A cell counts as content only when it has a value and its displayed text is not
        ' whitespace. A formula that returns "" or a cell holding only spaces counts as blank.
        For Each cell As Excel.Range In checkRange.Cells
            ' If there's an actual value → not empty
            If cell.Value2 IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(cell.Text) Then
                    Return False ' The range has visible content
                End If
            End If
        Next

        Return True ' The range is “blank”
    End Function

    ''' <summary>
    ''' Converts a list of objects of type T into a 2D array (object[,]) for populating an Excel table.
    ''' Extracts the mapped properties of T in the order given by the column map, then extra values from CustomValues.
    ''' </summary>
    ''' <typeparam name="T">The type of objects in the list.</typeparam>
    ''' <param name="exportData">The list of objects to convert.</param>
    ''' <param name="columnMap">The GUI column definitions</param>
    ''' <returns>A 2D object array representing the table data.</returns>
    Public Shared Function ConvertListToArray(Of T)(exportData As List(Of T),
    columnMap As List(Of MVVM.Model.ReportColumnMapping)) As Object(,)
        ' Check if input is empty
        If exportData Is Nothing OrElse exportData.Count = 0 Then
            ' A null or empty list returns Nothing, not an empty array.
            Return Nothing
        End If

        ' Get all mapped properties in the order of the column map
        Dim mappedProperties As PropertyInfo() = GetType(T).GetProperties().
        Where(Function(p)
                  ' Properties of T that are not in the column map are dropped. The remaining
                  ' properties are ordered by the Order of the first matching map entry.
                  Return columnMap.Any(Function(m) m.PropertyName = p.Name)
              End Function).
        OrderBy(Function(p)
                    Return columnMap.First(Function(m) m.PropertyName = p.Name).Order
                End Function).ToArray()
        ' Find the CustomValues property (assumed to be List(Of String))
        Dim customValuesProp As PropertyInfo =
        GetType(T).GetProperties().FirstOrDefault(Function(p) p.Name = "CustomValues" AndAlso p.PropertyType = GetType(List(Of String)))

        ' Initialize outer list
        Dim customList As List(Of String) = Nothing
        ' Initialize total count of custom values for 2D array
        Dim customCount As Integer = 0
        Dim propertyCanGetValue As Boolean = customValuesProp IsNot Nothing

        If propertyCanGetValue Then
            ' The number of custom columns is set from the first item's list alone. customCount
            ' holds that list's last index, not its length.
            customList = CType(customValuesProp.GetValue(exportData(0)), List(Of String))

            If customList Is Nothing Then
                propertyCanGetValue = False
            Else
                customCount = customList.Count - 1
            End If

        End If

        ' Create 2D array: rows = items, columns = basic properties + custom values
        Dim customValuesTable(exportData.Count - 1, (mappedProperties.Length - 1) + customCount) As Object

        ' Fill array
        For i As Integer = 0 To exportData.Count - 1
            ' Get basic property values
            For p As Integer = 0 To mappedProperties.Length - 1
                customValuesTable(i, p) = mappedProperties(p).GetValue(exportData(i))
            Next

            ' Get custom values if they exist and add those to the array
            If propertyCanGetValue Then
                ' Initialize inner List
                customList = DirectCast(customValuesProp.GetValue(exportData(i)), List(Of String))
                If customList IsNot Nothing AndAlso customList.Count > 0 Then
                    For c As Integer = 0 To customCount
                        customValuesTable(i, (mappedProperties.Length - 1) + c) = customList(c)
                    Next
                End If
            End If
        Next

        Return customValuesTable
    End Function

    Public Shared Sub PopulateCustomHeaders(reportTable As Excel.ListObject,
                                            rightCustomCols As List(Of ProjFieldData),
                                            startColIndex As Integer)
        ' A null table, an empty list of columns, or a start index below 1 leaves the table
        ' unchanged.
        If reportTable Is Nothing OrElse
           rightCustomCols Is Nothing OrElse rightCustomCols.Count = 0 OrElse
           startColIndex <= 0 Then
            Exit Sub
        End If

        ' Sort columns by CustomSortID
        Dim sortedColumns = rightCustomCols.OrderBy(Function(t) t.CustomSortID).ToList()

        Dim displayName As String
        Dim openParenIndex As Integer
        Dim closeParenIndex As Integer
        ' Set header names
        For colIdx As Integer = startColIndex To startColIndex + sortedColumns.Count - 1
            ' colIdx is a 1-based column index within the table, not a sheet column.
            Dim headerCell As Excel.Range = reportTable.HeaderRowRange(1, colIdx)
            displayName = sortedColumns(colIdx - startColIndex).FieldDisplayName

            openParenIndex = displayName.IndexOf("(")
            closeParenIndex = displayName.IndexOf(")")

            ' The header keeps only the text between the first "(" and the first ")". For example,
            ' "Cost (Budget)" gives "Budget". If either bracket is missing or they are out of
            ' order, the full name is used.
            If openParenIndex > -1 And closeParenIndex > -1 Then
                If closeParenIndex > openParenIndex Then
                    displayName = displayName.Substring(openParenIndex + 1, closeParenIndex - openParenIndex - 1)
                End If
            End If
            headerCell.Value = displayName
        Next

        ' Group the columns using Range.Group
        With reportTable.Parent
            ' Table column positions are converted to sheet columns before grouping, because the
            ' table may not start in column A.
            .Range(.Cells(1, reportTable.Range.Columns(startColIndex).column),
                   .Cells(1, reportTable.Range.Columns(startColIndex + sortedColumns.Count - 1).column)).EntireColumn.Group()
        End With
    End Sub

    Public Shared Sub ExtendChartSeriesToRow(parentSheet As Excel.Worksheet, chart As Excel.Chart, ByVal newLastRow As Long,
                           Optional ByVal ySheetLastRow As Long = 0,
                           Optional ByVal yValuesSheet As Excel.Worksheet = Nothing,
                           Optional ByVal useYValuesIndices As List(Of Integer) = Nothing)
        Try
            ' Get the last row of the current series XValues reference
            ' Change the series references to end at our newLastRow
            For i As Integer = 1 To chart.SeriesCollection.Count
                ' 1. Get the series object
                Dim s As Microsoft.Office.Interop.Excel.Series = chart.SeriesCollection(i)

                ' 2. Split out the XValues and YValues references by commas
                Dim splitMarks() As String = s.Formula.Split(","c)

                ' Handling for no Y values which causes an error for calculating ySheetLastRow
                If splitMarks.Length < 4 Then
                    ' A series formula splits into name, X reference, Y reference and order. Fewer
                    ' than four parts stops processing of this series and all later series.
                    Exit For
                End If

                ' 3. Fix each formula
                For j As Integer = 1 To 2
                    ' Work with just the range references: Sheet1!$C$4:$C$129
                    Dim rng As String = splitMarks(j)
                    Dim sheet As Excel.Worksheet

                    ' Use the correct sheet for YValues if useYValuesIndices is selected
                    If j = 2 AndAlso useYValuesIndices IsNot Nothing AndAlso
                    useYValuesIndices.Contains(i) AndAlso yValuesSheet IsNot Nothing Then
                        sheet = yValuesSheet
                    Else
                        sheet = parentSheet
                    End If

                    Dim rngLetter As String = ""
                    Dim rngNumber As String = ""

                    ' 4. Remove "'" & "'!" & "$" if found
                    rng = rng.Replace("'", "")
                    ' Quotes, the sheet prefix and the $ signs are removed so only the bare start
                    ' cell remains. For example, "'Sheet1'!$C$4:$C$129" becomes "C4".
                    If j = 2 AndAlso yValuesSheet IsNot Nothing AndAlso
                        useYValuesIndices IsNot Nothing AndAlso useYValuesIndices.Contains(i) Then
                        rng = rng.Replace(yValuesSheet.Name & "!", "")
                    End If
                    rng = rng.Replace(parentSheet.Name & "!", "")
                    rng = rng.Replace("$", "")

                    ' If this is a range, remove everything but the start
                    If rng.Contains(":") Then
                        rng = rng.Substring(0, rng.IndexOf(":"c))
                    End If

                    ' break apart the start reference
                    For Each letter As Char In rng
                        ' Digits form the row and everything else forms the column. "C4" gives
                        ' letter C and row 4, which is rebuilt as "'Sheet1'!$C$4:$C$200" when
                        ' newLastRow is 200.
                        If Char.IsDigit(letter) Then
                            rngNumber += letter ' Add digit to rngNumber
                        Else
                            rngLetter += letter ' Add letter to rngLetter
                        End If
                    Next

                    ' 5. Build it back up again
                    Dim fullRefAddress As String
                    If ySheetLastRow > 0 AndAlso useYValuesIndices IsNot Nothing AndAlso useYValuesIndices.Contains(i) Then
                        ' A series listed in useYValuesIndices ends at ySheetLastRow when that
                        ' value is positive. Every other series ends at newLastRow.
                        fullRefAddress = $"'{sheet.Name}'!" & $"${rngLetter}{rngNumber}:" & $"${rngLetter}{ySheetLastRow}"
                    Else
                        fullRefAddress = $"'{sheet.Name}'!" & $"${rngLetter}{rngNumber}:" & $"${rngLetter}{newLastRow}"
                    End If

                    ' 6. Set the new range on the series
                    If j = 1 Then
                        ' X values are always read from parentSheet. Only Y values can come from
                        ' yValuesSheet.
                        s.XValues = parentSheet.Range(fullRefAddress)
                    ElseIf j = 2 Then
                        s.Values = sheet.Range(fullRefAddress)
                    End If
                Next
            Next i
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Function TryInitializeExcel() As ValidationResult

        Dim result = ValidationResult.Success()

        Try
            ' The hidden instance with alerts and screen updates switched off lets the workbook be
            ' built without prompts or redraws. DisplayAlerts = False also suppresses the
            ' confirmation prompt when DeleteSheet removes a sheet.
            ExcelApp = New Excel.Application() With {
                .Visible = False,
                .ScreenUpdating = False,
                .DisplayAlerts = False
            }
            ' ExcelWkbks must be set here before CopyTemplateToUserLocation or TryCopyOpenTemplate
            ' runs, because both open the copy through it.
            ExcelWkbks = ExcelApp.Workbooks
        Catch ex As Exception
            If ExcelApp IsNot Nothing Then
                ExcelApp.Quit()
            End If
            result = ValidationResult.Failure(
                    "The Schedule Assistant failed to open Microsoft Excel. Please ensure Microsoft Excel is installed and activated or try again later.")
        End Try

        Return result
    End Function

    Public Function TryCopyOpenTemplate(saveLocation As String) As ValidationResult

        Dim result As ValidationResult = ValidationResult.Success()
        Dim exportFilePath As String = System.IO.Path.Combine(saveLocation, "Schedule Report - ")
        ' The timestamp is accurate to the minute, so two exports within the same minute produce
        ' the same base name.
        Dim datePart As String = DateTime.Now.ToString("yyyyMMdd_HHmm")
        Dim fileNameWithDate As String = ""
        Try
            ' Make a copy of the template from the install directory to the desired file location.
            fileNameWithDate = exportFilePath & datePart & ".xlsx"
            fileNameWithDate = Common.EnsureUniqueFilename(fileNameWithDate)
            ' CopyTo without overwrite throws when the target file exists. That error is reported
            ' as a failure result.
            TemplateFile.CopyTo(fileNameWithDate)
            TargetBook = ExcelWkbks.Open(fileNameWithDate)
        Catch ex As Exception
            result = ValidationResult.Failure(
                "The Schedule Assistant failed to open the template file. " &
                    "This is an Excel file that should be at this location: " &
                    vbNewLine & vbNewLine & TemplateFile.FullName
            )
        End Try

        Return result
    End Function

    Public Sub CleanUp()
        Try
            ' Close(False) discards unsaved changes. Anything the user needs must be saved before
            ' this point, as PresentFileToUser does.
            Try
                TargetBook?.Close(False)
            Finally
                ExcelApp?.Quit() ' DO NOT save the Inspect Data workbook, then close the Excel Application
            End Try
        Catch ex2 As Exception
            Throw ex2
        Finally
            ' The filter is revoked and the COM references are released in Finally, so this runs
            ' even when Close or Quit throws.
            RevokeMessageFilter()
            ' Clean up COM objects
            If TargetBook IsNot Nothing Then
                ' References are released child first: book, sheets, workbooks, then the
                ' application.
                Marshal.ReleaseComObject(TargetBook)
            End If

            If TargetSheets IsNot Nothing Then
                Marshal.ReleaseComObject(TargetSheets)
            End If

            If ExcelWkbks IsNot Nothing Then
                Marshal.ReleaseComObject(ExcelWkbks)
            End If

            If ExcelApp IsNot Nothing Then
                Marshal.ReleaseComObject(ExcelApp)
            End If

            TargetBook = Nothing
            ExcelWkbks = Nothing
            ExcelApp = Nothing
        End Try
    End Sub

    Public Sub PresentFileToUser()
        With ExcelApp
            .WindowState = Excel.XlWindowState.xlMaximized
            ' This restores the alerts and screen updating that were switched off in
            ' TryInitializeExcel before Excel is handed to the user.
            .DisplayAlerts = True
            .ScreenUpdating = True
            .CutCopyMode = False
            .Visible = True
        End With
        Try
            ' Save writes to the path the book was opened from. Failures here are ignored, so the
            ' window is still shown to the user.
            TargetBook.Activate()
            TargetBook.Save()
        Catch
        End Try
    End Sub

    Protected Sub RegisterMessageFilter()
        ' The filter is created from ExcelApp, so this must run after TryInitializeExcel.
        MessageFilter = New ExcelOleMessageFilter(ExcelApp)
        MessageFilter.Register()
    End Sub

    Protected Sub RevokeMessageFilter()
        If MessageFilter IsNot Nothing Then
            MessageFilter.Revoke()
            MessageFilter = Nothing
        End If
    End Sub

End Class
End Namespace
