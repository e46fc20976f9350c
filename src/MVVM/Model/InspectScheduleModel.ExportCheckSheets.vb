' Fills check sheets in an Excel workbook with results read from the active MS Project file.
' GetCheckDetail applies a check's view in Project, selects the visible tasks, and collects each
' task's ID, unique ID, name and extra field values. InsertCheckDetail then writes those records
' into the sheet's first table, resizing it and writing headers for the extra fields.
' InsertCheckSummary and InsertReportInformation fill named summary ranges on the check and
' summary sheets. SpecialExportOutput writes results for checks whose output is built from
' ExtraCheckData rather than from a selection of tasks.
Imports System.Runtime.InteropServices
Imports System.Windows.Markup
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Win32
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.Model.InspectScheduleModel
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel

Namespace MVVM.Model
Partial Public Class InspectScheduleModel
    ''' <summary>
    ''' Maps check numbers 1 through 54 to worksheet names in three families of checks. The names
    ''' must match the workbook's tab names, because the summary range names used below are derived
    ''' from them.
    ''' </summary>
    Private Function GetCheckSheetNames() As Dictionary(Of Long, String)
        Dim checkSheetNames As New Dictionary(Of Long, String) From {
            {1, "DCMA (1)"}, {2, "DCMA (2)"}, {3, "DCMA (3)"}, {4, "DCMA (4)"}, {5, "DCMA (5)"}, {6, "DCMA (6)"}, {7, "DCMA (7)"},
            {8, "DCMA (8)"}, {9, "DCMA (9)"}, {10, "DCMA (10)"}, {11, "DCMA (11)"}, {12, "DCMA (12)"}, {13, "DCMA (13)"}, {14, "DCMA (14)"},
            {15, "DECM (06A204b)"}, {16, "DECM (06A205a)"}, {17, "DECM (06A208a)"}, {18, "DECM (06A209a)"}, {19, "DECM (06A210a)"}, {20, "DECM (06A212a)"},
            {21, "DECM (06A501a)"}, {22, "DECM (06A504a)"}, {23, "DECM (06A504b)"}, {24, "DECM (06A506a)"}, {25, "DECM (06A506b)"}, {26, "DECM (06A506c)"},
            {27, "DECM (10A303a)"}, {28, "OPDEC (1)"}, {29, "OPDEC (2)"}, {30, "OPDEC (3)"}, {31, "OPDEC (4)"}, {32, "OPDEC (5)"}, {33, "OPDEC (6)"},
            {34, "OPDEC (7)"}, {35, "OPDEC (8)"}, {36, "OPDEC (9)"}, {37, "OPDEC (10)"}, {38, "OPDEC (11)"}, {39, "OPDEC (12)"}, {40, "OPDEC (13)"},
            {41, "OPDEC (14)"}, {42, "OPDEC (15)"}, {43, "OPDEC (16)"}, {44, "OPDEC (17)"}, {45, "OPDEC (18)"}, {46, "OPDEC (19)"}, {47, "OPDEC (20)"},
            {48, "OPDEC (21)"}, {49, "OPDEC (22)"}, {50, "OPDEC (23)"}, {51, "OPDEC (24)"}, {52, "OPDEC (25)"}, {53, "OPDEC (26)"}, {54, "OPDEC (27)"}
        }
        Return checkSheetNames
    End Function

    ''' <summary>
    ''' Returns Nothing when the check's view selects no tasks, so callers must handle a missing
    ''' data set. Otherwise, CustomFieldIDs lists the header-derived field IDs first and then the
    ''' check's own custom columns, in the same order that each record's CustomValues are filled.
    ''' </summary>
    Private Function GetCheckDetail(ByVal check As InspectCheckData, ByVal checkSheet As Worksheet) As CheckDataSet
        Dim detailData As CheckDataSet = Nothing
        Dim headerFieldIDs As List(Of Long) = Nothing
        Dim customFieldIDs As List(Of Long) = Nothing

        'Logic to generate the check's details
        '.  Select it in MS Project
        '.  Ensure that it was able to be selected
        '.  The the results of the selection
        '.  Anything of further interest?

        ViewCheckResult(check.Tag)

        ' Selecting the whole sheet makes ActiveSelection cover every task the check's view shows,
        ' which is the set recorded below.
        ProjectApp.SelectSheet()

        ' The null-conditional operator turns a missing selection into Nothing, so an empty view
        ' is handled the same way as an empty task list.
        Dim selectedTasks As Tasks = ProjectApp.ActiveSelection?.Tasks
        If (selectedTasks IsNot Nothing) AndAlso selectedTasks.Count > 0 Then

            '.  Find the detail table
            Dim detailTable As ListObject
            Try
                ' A COM error here means the sheet has no table, and it is rethrown with a
                ' readable message naming the sheet.
                detailTable = checkSheet.ListObjects(1)
            Catch ex As COMException
                Throw New Exception($"Sheet '{checkSheet.Name}' does not have a detail table available to output data to.")
            End Try

            Dim headerRange = detailTable.HeaderRowRange
            ' The first three table columns are UID, ID and task name, so any column past the
            ' third is an extra field column whose header names a field.
            Dim hasExtraHeaders = (headerRange.Columns.Count > 3)
            Dim hasCustomColumns = (check.CustomColumns IsNot Nothing) AndAlso (check.CustomColumns.Count > 0)

            detailData = New CheckDataSet
            detailData.DetailData = New List(Of CheckDetailData)
            detailData.CustomFieldIDs = New List(Of Long)

            '.  Capture the "custom" column headers, if any exist
            If hasExtraHeaders Then
                Dim headerText As String = Nothing
                Dim headerFieldID As Long
                headerFieldIDs = New List(Of Long)
                ' Walks from the fourth header column to the last one. For example, a header
                ' starting at column B with 5 columns covers columns E and F.
                For colNum = headerRange.Column + 3 To headerRange.Column + headerRange.Columns.Count - 1
                    headerText = checkSheet.Cells(headerRange.Row, colNum).Value
                    Try
                        ' Header text is first looked up by value in the settings map, and the
                        ' first matching key wins. Otherwise the text is treated as a Project
                        ' field name.
                        If SettingsFieldIDToTemplateHeader.ContainsValue(headerText) Then
                            'The FieldID was stored in the detailTable's "Custom #" header
                            headerFieldID = (From pair In SettingsFieldIDToTemplateHeader
                                             Where pair.Value = headerText
                                             Select pair.Key).First
                        Else
                            'The FieldName is stored in the detailTable's "Custom #" header
                            headerFieldID = ProjectApp.FieldNameToFieldConstant(headerText)
                        End If

                    Catch ex As Exception
                        ' A header that resolves to no field is stored as 0. InsertCheckDetail
                        ' skips zero IDs when it rebuilds the columns and headers.
                        headerFieldID = 0
                    End Try
                    headerFieldIDs.Add(headerFieldID)
                Next

                ' The header IDs are recorded so that InsertCheckDetail can rewrite the same
                ' headers after resizing the table.
                detailData.CustomFieldIDs.AddRange(headerFieldIDs)
            End If

            If hasCustomColumns Then
                ' Custom columns are sorted by CustomSortID so that value order and header order
                ' agree.
                customFieldIDs = (From col As ProjFieldData In check.CustomColumns
                                  Order By col.CustomSortID
                                  Select col.FieldID).ToList
                detailData.CustomFieldIDs.AddRange(customFieldIDs)
            End If

            'Iterate through the list of selected tasks,
            '.  Capture the task detail
            For Each task As Microsoft.Office.Interop.MSProject.Task In selectedTasks
                ' CustomValues stays Nothing when there are neither extra headers nor custom
                ' columns.
                Dim record As New CheckDetailData With {
                        .ID = task.ID,
                        .UID = task.UniqueID,
                        .TaskName = task.Name,
                        .CustomValues = Nothing
                    }

                If hasExtraHeaders Then
                    record.CustomValues = New List(Of String)
                    For Each fieldName As Long In headerFieldIDs
                        ' Values are read with GetField in the same order as headerFieldIDs,
                        ' keeping each value aligned with its column.
                        record.CustomValues.Add(task.GetField(fieldName))
                    Next
                End If

                If hasCustomColumns Then
                    If record.CustomValues Is Nothing Then
                        record.CustomValues = New List(Of String)
                    End If

                    For Each fieldName As Long In customFieldIDs
                        record.CustomValues.Add(task.GetField(fieldName))
                    Next
                End If

                detailData.DetailData.Add(record)

            Next

            If headerRange IsNot Nothing Then
                ' Releases the COM wrappers for the header range and the table, so Excel is not
                ' kept alive by references held in this routine.
                Marshal.ReleaseComObject(headerRange)
            End If

            If detailTable IsNot Nothing Then
                Marshal.ReleaseComObject(detailTable)
            End If
        End If

        Return detailData
    End Function

    ''' <summary>
    ''' Writes records into the sheet's first table. UID, ID and TaskName fill columns 1 to 3, and
    ''' each nonzero custom field ID adds a CustomValues column starting at column 4, with a header
    ''' built from the field's display text.
    ''' </summary>
    Private Sub InsertCheckDetail(ByVal checkDetail As List(Of CheckDetailData), ByVal checkSheet As Worksheet, Optional ByVal customFieldIDs As List(Of Long) = Nothing)
        Dim detailTable As ListObject = checkSheet.ListObjects(1)
        Dim detailColumns As List(Of ReportColumnMapping) = New List(Of ReportColumnMapping) From {
            New ReportColumnMapping("UID", 1),
            New ReportColumnMapping("ID", 2),
            New ReportColumnMapping("TaskName", 3)
        }

        Dim templateHeaderNames As List(Of String) = Nothing

        'Insert all CustomFields that have a valid header into
        'the table. These columns always start in column 4
        If customFieldIDs IsNot Nothing Then
            Dim customItemColumn As Integer = 4
            Dim fieldDisplayName As String

            templateHeaderNames = New List(Of String)

            For Each fieldID As Long In customFieldIDs
                If fieldID <> 0 Then
                    detailColumns.Add(New ReportColumnMapping("CustomValues", customItemColumn))
                    customItemColumn += 1

                    ' Uses the field's display text when there is one and falls back to its
                    ' Project field name otherwise.
                    fieldDisplayName = Common.GetFieldDisplayText(ProjectApp, fieldID)

                    If String.IsNullOrEmpty(fieldDisplayName) Then
                        fieldDisplayName = ProjectApp.FieldConstantToFieldName(fieldID)
                    Else
                        ' Removes the parenthesis and the space before it. For example, "A (B)"
                        ' becomes "AB".
                        fieldDisplayName = fieldDisplayName.Replace(" (", "").Replace(")", "")
                    End If

                    templateHeaderNames.Add(fieldDisplayName)
                End If
            Next
        End If

        ' Each row of the array is one record and each column follows detailColumns, so its width
        ' is 3 plus the number of nonzero custom fields.
        Dim detailDataArray = ExcelHelper.ConvertListToArray(checkDetail, detailColumns)

        Dim firstColumn As Long = detailTable.Range.Column
        ' This value is the fourth table column, where the custom headers start.
        Dim lastDesiredColumn As Long = firstColumn + 3
        ' For a table starting at column B with 3 fixed and 2 custom columns, the array width is
        ' 5, so lastColumn is 2 + 5 - 1 = 6 (column F).
        Dim lastColumn As Long = firstColumn + detailDataArray.GetLength(1) - 1
        Dim firstRow As Long = detailTable.Range.Row
        ' The header row counts as one extra row. With the header in row 5 and 10 records, lastRow
        ' is 15 and the data fills rows 6 through 15.
        Dim lastRow As Long = firstRow + detailDataArray.GetLength(0)

        Dim resizeRange = DirectCast(checkSheet,
                                     _Worksheet)(checkSheet.Cells(firstRow, firstColumn),
                                                 checkSheet.Cells(lastRow, lastColumn))

        'Expand or contract the table to the size of the detailData array
        detailTable.Resize(resizeRange)

        ' Headers are written after the resize so that they land in columns the table now
        ' includes.
        If templateHeaderNames IsNot Nothing AndAlso templateHeaderNames.Count > 0 Then
            Dim headerCol As Integer = lastDesiredColumn
            Dim headerRow As Long = detailTable.HeaderRowRange.Row

            For Each headerName As String In templateHeaderNames
                checkSheet.Cells(headerRow, headerCol).value = headerName
                headerCol += 1
            Next
        End If

        ' When the table has no data body, the array is written below the header through the
        ' resized range instead of through DataBodyRange.
        If detailTable.DataBodyRange Is Nothing Then
            'No records were inserted into this table
            resizeRange.Rows(2, Type.Missing).Value = detailDataArray
        Else
            'There are records in the table
            detailTable.DataBodyRange.Value = detailDataArray

            'Remove any banding from rows without records
            resizeRange.Offset(1, 0).Resize(resizeRange.Rows.Count - 1, Type.Missing).Interior.ColorIndex = XlColorIndex.xlColorIndexNone

            'Force the table's banding to not update background colors (fires worksheet event)
            Dim tempStyle = detailTable.TableStyle
            ' Clearing and then reapplying the same style makes Excel redraw the table's banding
            ' over the new rows.
            detailTable.TableStyle = ""
            detailTable.TableStyle = tempStyle
        End If

        If resizeRange IsNot Nothing Then
            Marshal.ReleaseComObject(resizeRange)
        End If

        If detailTable IsNot Nothing Then
            Marshal.ReleaseComObject(detailTable)
        End If

    End Sub

    ''' <summary>
    ''' Writes the check's name, result and count into the sheet's named summary range. Total,
    ''' percentage and goal are added for non-OPDEC sheets. The routine returns early if the range
    ''' is missing, and DCMA (12) is skipped.
    ''' </summary>
    Private Sub InsertCheckSummary(ByVal summData As CheckSummaryData, ByVal checkSheet As Worksheet)
        ' The range name is built from the sheet name. For example, "DCMA (3)" becomes
        ' "Summary_DCMA_3".
        Dim summaryRangeName As String = String.Format("Summary_{0}", checkSheet.Name.Replace(" (", "_").Replace(")", ""))

        If Not ExcelHelper.RangeExists(checkSheet, summaryRangeName) Then Return

        'Exclude adding summary data for DCMA 12
        If checkSheet.Name = "DCMA (12)" Then Return


        ' Values start at the fourth cell of the named range and go down the same column, one row
        ' per item.
        Dim summaryRange As Range = checkSheet.Range(summaryRangeName).Cells(4)
        Dim firstCol As Long = summaryRange.Column
        Dim firstRow As Long = summaryRange.Row

        '.  Make sure the appropriate values are being linked in.


        checkSheet.Cells(firstRow, firstCol).value = summData.Name
        checkSheet.Cells(firstRow + 1, firstCol).value = summData.Result
        checkSheet.Cells(firstRow + 2, firstCol).value = summData.Count

        If Not checkSheet.Name.Contains("OPDEC") Then
            checkSheet.Cells(firstRow + 3, firstCol).value = summData.Total
            checkSheet.Cells(firstRow + 4, firstCol).value = summData.Percentage
            ' The leading apostrophe makes Excel store the goal as text instead of converting it
            ' to a number or date.
            checkSheet.Cells(firstRow + 5, firstCol).value = $"'{summData.Goal}"
        End If

        summaryRange = checkSheet.Cells(firstRow + 1, firstCol)
        ' Only the exact text "PASS" gets green styling. Any other result, including an empty one,
        ' is styled red.
        If summData.Result = "PASS" Then
            summaryRange.Interior.Color = RGB(198, 239, 206)
            summaryRange.Font.Color = RGB(0, 97, 0)
            summaryRange.Font.Bold = True
        Else
            summaryRange.Interior.Color = RGB(255, 199, 206)
            summaryRange.Font.Color = RGB(156, 0, 6)
            summaryRange.Font.Bold = True
        End If

        'Insert a special goal header and data if one is defined
        summaryRange = checkSheet.Cells(firstRow + 6, firstCol)
        ' The label in the cell to the left of the seventh row decides which extra value, if any,
        ' goes into that row. An unknown label leaves the row untouched.
        Dim cellText As String = summaryRange.Offset(0, -1).Value
        If Not String.IsNullOrWhiteSpace(cellText) Then
            Select Case cellText
                Case "Prior File Name"
                    summaryRange.Font.Size = 10
                    summaryRange.Value = _savedRunData.PriorFileName
                    Return
                Case "Status Date"
                    summaryRange.Value = ProjectApp.ActiveProject.StatusDate
                    summaryRange.NumberFormat = "m/d/yyyy"
                    Return
                Case "Default Calendar"
                    summaryRange.Value = ProjectApp.ActiveProject.Calendar.Name
                    Return
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Fills the summary sheet's "ReportInfo" range with the run time, the current file name and
    ''' the status date saved from the run. It then activates that sheet so the workbook opens on
    ''' it.
    ''' </summary>
    Private Sub InsertReportInformation(ByVal summSheet As Worksheet)
        Dim summaryRangeName As String = "ReportInfo"

        If Not ExcelHelper.RangeExists(summSheet, summaryRangeName) Then Return

        Dim infoRange As Range = summSheet(summaryRangeName)
        ' The run time is stored as formatted text, not as an Excel date value.
        Dim nowText As String = Now.ToString("M/d/yyyy h:mm tt")

        'Print RunDate/Time, project filename, and current status date
        infoRange.Cells(1).value = nowText
        infoRange.Cells(2).value = _savedRunData.CurrentFileName
        infoRange.Cells(3).value = _savedRunData.CurrentStatusDate

        summSheet.Activate()

    End Sub

    Partial Public Class SpecialExportOutput
        Private Property ProjectApp As Microsoft.Office.Interop.MSProject.Application

        Private Property ThisProject As Project

        Private Property Data As ExtraCheckData

        Public Sub New(ByVal extraData As ExtraCheckData, ByVal projectApplication As Microsoft.Office.Interop.MSProject.Application)
            Data = extraData
            ProjectApp = projectApplication
            ThisProject = projectApplication.ActiveProject
        End Sub

        ''' <summary>
        ''' Writes PASS or FAIL into the sixth cell of the sheet's summary range and colours it. A
        ''' Score with no value counts as FAIL.
        ''' </summary>
        Public Sub ExportCritPathTestData(ByVal checkSheet As Worksheet, ByVal check As InspectCheckData)
            Dim summaryRangeName As String = "Summary_" & checkSheet.Name.Replace(" (", "_").Replace(")", "")

            If Not ExcelHelper.RangeExists(checkSheet, summaryRangeName) Then Return

            Dim resultRange As Range = checkSheet.Range(summaryRangeName).Cells(6)
            resultRange.Value = If(check.Score.GetValueOrDefault(), "PASS", "FAIL")

            If check.Score.GetValueOrDefault() Then
                resultRange.Interior.Color = RGB(198, 239, 206)
                resultRange.Font.Color = RGB(0, 97, 0)
                resultRange.Font.Bold = True
            Else
                resultRange.Interior.Color = RGB(255, 199, 206)
                resultRange.Font.Color = RGB(156, 0, 6)
                resultRange.Font.Bold = True
            End If
        End Sub

        ''' <summary>
        ''' Fills the first data row of the sheet's table with the CPLI task's details and index,
        ''' then fills the summary range. The routine returns quietly if the task or the table
        ''' cannot be found.
        ''' </summary>
        Public Sub ExportCPLIData(ByVal checkSheet As Worksheet, ByVal check As InspectCheckData, ByVal majorEventFieldID As Long)
            ' The task is looked up by the unique ID stored in Data.CPLI, so the task's display ID
            ' may differ from the one written to the sheet.
            Dim cpliTask As Microsoft.Office.Interop.MSProject.Task = ThisProject.Tasks.UniqueID(CInt(Data.CPLI.TaskUID))

            If cpliTask Is Nothing Then Return

            Dim detailTable As ListObject
            Dim summaryRangeName As String
            Dim firstRow As Long
            Dim firstCol As Long

            Try
                detailTable = checkSheet.ListObjects(1)
            Catch ex As Exception
                Return
            End Try

            firstRow = detailTable.DataBodyRange.Row
            firstCol = detailTable.DataBodyRange.Column

            checkSheet.Cells(firstRow, firstCol).Value = cpliTask.UniqueID
            checkSheet.Cells(firstRow, firstCol + 1).Value = cpliTask.ID
            checkSheet.Cells(firstRow, firstCol + 2).Value = cpliTask.Name
            ' The fourth column shows the task's value for the major-event field that the caller
            ' passes in.
            checkSheet.Cells(firstRow, firstCol + 3).Value = cpliTask.GetField(majorEventFieldID)
            checkSheet.Cells(firstRow, firstCol + 4).Value = cpliTask.Finish
            ' TotalSlack is passed to Common.FormatDuration as a whole number, together with the
            ' project, so that it is shown as a readable duration.
            checkSheet.Cells(firstRow, firstCol + 5).Value = Common.FormatDuration(CLng(cpliTask.TotalSlack), ThisProject)
            checkSheet.Cells(firstRow, firstCol + 6).Value = Data.CPLI.PathLength
            ' The index is rounded to two decimals in the table, but the summary below writes the
            ' unrounded value.
            checkSheet.Cells(firstRow, firstCol + 7).Value = Math.Round(CDbl(Data.CPLI.IndexValue), 2)

            summaryRangeName = "Summary_" & checkSheet.Name.Replace(" (", "_").Replace(")", "")

            If ExcelHelper.RangeExists(checkSheet, summaryRangeName) Then
                firstRow = checkSheet.Range(summaryRangeName).Cells(4).Row
                firstCol = checkSheet.Range(summaryRangeName).Cells(4).Column

                checkSheet.Cells(firstRow, firstCol).value = check.Name
                ' Result and count are marked "NA" because this check's outcome is given by the
                ' index value and the goal.
                checkSheet.Cells(firstRow + 1, firstCol).value = "NA"
                checkSheet.Cells(firstRow + 2, firstCol).value = "NA"
                checkSheet.Cells(firstRow + 3, firstCol).value = Data.CPLI.IndexValue
                checkSheet.Cells(firstRow + 4, firstCol).value = check.Goal
            End If

            If detailTable IsNot Nothing Then
                Marshal.ReleaseComObject(detailTable)
            End If
        End Sub
    End Class

End Class
End Namespace
