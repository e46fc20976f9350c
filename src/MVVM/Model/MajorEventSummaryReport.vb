Imports System.Xaml
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.Helpers
Imports System.Runtime.CompilerServices
Imports ScheduleAssistant.MVVM.ViewModel.CalendarMgmtViewModel

Namespace MVVM.Model
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<DataContract(Name:="MajorEventSummaryReport")>
Partial Public Class MajorEventSummaryReport
    Inherits Report(Of MajorEventSummaryData)

    ' The report's table on the "Major Event Summary" sheet.
    Public Const TABLENAME As String = "MajorEventSummary"
    ' Excel colour values (red + green * 256 + blue * 65536): light red for a date later than the
    ' one in the column before it, light green for an earlier one.
    Private Const LATERCOLOR As Integer = 13421823
    Private Const EARLIERCOLOR As Integer = 13434828

    Private _Data As MajorEventSummaryData
    Private _ExclusionTag As String
    Private _saveTrendData As Boolean
    Private _useWeeklyTrend As Boolean
    Private _useMonthlyTrend As Boolean
    Private _UserCalendarSettings As ScheduleAssistant.MVVM.ViewModel.CalendarMgmtViewModel.CalendarSettings
    Private _saveFileName As String

    <IgnoreDataMember>
    Protected Overrides ReadOnly Property StepCount As Integer
        Get
            Return 2
        End Get
    End Property

    <IgnoreDataMember>
    Public Overrides Property Data As MajorEventSummaryData
        Get
            Return _Data
        End Get
        Set(value As MajorEventSummaryData)
            _Data = value
        End Set
    End Property

    <IgnoreDataMember>
    Public Overrides Property ExclusionTag As String
        Get
            Return _ExclusionTag
        End Get
        Set(value As String)
            _ExclusionTag = value
        End Set
    End Property

    ''' <summary>
    ''' The explicit Name and Order keep saved profiles readable if the property is renamed. The
    ''' three trend settings are persisted, while Data and ExclusionTag are not.
    ''' </summary>
    <DataMember(Name:="SaveTrendData", Order:=1)>
    Public Property SaveTrendData As Boolean
        Get
            Return _saveTrendData
        End Get
        Set(value As Boolean)
            _saveTrendData = value
            OnPropertyChanged("SaveTrendData")
        End Set
    End Property

    <DataMember(Name:="UseWeeklyTrend", Order:=2)>
    Public Property UseWeeklyTrend As Boolean
        Get
            Return _useWeeklyTrend
        End Get
        Set(value As Boolean)
            _useWeeklyTrend = value
            OnPropertyChanged("UseWeeklyTrend")
        End Set
    End Property

    <DataMember(Name:="UseMonthlyTrend", Order:=3)>
    Public Property UseMonthlyTrend As Boolean
        Get
            Return _useMonthlyTrend
        End Get
        Set(value As Boolean)
            _useMonthlyTrend = value
            OnPropertyChanged("UseMonthlyTrend")
        End Set
    End Property

    Public Overrides Property UserCalendarSettings As ScheduleAssistant.MVVM.ViewModel.CalendarMgmtViewModel.CalendarSettings
        Get
            Return _UserCalendarSettings
        End Get
        Set(value As ScheduleAssistant.MVVM.ViewModel.CalendarMgmtViewModel.CalendarSettings)
            _UserCalendarSettings = value
        End Set
    End Property

    'Constructor - report name and the defining exlcusion tag
    Sub New(projectApp As MSProject.Application, profileName As String, viewWindow As ReportsView)
        MyBase.New(projectApp, profileName, viewWindow)
        Name = "Major Event Summary"
        ' SetReportData looks for this tag inside each task's exclusion field.
        ExclusionTag = "{MES}"
    End Sub

    'Validation
    Public Overrides Function ValidateSettings() As ValidationResult
        'First check if a reporting calendar is defined that includes the current file's Status Date
        Dim calendarResult As ValidationResult = ValidateUserCalendar(ThisProject.Start, ThisProject.Finish)
        If Not calendarResult.IsValid Then
            Return calendarResult
        End If

        ' The period lookups below take the Status Date as a Date, so "NA" stops here.
        calendarResult = ValidateStatus()
        If Not calendarResult.IsValid Then
            Return calendarResult
        End If

        'If the report period can be found in the reporting calendar, move on to other settings validations
        If Not UseMonthlyTrend AndAlso Not UseWeeklyTrend Then
            calendarResult = ValidationResult.Failure("Please select either a weekly or monthly trend to use for this report.")
            Return calendarResult
        End If

        'Get the period data based on user selection
        Dim periodData As Object = Nothing
        ' Monthly wins when both trend options are set. SetReportData uses the same precedence, so
        ' validation and the saved period agree.
        If UseMonthlyTrend Then
            periodData = UserCalendarSettings.GetMonthlyDataFromDate(ThisProject.StatusDate)
        Else
            periodData = UserCalendarSettings.GetWeeklyDataFromDate(ThisProject.StatusDate)
        End If

        If periodData Is Nothing Then
            calendarResult = ValidationResult.Failure(
                $"A report period encompassing the current file's Status Date of {ThisProject.StatusDate} " &
                "was not found in your reporting calendar. Please check your reporting calendar and " &
                "try again.")
            Return calendarResult
        End If

        'If saving trend data, check if a file already exists for the current report period.
        Dim trendDataFilename As String = ScheduleAssistant.MVVM.ViewModel.TrendDataViewModel.GetTrendDataFilename(Name, UseMonthlyTrend, periodData)
        ' The overwrite warning appears only when saving is on and a file for this exact period
        ' already exists. An empty filename skips the check.
        If SaveTrendData AndAlso Not String.IsNullOrWhiteSpace(trendDataFilename) AndAlso File.Exists(trendDataFilename) Then
            Dim trendWarningResult As ValidationResult = ValidationResult.Warning(
                "A trend data file already exists for the current report period. " &
                "If you continue, your existing Major Event Summary trend data file will be overwritten. " &
                "Do you want to continue generating the report?")

            'Prompt the user for a response to the validation warning message: Yes to overwrite existing file, No to cancel report generation
            If trendWarningResult.WarnUserAndGetResult(ViewWindow, $"{Name} Report") = MessageBoxResult.No Then
                ' Answering No turns the warning into an invalid result with an empty message, so
                ' report generation stops.
                trendWarningResult.IsValid = False
                trendWarningResult.Message = ""
            End If

            Return trendWarningResult
        End If

        Return calendarResult
    End Function

    'Set report data
    Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)
        Try
            If ThisProject Is Nothing OrElse ThisProject.Tasks Is Nothing Then Exit Sub

            Dim statusDate As Date
            ' If the status date does not parse as a date, the method exits before Data is
            ' replaced, so the previous data remains.
            If Not Date.TryParse(CStr(ThisProject.StatusDate), statusDate) Then Exit Sub

            'For trend data purposes, find the current report period for this report based on the period selected by the user
            Dim periodData As Object = Nothing
            If UseMonthlyTrend Then
                periodData = UserCalendarSettings.GetMonthlyDataFromDate(statusDate)
            ElseIf UseWeeklyTrend Then
                periodData = UserCalendarSettings.GetWeeklyDataFromDate(statusDate)
            End If
            ' If no period is found, ReportPeriod keeps its previous value.
            If periodData IsNot Nothing Then ReportPeriod = periodData.ReportPeriod

            'Get filtered list of tasks for report
            Dim filteredTasks As List(Of MSProject.Task) =
                ThisProject.Tasks.Cast(Of Object).
                Select(Function(task) DirectCast(task, MSProject.Task)).
                Where(Function(task) task IsNot Nothing AndAlso
                    task.Active AndAlso Not String.IsNullOrEmpty(task.GetField(CInt(SettingsProfile.MajorEventFieldId)))).
                Select(Function(task) task).
                ToList()

            'Set report data
            Data = New MajorEventSummaryData With {
                .MajorEvents = New List(Of MajorEventTaskData)
            }
            For Each t As MSProject.Task In filteredTasks
                Dim reportTask As ReportTaskData = ReportTaskData.GetBaseFromProject(t, SettingsProfile.ExclusionFieldId)
                reportTask.SetDisplayTextForDurations(ThisProject)
                Dim majorEventsTask As MajorEventTaskData = MajorEventTaskData.CreateFromBase(reportTask, t.GetField(CInt(SettingsProfile.MajorEventFieldId)))
                ' Exclusion uses a substring match, so the exclusion field can hold this tag
                ' alongside other text.
                If excludeExclusions AndAlso majorEventsTask.ExcludeFieldValue.Contains(ExclusionTag) Then Continue For
                Data.MajorEvents.Add(majorEventsTask)
            Next

            'Save trend data
            If SaveTrendData Then
                _saveFileName = ScheduleAssistant.MVVM.ViewModel.TrendDataViewModel.GetTrendDataFilename(Name, UseMonthlyTrend, periodData)
                ' Data has already been rebuilt when this throws, so only the file save is
                ' skipped.
                If String.IsNullOrWhiteSpace(_saveFileName) Then Throw New Exception("Could not determine trend data filename to save.")
                Data.Selected = True
                Data.Save(New FileInfo(_saveFileName))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    'Actually run the report
    Public Overrides Sub RunReport(ByVal reportWorkbook As Microsoft.Office.Interop.Excel.Workbook, ByVal reportProgress As Action(Of String, Boolean))
        Dim reportSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim reportTable As Microsoft.Office.Interop.Excel.ListObject = Nothing
        Dim commentsStartCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim commentsEndCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim tableRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            '----------------------------------------------------------------------------------
            ' Get the sheets, table objects, and comments range on each for targeted updating
            '----------------------------------------------------------------------------------

            reportProgress($"{Name} - Gathering template sheets and ranges...", True)

            'Check for report data before going through the motions of getting report sheets and tables
            If Data Is Nothing OrElse Data.MajorEvents Is Nothing OrElse
                Data.MajorEvents.Count = 0 Then Exit Sub

            'Find the Excel list table objects in Excel
            reportSheet = GetReportSheet(reportWorkbook)
            If reportSheet Is Nothing Then Exit Sub

            Dim templateTableNames As New List(Of String) From {
                TABLENAME
            }
            reportTable = GetReportTables(reportSheet, templateTableNames).FirstOrDefault
            If reportTable Is Nothing Then Exit Sub

            '------------------------------------------
            ' Handle trend data settings file
            '------------------------------------------
            Dim trendSettingsFile As String =
            Path.Combine(
                TrendDataViewModel.TrendDataRootFolder,
                $"{TrendDataViewModel.MajorEventFolderName} Trend Settings.xml")
            ' This is decided from the settings file as it was before this run's own period is
            ' recorded below.
            Dim hasExistingTrendData As Boolean = False

            'Read trend settings file from disk
            Dim trendSettings As New TrendDataSettings
            Dim trendSettingsFileInfo As New FileInfo(trendSettingsFile)
            If File.Exists(trendSettingsFile) Then
                'Read from disk if it exists
                trendSettings = trendSettings.Read(trendSettingsFileInfo)

                'Find out if we have existing trend data selected to date
                If trendSettings IsNot Nothing AndAlso
                    trendSettings.TrendDataList IsNot Nothing AndAlso
                    trendSettings.TrendDataList.Count > 0 Then
                    If trendSettings.TrendDataList.Any(Function(t) t.Selected) Then
                        hasExistingTrendData = True
                    End If
                End If
            End If

            'Save/update trend settings 
            'Update the trend settings based on what we have done in the UI here, if the user is requesting that we save trend data from this report run.
            If SaveTrendData Then
                ' _saveFileName is set in SetReportData, so that must run first with SaveTrendData
                ' on for this to point at the file just saved.
                trendSettings.SetPeriodSelectionDefault(ReportPeriod, _saveFileName)
                trendSettings.Save(trendSettingsFileInfo)
            End If

            '-------------------------------------------------------------------
            ' Read trend data once into UI and get objects setup to use this
            ' data for easy lookups as we rip through the table and output sheet.
            ' Main index on this is the UID - was a cool way to go and fast.
            '-------------------------------------------------------------------
            Dim allUIDs As HashSet(Of Long) = New HashSet(Of Long)(Data.MajorEvents.Select(Function(m) m.UID))
            ' This stays Nothing unless hasExistingTrendData is set. Every use below is guarded by
            ' that flag.
            Dim indexedTrendData As Dictionary(Of Long, Dictionary(Of String, DateTime?)) = Nothing
            Dim trendDataColumnHeaders As List(Of String) = New List(Of String)
            If hasExistingTrendData Then
                indexedTrendData = GetIndexedTrendData(trendSettings, trendDataColumnHeaders, allUIDs)

                'Get the new set of UIDs to be processed, and therefore appear in the table on the report, which include any that used to be in the list but are no longer active
                For Each trendUID As Long In indexedTrendData.Keys
                    allUIDs.Add(trendUID)
                Next
            End If

            '------------------------------------------------------------------------
            ' Find the starting cell for comments so we can insert the table before
            ' writing any data. This avoids the Excel TypeError if we write to the
            ' table first, resulting in a protected comments cell that is no
            ' longer in the location we expect.
            '-------------------------------------------------------------------------            
            If ExcelHelper.RangeExists(reportSheet, "Comments") Then
                commentsStartCell = reportSheet.Range("Comments")
            End If

            Dim useableTableCols As Integer = reportTable.Range.Columns.Count
            Dim numTrendDataCols As Integer = trendDataColumnHeaders.Count
            Dim fieldTotalCols As Integer = useableTableCols + numTrendDataCols

            Dim targetTable As Microsoft.Office.Interop.Excel.ListObject = reportTable
            ' The table width is the template columns plus one column per trend snapshot. For
            ' example, 7 template columns (4 standard plus 3 variance) and 2 snapshots give 9
            ' columns.
            tableRange = reportSheet.Range(
                reportSheet.Cells(targetTable.Range.Row, targetTable.Range.Column),
                reportSheet.Cells(
                targetTable.Range.Row + allUIDs.Count,
                targetTable.Range.Column + fieldTotalCols - 1))

            '-----------------------------------------
            ' Extend the table for the required rows
            '-----------------------------------------
            If commentsStartCell IsNot Nothing Then
                ' The comments block goes one column past the right edge of the resized table,
                ' which leaves a single empty column between them. For example, a table starting
                ' in column 1 that is 9 columns wide ends in column I, so the comments move to
                ' column K. This must happen before the Resize below so the table never grows over
                ' the protected comments cells.
                commentsEndCell = reportSheet.Range(
                    reportSheet.Cells(commentsStartCell.Row, tableRange.Column + tableRange.Columns.Count + 1),
                    reportSheet.Cells(
                    commentsStartCell.Row + commentsStartCell.Rows.Count - 1,
                    tableRange.Column + tableRange.Columns.Count + 1))

                'Move only if we have some space to move... There might be times when we want no comments.
                If Not commentsEndCell.Address = commentsStartCell.Address Then
                    ExcelHelper.MoveRange(commentsStartCell, commentsEndCell, True)
                    commentsStartCell = commentsEndCell
                End If
            End If

            targetTable.Resize(tableRange)
            ' This only drops the alias. reportTable still refers to the same table and is
            ' released in Finally.
            targetTable = Nothing

            'Populate the column headers
            PopulateColumnHeaders(reportSheet, reportTable, trendDataColumnHeaders)

            '-----------------------------------------
            'Put the table data in the appropriate cells
            '-----------------------------------------
            Dim dictMajorEvents As Dictionary(Of Long, MajorEventTaskData) = Data.MajorEvents.ToDictionary(Function(m) m.UID)
            Dim trendData As Dictionary(Of String, DateTime?) = Nothing
            ' Rows start at the first data row, just below the header row.
            Dim currentTableRow As Long = reportTable.DataBodyRange.Row
            reportProgress($"{Name} - Inserting report data...", True)
            For Each uid As Long In allUIDs
                ' Each row starts again at the table's first column. Column positions are absolute
                ' sheet columns.
                Dim currentCol As Integer = reportTable.Range.Column

                'Get item data
                Dim currentItem As MajorEventTaskData = Nothing
                ' currentItem stays Nothing for a UID with no current major event. Its ID, Name
                ' and Major Event cells are then written empty through ?., and Finish, Slack and
                ' Delta are left unwritten.
                dictMajorEvents.TryGetValue(uid, currentItem)

                reportSheet.Cells(currentTableRow, currentCol).Value = uid
                currentCol += 1
                reportSheet.Cells(currentTableRow, currentCol).Value = currentItem?.ID
                currentCol += 1
                reportSheet.Cells(currentTableRow, currentCol).value = currentItem?.Name
                currentCol += 1
                reportSheet.Cells(currentTableRow, currentCol).Value = currentItem?.MajorEvent
                currentCol += 1

                'Populate the trend data
                If hasExistingTrendData Then
                    ' TryGetValue resets trendData to Nothing when the UID has no snapshot values,
                    ' so a value left over from the previous row is never reused.
                    indexedTrendData.TryGetValue(uid, trendData)
                    For i = 0 To trendDataColumnHeaders.Count - 1
                        Dim currentTrendDate As DateTime? = Nothing
                        If trendData IsNot Nothing Then trendData.TryGetValue(trendDataColumnHeaders(i), currentTrendDate)
                        ' A snapshot with no finish date for this UID gives an empty cell, not a
                        ' zero date.
                        reportSheet.Cells(currentTableRow, currentCol).Value = If(currentTrendDate.HasValue, currentTrendDate.Value.ToShortDateString(), "")
                        currentCol += 1
                    Next
                End If

                'Populate Finish, Total Slack, Prior Period Delta
                If currentItem IsNot Nothing Then
                    ' .Date drops any time portion, so only the calendar date is shown.
                    reportSheet.Cells(currentTableRow, currentCol).Value = currentItem.CurrentFileFinish.Date.ToShortDateString()
                    currentCol += 1
                    reportSheet.Cells(currentTableRow, currentCol).Value = currentItem.TotalSlackDisplay
                    currentCol += 1
                    ' trendData holds only this UID's snapshot values, so the delta needs a value in
                    ' the newest snapshot column.
                    If hasExistingTrendData AndAlso trendData IsNot Nothing AndAlso trendData.ContainsKey(trendDataColumnHeaders.Last()) Then
                        Dim currentCell As String = ExcelHelper.GetExcelColumnLetter(currentCol - 3)
                        Dim priorCell As String = ExcelHelper.GetExcelColumnLetter(currentCol - 2)
                        ' The delta is written as a formula, not a value. currentCol has moved
                        ' past Finish and Total Slack, so currentCol - 2 is the current Finish
                        ' column and currentCol - 3 is the last trend column, which is the newest
                        ' earlier snapshot. The formula is current Finish minus newest snapshot,
                        ' so a positive result means the event moved later. For example, with
                        ' trend column G, Finish H and delta J on row 5, the formula is =H5-G5.
                        ' The cells these letters point to depend on the column order written
                        ' above, so keep that order.
                        reportSheet.Cells(currentTableRow, currentCol).Formula = $"={priorCell}{currentTableRow}-{currentCell}{currentTableRow}"
                    Else
                        reportSheet.Cells(currentTableRow, currentCol).value = "No trend data to compare against."
                    End If
                End If

                currentTableRow += 1
            Next

            'Extend the comments formatting and locations
            If commentsStartCell IsNot Nothing Then
                ' The comments block is extended down to the last written row. It copies the
                ' formatting of its own last cell.
                commentsEndCell = reportSheet.Range(
                    commentsStartCell.Cells(commentsStartCell.Cells.Count),
                    reportSheet.Cells(currentTableRow - 1, commentsStartCell.Column))
                ExcelHelper.PaintFormatting(commentsStartCell.Cells(commentsStartCell.Cells.Count), commentsEndCell)
            End If

            Dim metadataSheetNames As New List(Of String)
            For Each oSheet As Microsoft.Office.Interop.Excel.Worksheet In reportWorkbook.Sheets
                If Not oSheet.Name = reportSheet.Name Then
                    metadataSheetNames.Add(oSheet.Name)
                End If
            Next

            reportProgress("", False)

        Catch ex As Exception
            Throw
        Finally
            ' This releases the COM references held in locals, including after a failure, so Excel
            ' objects are not kept alive by this method.
            If tableRange IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(tableRange)
            If commentsStartCell IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(commentsStartCell)
            If commentsEndCell IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(commentsEndCell)
            If reportTable IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportTable)
            If reportSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
        End Try
    End Sub

    Private Sub PopulateColumnHeaders(reportSheet As Microsoft.Office.Interop.Excel.Worksheet,
excelTable As Microsoft.Office.Interop.Excel.ListObject, trendHeaders As List(Of String))
        Dim col As Integer
        Dim row As Long
        row = excelTable.HeaderRowRange.Row
        col = excelTable.Range.Column

        'Defines the sort and type of normal variable column headers
        Dim standardHeaders As New List(Of String) From {
            "UID", "ID", "Name", "Major Event"
        }

        'Defines the task variance headers
        Dim varianceHeaders As New List(Of String) From {
            $"(Current) {vbCrLf}" &
            $"{ReportPeriod}",
            $"Total {vbCrLf}Slack",
            $"Prior {vbCrLf}Period {vbCrLf}Delta"
        }

        ' This order must match the order RunReport writes each row: UID, ID, Name, Major Event,
        ' trend columns, Finish, Total Slack, Prior Period Delta.
        Dim fields As IEnumerable(Of String) = standardHeaders.Concat(trendHeaders.Concat(varianceHeaders))

        'Standard column headers and variance column headers
        For Each field In fields
            reportSheet.Cells(row, col).value = field
            ' Formats are set only on the first data row cell of each column. Trend columns are
            ' recognised by their exact header text.
            If trendHeaders.Contains(field) OrElse field.Contains("(Current)") Then
                reportSheet.Cells(excelTable.DataBodyRange.Row, col).NumberFormat = "m/d/yyyy"
            ElseIf field.Contains("Period " & vbCrLf & "Delta") Then
                reportSheet.Cells(excelTable.DataBodyRange.Row, col).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            End If
            col += 1
        Next
    End Sub

    Private Function GetIndexedTrendData(settings As TrendDataSettings, ByRef trendColumnHeaders As List(Of String), allUIDs As HashSet(Of Long)) As Dictionary(Of Long, Dictionary(Of String, DateTime?))
        Dim indexedTrendData As New Dictionary(Of Long, Dictionary(Of String, DateTime?))

        ' Snapshots are taken oldest first, so trend columns read left to right in time and the
        ' newest one sits next to the current Finish column. The delta formula relies on that.
        For Each trendData As TrendData In settings.TrendDataList.OrderBy(Function(tf) tf.SortKey)
            ' A snapshot is used only if it is selected, its file still exists, and it is strictly
            ' earlier than the current report period. A monthly report skips weekly ("-W")
            ' periods and a weekly report skips monthly ones.
            If Not trendData.Selected OrElse
            Not IO.File.Exists(trendData.FullFileName) OrElse
            Not trendData.SortKey < ReportPeriodSortKey OrElse
            UseMonthlyTrend = trendData.Period.Contains("-W") Then Continue For

            'Set the column header array before continuing.
            Dim trendHeader As String = Path.GetFileNameWithoutExtension(trendData.FullFileName)
            ' The header is added before the file is read, so a snapshot that reads back empty
            ' still gets a column, filled with blanks. The file name without its extension is both
            ' the column header and the lookup key for the cell values.
            trendColumnHeaders.Add(trendHeader)

            'Read trend data and index it with the current UID list (allUIDs)
            Dim trendSummary As New MajorEventSummaryData
            trendSummary = trendSummary.Read(New FileInfo(trendData.FullFileName))
            If trendSummary Is Nothing OrElse trendSummary.MajorEvents Is Nothing OrElse
                    trendSummary.MajorEvents.Count = 0 Then Continue For

            For Each evt As MajorEventTaskData In trendSummary.MajorEvents
                ' Only UIDs among the current major events are indexed, so every key in the result
                ' is already in allUIDs.
                If Not allUIDs.Contains(evt.UID) Then Continue For

                If Not indexedTrendData.ContainsKey(evt.UID) Then
                    indexedTrendData(evt.UID) = New Dictionary(Of String, DateTime?)
                End If

                ' Two snapshot files with the same name share one key, so the later one in sort
                ' order overwrites the earlier value.
                If Not indexedTrendData(evt.UID).ContainsKey(trendHeader) Then
                    indexedTrendData(evt.UID).Add(trendHeader, evt.CurrentFileFinish)
                Else
                    indexedTrendData(evt.UID)(trendHeader) = evt.CurrentFileFinish
                End If
            Next
        Next

        Return indexedTrendData
    End Function


    'Color codes dates that are later or earlier than the date in the previous column
    Public Sub ApplyDateColorCodes(ByVal reportSheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal dataRange As Microsoft.Office.Interop.Excel.Range)
        Dim firstRow As Integer = dataRange.Row
        Dim firstCol As Integer = dataRange.Column
        Dim lastRow As Integer = dataRange.Row + dataRange.Rows.Count - 1
        Dim lastCol As Integer = dataRange.Column + dataRange.Columns.Count - 1

        If reportSheet IsNot Nothing AndAlso dataRange IsNot Nothing Then

            For i As Integer = firstRow To lastRow
                'Color date field based on its comparison to date in the previous column (the Baseline in most cases)
                For j As Integer = firstCol To lastCol
                    Dim currentDate As Date
                    Dim priorDate As Date

                    With reportSheet
                        ' Empty or non-date cells fail to parse and are left uncoloured, as are
                        ' equal dates.
                        If (Date.TryParse(CStr(.Cells(i, j).value), currentDate) AndAlso
                            Date.TryParse(CStr(.Cells(i, j - 1).value), priorDate)) Then
                            If Date.Compare(currentDate, priorDate) > 0 Then
                                .Cells(i, j).Interior.Pattern = Excel.XlPattern.xlPatternSolid
                                .Cells(i, j).Interior.PatternColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                                .Cells(i, j).Interior.Color = LATERCOLOR
                                .Cells(i, j).Interior.TintAndShade = 0
                                .Cells(i, j).Interior.PatternTintAndShade = 0
                            ElseIf Date.Compare(currentDate, priorDate) < 0 Then
                                .Cells(i, j).Interior.Pattern = Excel.XlPattern.xlPatternSolid
                                .Cells(i, j).Interior.PatternColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                                .Cells(i, j).Interior.Color = EARLIERCOLOR
                                .Cells(i, j).Interior.TintAndShade = 0
                                .Cells(i, j).Interior.PatternTintAndShade = 0
                            End If
                        End If
                    End With
                Next
            Next
        End If
    End Sub


End Class
End Namespace
