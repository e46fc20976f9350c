' Builds the Baseline Execution Index report from Microsoft Project task data and writes it into
' an Excel workbook template. ValidateSettings checks the status, calendar and trend choices, and
' sets ReportPeriod from the calendar period that holds the project's status date. SetReportData
' filters the tasks and, for each monthly or weekly calendar period, computes cumulative BEI
' counts, the hit task index and the tasks finished on time, storing them in Data. RunReport reads
' Data, resizes two named tables on the report sheet, fills them, extends two named charts to the
' new rows, and releases the COM objects it obtained. The three Boolean settings are serialized;
' the computed data and the calendar are not.
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.IO
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model

''' <summary>
''' Inherits the report workflow from Report(Of BeiData); the DataContract persists only members
''' marked DataMember, so a saved profile keeps the trend choices while Data is rebuilt on each run.
''' </summary>
<ComVisible(False)>
<ClassInterface(ClassInterfaceType.None)>
<DataContract(Name:="BeiReport")>
Public Class BeiReport
    Inherits Report(Of BeiData)

    ''' <summary>
    ''' These names must match the table and chart names in the workbook template; RunReport looks
    ''' them up on the report sheet and pairs them by list position, trend first and detail second.
    ''' </summary>
    Private Const TABLENAME_TREND As String = "BeiTrendTable"
    Private Const TABLENAME_DETAIL As String = "BeiTaskTable"
    Private Const CHARTNAME_BEI As String = "BeiTrendChart"
    Private Const CHARTNAME_VS As String = "VsCharts"


#Region "Public Properties"

    <IgnoreDataMember>
    Protected Overrides ReadOnly Property StepCount As Integer
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Filled by SetReportData and read by RunReport; it is set to Nothing when no calendar period
    ''' contains the status date, which makes RunReport exit without writing.
    ''' </summary>
    <IgnoreDataMember>
    Public Overrides Property Data As BeiData

    <IgnoreDataMember>
    Public Overrides Property ExclusionTag As String

    ''' <summary>
    ''' This setting and the two trend flags below raise OnPropertyChanged so bound views refresh,
    ''' and their Order values fix the serialized element order.
    ''' </summary>
    <DataMember(Name:="SaveTrendData", Order:=1)>
    Public Property SaveTrendData As Boolean
        Get
            Return _saveTrendData
        End Get
        Set
            _saveTrendData = Value
            OnPropertyChanged("SaveTrendData")
            End Set
    End Property
    Private _saveTrendData As Boolean

    <DataMember(Name:="UseMonthlyTrend", Order:=2)>
    Public Property UseMonthlyTrend As Boolean
        Get
            Return _useMonthlyTrend
        End Get
        Set
            _useMonthlyTrend = Value
            OnPropertyChanged("UseMonthlyTrend")
            End Set
    End Property
    Private _useMonthlyTrend As Boolean

    <DataMember(Name:="UseWeeklyTrend", Order:=3)>
    Public Property UseWeeklyTrend As Boolean
        Get
            Return _useWeeklyTrend
        End Get
        Set
            _useWeeklyTrend = Value
            OnPropertyChanged("UseWeeklyTrend")
            End Set
    End Property
    Private _useWeeklyTrend As Boolean


    <IgnoreDataMember>
    Public Overrides Property UserCalendarSettings As CalendarMgmtViewModel.CalendarSettings

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Passes the Project application, profile name and view to the base report, then sets the
    ''' display name used in messages and the tag that marks tasks to leave out.
    ''' </summary>
    Public Sub New(projectApp As MSProject.Application, profileName As String, viewWindow As ReportsView)

        MyBase.New(projectApp, profileName, viewWindow)
        Name = "Baseline Execution Index"
        ' SetReportData drops any task whose exclusion field text contains this tag, but only when
        ' excludeExclusions is True.
        ExclusionTag = "{BEI}"

    End Sub

    ''' <summary>
    ''' The checks run in order and the first failure is returned, so each later check runs only
    ''' once the earlier ones pass; on success this also sets ReportPeriod, which SetReportData does
    ''' not do itself.
    ''' </summary>
    Public Overrides Function ValidateSettings() As ValidationResult

        Dim result As ValidationResult = ValidationResult.Success()

        ' Validate user has selected a Status.
        result = ValidateStatus()
        If Not result.IsValid Then
            Return result
        End If

        ' Validate user has selected a Calendar.
        result = ValidateUserCalendar(ThisProject.Start, ThisProject.Finish)
        If Not result.IsValid Then
            Return result
        End If

        ' Validate a trend was selected.
        If Not Me.UseMonthlyTrend AndAlso Not Me.UseWeeklyTrend Then
            result = ValidationResult.Failure($"{Me.Name}: Select whether a Monthly or Weekly trend should be used for the BEI report.")
            Return result
        End If

        ' Validate the current Status Date occurs within the reporting calendar's final reporting period. Otherwise, can't associate file with a reporting period.
        Dim lastPeriod As Object
        ' Monthly is tried first here, so it is the calendar used when both trends are selected.
        If Me.UseMonthlyTrend Then
            lastPeriod = Me.UserCalendarSettings.GetMonthlyDataFromDate(ThisProject.StatusDate)
        Else
            lastPeriod = Me.UserCalendarSettings.GetWeeklyDataFromDate(ThisProject.StatusDate)
        End If
        ' Nothing means that no period of the chosen calendar contains the status date.
        If lastPeriod Is Nothing Then
            result = ValidationResult.Failure($"{Me.Name}: A report period encompassing the current file's Status Date of {ThisProject.StatusDate} " &
                                          "was not found in your reporting calendar. Please check your reporting calendar and " &
                                          "try again.")
            Return result
        End If

        ' lastPeriod is typed Object, so ReportPeriod is read by late binding from whichever
        ' calendar entry was returned.
        Me.ReportPeriod = lastPeriod.ReportPeriod

        Return result

    End Function

    ''' <summary>
    ''' Computes the trend rows and hit details into Data. Tasks are filtered first, then every
    ''' calendar period that overlaps the span of the remaining task dates gets one BeiTrendData
    ''' row, and periods after the one holding the status date are treated as forecast periods.
    ''' Exceptions reach the caller unchanged.
    ''' </summary>
    Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)

        Try

            Dim monthlyData As List(Of CalendarMgmtViewModel.CalendarDataMonthly) = Nothing
            Dim weeklyData As List(Of CalendarMgmtViewModel.CalendarDataWeekly) = Nothing

            ' Without a status date no period can be marked current, so Data is left as it was.
            If Not IsDate(ThisProject.StatusDate) Then
                Exit Sub
            End If

            ' Weekly is checked first here, so it is the calendar used when both trends are
            ' selected.
            If Me.UseWeeklyTrend Then
                weeklyData = Me.UserCalendarSettings.CalendarWeekly
            ElseIf Me.UseMonthlyTrend Then
                monthlyData = Me.UserCalendarSettings.CalendarMonthly
            End If

            ' Remove exclusions.
            Dim wipTasks = allTasks
            ' Matching is a substring test, so the tag can sit among other text in the field.
            If excludeExclusions Then
                wipTasks = (From t In wipTasks
                            Where Not t.ExcludeFieldValue.Contains(Me.ExclusionTag)).ToList
            End If ' Exclude all flagged exclusions

            ' Set EVT info
            For Each task As ReportTaskData In wipTasks
                ' EVT must be set before the filter below, which reads it; each task's Project
                ' counterpart is found by its UID.
                task.SetEVT(ThisProject.Tasks.UniqueID(task.UID), SettingsProfile.EvtFieldId)
            Next

            ' Remove everything except detail tasks
            wipTasks = wipTasks.Where(Function(t) Not t.Summary AndAlso
                                      t.Duration > 0 AndAlso
                                      t.EVT <> "LOE").ToList

            Dim statusDate As Date = ThisProject.StatusDate
            ' Dates are cut to midnight so comparisons ignore the time of day; for example, a
            ' 17:00 status date still falls in a period that ends that day.
            statusDate = statusDate.Date

            ' The earliest start and latest finish bound which periods are reported; if the
            ' filters left no tasks, Min throws InvalidOperationException, which the Catch
            ' rethrows.
            Dim masterCalendarStart As Date = wipTasks.Min(Function(t) t.Start)
            masterCalendarStart = masterCalendarStart.Date
            Dim masterCalendarFinish As Date = wipTasks.Max(Function(t) t.Finish)
            masterCalendarFinish = masterCalendarFinish.Date

            ' Cast the calendarMonthly to objects to bind to DataGridComboBox
            Dim calendarList As List(Of Object)
            ' Both calendar types are handled as Object so one loop serves either, and Start,
            ' Finish and ReportPeriod are then resolved by late binding.
            If Me.UseWeeklyTrend Then
                calendarList = weeklyData.Cast(Of Object).ToList
            Else
                calendarList = monthlyData.Cast(Of Object).ToList
            End If

            ' Pull the current month date range based on project status date
            Dim currentMonth = calendarList.Where(Function(c) c.Start.Date <= statusDate And c.Finish.Date >= statusDate).FirstOrDefault
            If currentMonth Is Nothing Then
                Me.Data = Nothing
                Exit Sub
            End If

            ' This is the position of the status-date period, and periods with a larger index are
            ' forecasts; for example, with a monthly calendar and March at index 2, April onward
            ' counts as future.
            Dim currentMonthIndex = calendarList.IndexOf(currentMonth)


            ' Run actual report
            Me.Data = New BeiData With {
                .Trend = New List(Of BeiTrendData),
                .HitTaskDetail = New List(Of BeiHitTaskDetail)
            }


            '  For each period...
            For Each calendarPeriod In calendarList

                ' Only periods that overlap the task date span are reported; a period ending
                ' before the first task start or starting after the last task finish is skipped.
                If calendarPeriod.Finish.Date >= masterCalendarStart AndAlso
                   calendarPeriod.Start.Date <= masterCalendarFinish Then

                    ' Gather all tasks planned for completion in current period
                    Dim foundHitTasks = From t In wipTasks
                                        Where (t.BaselineFinish.HasValue AndAlso t.BaselineFinish.Value.Date <= calendarPeriod.Finish.Date) OrElse
                                              Not t.BaselineFinish.HasValue
                    ' The BEI denominator is cumulative: it holds every task baselined to finish
                    ' by this period's end, plus tasks with no baseline finish, which count in
                    ' every period.
                    Dim plannedTaskList As List(Of ReportTaskData) = foundHitTasks.ToList

                    If plannedTaskList IsNot Nothing OrElse plannedTaskList.Count <> 0 Then

                        ' For  BEI numerator, want ALL tasks completed within or prior to current EVT period
                        Dim completedHitTaskList = From t In wipTasks
                                                   Where t.ActualFinish.HasValue AndAlso
                                                        t.ActualFinish.Value.Date <= calendarPeriod.Finish.Date
                        ' This count is also cumulative: it holds tasks actually finished by the
                        ' period end, whatever their baseline dates.
                        Dim completeHitTasks As List(Of ReportTaskData) = completedHitTaskList.ToList


                        Dim bei As BeiTrendData

                        ' For HTI, want tasks that were planned to complete within THIS reporting period based on BASELINE Finish, and whether or not actually completed on time
                        ' Exclude tasks with BaselineFinish AFTER current reporting period
                        ' Only concerned with tasks that have a planned finish within this period
                        Dim hitTaskList = From t In wipTasks
                                          Where (t.BaselineFinish.HasValue AndAlso
                                                         t.BaselineFinish.Value.Date >= calendarPeriod.Start.Date AndAlso
                                                         t.BaselineFinish.Value.Date <= calendarPeriod.Finish.Date)
                        ' Unlike the BEI counts, HTI looks only at tasks whose baseline finish
                        ' falls inside this single period.
                        Dim hitTasks As List(Of ReportTaskData) = hitTaskList.ToList

                        ' IndexOf locates calendarPeriod in the same list it is enumerated from
                        ' and compares that position with the status-date period.
                        Dim isFuturePeriod As Boolean = calendarList.IndexOf(calendarPeriod) > currentMonthIndex


                        ' Of the tasks planned in this period, keep those actually finished on or before their baseline finish
                        Dim hitList2 As List(Of ReportTaskData)
                        ' A task counts as a hit when its actual finish date is on or before its
                        ' baseline finish date; future periods get an empty list because nothing
                        ' in them can have finished yet.
                        If isFuturePeriod Then
                            hitList2 = New List(Of ReportTaskData)
                        Else
                            hitList2 = hitTasks.Where(Function(t) t.ActualFinish.HasValue AndAlso
                                                          t.BaselineFinish.HasValue AndAlso
                                                          t.ActualFinish.Value.Date <= t.BaselineFinish.Value.Date AndAlso
                                                          t.BaselineFinish.Value.Date <= calendarPeriod.Finish.Date).ToList
                        End If


                        Dim bei_forecCount As Object
                        Dim bei_compCount As Object
                        ' Future periods report a forecast count of tasks that have both baseline
                        ' dates and a current Finish by the period end, and leave the completed
                        ' count as Nothing; current and past periods do the reverse, so each row
                        ' fills one of the two columns.
                        If isFuturePeriod Then
                            bei_forecCount = wipTasks.Where(Function(t) t.BaselineStart.HasValue AndAlso t.BaselineFinish.HasValue AndAlso
                                                                t.Finish.Date <= calendarPeriod.Finish.Date).ToList.Count
                            bei_compCount = Nothing
                        Else
                            bei_forecCount = Nothing
                            bei_compCount = completeHitTasks.Count
                        End If

                        bei = New BeiTrendData(calendarPeriod.ReportPeriod)
                        bei.BeiPlanCount = plannedTaskList.Count
                        bei.BeiCompleteCount = bei_compCount
                        bei.BeiForecastCount = bei_forecCount
                        bei.HitPlanCount = hitTasks.Count
                        bei.HitHitCount = hitList2.Count
                        ' BEI is completed over planned, or 0 when either count is zero; for
                        ' example, 30 tasks complete out of 40 planned gives 0.75.
                        bei.Index = If(bei.BeiPlanCount = 0 OrElse bei.BeiCompleteCount = 0, 0, CSng(bei.BeiCompleteCount) / bei.BeiPlanCount)
                        ' HTI is hits over tasks baselined in the period; for example, 8 on time
                        ' out of 10 gives 0.8, while future periods and periods with no baselined
                        ' finishes give 0.
                        bei.HTI = If(isFuturePeriod OrElse bei.HitPlanCount = 0, 0, CSng(bei.HitHitCount) / bei.HitPlanCount)
                        Me.Data.Trend.Add(bei)

                        ' Detail rows are written only for current and past periods, one per
                        ' on-time task, each stamped with the period it was counted in.
                        If Not isFuturePeriod Then
                            For Each hitTask As ReportTaskData In hitList2
                                Dim hit As New BeiHitTaskDetail(calendarPeriod.ReportPeriod) With {.UID = hitTask.UID, .Name = hitTask.Name, .ActualFinish = hitTask.ActualFinish.Value}
                                Me.Data.HitTaskDetail.Add(hit)
                            Next
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Writes Data into the template sheet. Tables, arrays and charts are matched by index: index 0
    ''' is the trend table and BEI chart, and index 1 is the hit detail table and the VS charts.
    ''' Early exits happen before anything is written, and the Finally block still releases whatever
    ''' was fetched.
    ''' </summary>
    Public Overrides Sub RunReport(reportWorkbook As Excel.Workbook, reportProgress As Action(Of String, Boolean))

        Dim reportSheet As Excel.Worksheet = Nothing
        Dim summaryTableLists As List(Of Excel.ListObject) = Nothing
        Dim chartList As List(Of Excel.Chart) = Nothing
        Dim refreshRange As Excel.Range = Nothing

        Try

            ' Gather template ranges.
            reportProgress.Invoke($"{Me.Name} - Gathering template sheets and ranges...", True)
            ' Check report data. If no data or trend found, exit. Nothing to report.
            If Me.Data Is Nothing OrElse
               Me.Data.Trend Is Nothing OrElse
               Me.Data.Trend.Count = 0 Then
                ' There is nothing to write when SetReportData produced no periods, including the
                ' case where it set Data to Nothing.
                Exit Sub
            End If
            reportSheet = GetReportSheet(reportWorkbook)
            If reportSheet Is Nothing Then
                Exit Sub
            End If
            ' Handle table(s)
            Dim tableNameList As New List(Of String) From {
                TABLENAME_TREND,
                TABLENAME_DETAIL
            }
            ' A Nothing result stops the report, while single Nothing entries inside the list are
            ' skipped in the loop below.
            summaryTableLists = GetReportTables(reportSheet, tableNameList)
            If summaryTableLists Is Nothing Then
                Exit Sub
            End If
            ' Handle chart - Trend Chart
            Dim chartNameList As New List(Of String) From {
                CHARTNAME_BEI,
                CHARTNAME_VS
            }
            chartList = GetReportCharts(reportSheet, chartNameList)
            If chartList Is Nothing Then
                Exit Sub
            End If


            '  Update table data -------------------

            ' Setup list of table column-to-property mappings.
            Dim trendColumnMappings As New List(Of ReportColumnMapping) From {
                New ReportColumnMapping(NameOf(BeiTrendData.ReportPeriodDisplay), 1),
                New ReportColumnMapping(NameOf(BeiTrendData.Target), 2),
                New ReportColumnMapping(NameOf(BeiTrendData.Index), 3),
                New ReportColumnMapping(NameOf(BeiTrendData.HTI), 4),
                New ReportColumnMapping(NameOf(BeiTrendData.HitPlanCount), 5),
                New ReportColumnMapping(NameOf(BeiTrendData.HitHitCount), 6),
                New ReportColumnMapping(NameOf(BeiTrendData.BeiPlanCount), 7),
                New ReportColumnMapping(NameOf(BeiTrendData.BeiCompleteCount), 8),
                New ReportColumnMapping(NameOf(BeiTrendData.BeiForecastCount), 9)
            }
            ' Each property name is paired with the one-based table column that receives its
            ' value, as in the trend mappings above.
            Dim detailColumnMapping As New List(Of ReportColumnMapping) From {
                New ReportColumnMapping(NameOf(BeiHitTaskDetail.ReportPeriodDisplay), 1),
                New ReportColumnMapping(NameOf(BeiHitTaskDetail.UID), 2),
                New ReportColumnMapping(NameOf(BeiHitTaskDetail.Name), 3),
                New ReportColumnMapping(NameOf(BeiHitTaskDetail.ActualFinish), 4)
            }

            ' Put current data into object arrays.
            reportProgress.Invoke($"{Me.Name} - Inserting report data...", True)

            '  Put data into arrays - trend and exclusions
            Dim arrayList As New List(Of Object(,)) From {
                ExcelHelper.ConvertListToArray(Of BeiTrendData)(Me.Data.Trend, trendColumnMappings),
                ExcelHelper.ConvertListToArray(Of BeiHitTaskDetail)(Me.Data.HitTaskDetail, detailColumnMapping)
            }

            ' chartEndRow is set only while the trend table at index 0 is handled, so the detail
            ' chart at index 1 relies on that pass having run first.
            Dim chartEndRow As Long
            Dim chartLastRow As Long

            For i = 0 To summaryTableLists.Count - 1
                ' Does table have corresponding data?
                If summaryTableLists(i) IsNot Nothing AndAlso arrayList(i) IsNot Nothing Then


                    Dim tbl As Excel.ListObject = summaryTableLists(i)
                    ' The range from the previous table is released before it is replaced, so at
                    ' most one such range stays alive.
                    If refreshRange IsNot Nothing Then
                        Marshal.ReleaseComObject(refreshRange)
                        refreshRange = Nothing
                    End If
                    Dim startCell As Excel.Range = CType(reportSheet.Cells(tbl.Range.Row, tbl.Range.Column), Excel.Range)
                    ' The new range spans the header row plus one row per array row and keeps the
                    ' table's current column count; for example, a header on row 5 with 12 data
                    ' rows gives rows 5 to 17.
                    Dim endCell As Excel.Range = CType(reportSheet.Cells(tbl.Range.Row + arrayList(i).GetLength(0), tbl.Range.Column + tbl.Range.Columns.Count - 1), Excel.Range)
                    refreshRange = reportSheet.Range(startCell, endCell)
                    Marshal.ReleaseComObject(startCell)
                    Marshal.ReleaseComObject(endCell)
                    ' Resizing first makes the table match the data size, growing or shrinking it
                    ' before the values are written.
                    tbl.Resize(refreshRange)
                    tbl = Nothing
                    ' The list entry is passed here rather than the local tbl, and that entry is
                    ' released in Finally.
                    PopulateTableData(summaryTableLists(i), arrayList(i), reportSheet, refreshRange)

                    ' Update chart source data
                    If i = 0 Then


                        ' Trend Data


                        chartLastRow = arrayList(i).GetLength(0)
                        ' Finds the first row whose forecast column holds a number; only future
                        ' periods carry a forecast count, so that row begins the forecast part of
                        ' the trend.
                        For j = 0 To arrayList(i).GetLength(0) - 1
                            If IsNumeric(arrayList(i)(j, 8)) Then
                                chartLastRow = j
                                Exit For
                            End If
                        Next

                        ' refreshRange.Row is the header row, so adding the zero-based j gives the
                        ' row just above the first forecast row, which is the last actual period.
                        ' For example, header row 5 and j = 3 give row 8, while the forecast
                        ' starts on row 9. If no row is numeric, the row count is kept and
                        ' this resolves to the last data row.
                        chartLastRow = refreshRange.Row + chartLastRow
                        ' The header row plus the row count gives the last data row of the resized
                        ' table.
                        chartEndRow = refreshRange.Row + arrayList(i).GetLength(0)

                    End If

                    If i = 0 Then
                        ' The BEI chart stops at the last actual period, while the VS charts run
                        ' to the end of the trend table.
                        ExcelHelper.ExtendChartSeriesToRow(reportSheet, chartList(i), chartLastRow)
                    Else
                        ExcelHelper.ExtendChartSeriesToRow(reportSheet, chartList(i), chartEndRow)
                    End If

                End If

            Next

            reportProgress.Invoke("", False)

        Catch ex As Exception
            Throw

        Finally

            ' Clean up
            If summaryTableLists IsNot Nothing Then
                ' Each table, chart, range and sheet reference held by this method is released
                ' here, whether the method finished, exited early or threw.
                For Each tbl In summaryTableLists
                    If tbl IsNot Nothing Then
                        Marshal.ReleaseComObject(tbl)
                    End If
                Next
            End If
            If chartList IsNot Nothing Then
                For Each cht In chartList
                    If cht IsNot Nothing Then
                        Marshal.ReleaseComObject(cht)
                    End If
                Next
            End If
            If refreshRange IsNot Nothing Then
                Marshal.ReleaseComObject(refreshRange)
            End If
            If reportSheet IsNot Nothing Then
                Marshal.ReleaseComObject(reportSheet)
            End If

        End Try

    End Sub

#End Region


End Class

End Namespace
