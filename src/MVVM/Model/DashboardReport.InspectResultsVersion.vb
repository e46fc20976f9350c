' Builds the dashboard report from a Microsoft Project schedule and writes it into an Excel
' workbook template. SetReportData filters the tasks, wraps each one as dashboard task data,
' records project dates and durations, and picks the three major events with the lowest and the
' highest total slack. SetDataFromOtherSources then adds the latest BEI and CEI trend values and
' the schedule inspection results to that same Data object. RunReport consumes Data: it fills a
' table and named ranges on the "<Name> Data" sheet, writes text into named shapes on the "<Name>"
' sheet, colours the index shapes by threshold, and trims blank rows from two usage ranges.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports ScheduleAssistant.Core
Imports System.Runtime.Serialization
Imports Microsoft.Office.Interop.MSProject

Namespace MVVM.Model

    <ComVisible(False), ClassInterface(ClassInterfaceType.None)> _
    <DataContract(Name:="DashboardReport")>
    Public Class DashboardReport

        Inherits Report(Of DashboardData)

        ''' <summary>
        ''' Fixed at 2 and handed to the base Report class; nothing in this class reads it.
        ''' </summary>
        <IgnoreDataMember()>
        Protected Overrides ReadOnly Property StepCount As Integer
            Get
                Return 2
            End Get
        End Property

        ''' <summary>
        ''' Backed by _Data and kept out of DataContract serialization; SetReportData replaces it
        ''' and the other methods read it.
        ''' </summary>
        <IgnoreDataMember()>
        Public Overrides Property Data As DashboardData
            Get
                Return _Data
            End Get
            Set(ByVal value As DashboardData)
                _Data = value
            End Set
        End Property

        <IgnoreDataMember()>
        Public Overrides Property ExclusionTag As String
            Get
                Return _ExclusionTag
            End Get
            Set(ByVal value As String)
                _ExclusionTag = value
            End Set
        End Property

        ''' <summary>
        ''' Name comes from TABLENAME, which also names the sheets and the table that RunReport
        ''' looks for in the workbook.
        ''' </summary>
        Public Sub New(projectApp As MSProject.Application, profileName As String, viewWindow As ScheduleAssistant.MVVM.View.ReportsView)
            MyBase.New(projectApp, profileName, viewWindow)

            Me.Name = TABLENAME
            ' When SetReportData is asked to drop exclusions, it removes any task whose exclude
            ' field contains this tag.
            Me.ExclusionTag = "{DSH}"
        End Sub

        ''' <summary>
        ''' Returns whatever ValidateStatus reports; the initial Success value is overwritten, and a
        ''' valid result adds no further checks.
        ''' </summary>
        Public Overrides Function ValidateSettings() As ValidationResult
            Dim result As ValidationResult = ValidationResult.Success
            result = Me.ValidateStatus()

            If result.IsValid Then

            End If

            Return result
        End Function

        Public Overrides Sub SetReportData(ByVal allTasks As List(Of ReportTaskData), ByVal excludeExclusions As Boolean)

            Try
                Dim reportTasks As List(Of ReportTaskData)
                ' The filter is a substring test, so the tag may sit anywhere inside the task's
                ' exclude field text.
                If excludeExclusions Then
                    reportTasks = allTasks.Where(Function(t) Not t.ExcludeFieldValue.Contains(Me.ExclusionTag)).ToList
                Else
                    reportTasks = allTasks
                End If

                Dim statusDateTemp As DateTime
                ' If the project's status date does not parse, the method exits before Data is
                ' replaced, so Data keeps its earlier value and stays Nothing on a first run,
                ' which makes RunReport exit early.
                If Not DateTime.TryParse(DirectCast(ThisProject, MSProject._IProjectDoc).StatusDate, statusDateTemp) Then Exit Sub

                Me.Data = New DashboardData(Me.ThisProject)
                For Each task As ReportTaskData In reportTasks
                    Dim newDashTaskData As New DashboardTaskData
                    ' CreateFromBase returns the populated instance, so its result has to be
                    ' assigned back; the New object only serves to reach that method.
                    newDashTaskData = newDashTaskData.CreateFromBase(task)
                    newDashTaskData.SetAdditionalProperties(Me.ThisProject)
                    Me.Data.AllTasks.Add(newDashTaskData)
                Next

                Me.Data.ActualProjectDuration = DirectCast(ThisProject, MSProject._IProjectDoc).ActualDuration
                Me.Data.RemainingProjectDuration = DirectCast(ThisProject, MSProject._IProjectDoc).RemainingDuration
                Me.Data.ProjectStart = DirectCast(ThisProject, MSProject._IProjectDoc).Start
                Me.Data.ProjectFinish = DirectCast(ThisProject, MSProject._IProjectDoc).Finish
                Me.Data.ProjectStatus = DirectCast(ThisProject, MSProject._IProjectDoc).StatusDate

                ' Scans the live project tasks rather than the filtered list, skipping Nothing
                ' entries and inactive tasks, and keeps those whose profile-defined major event
                ' field is not empty.
                Dim majorEvents As List(Of Microsoft.Office.Interop.MSProject.Task) = DirectCast(ThisProject, MSProject._IProjectDoc).Tasks _
                   .Cast(Of Object) _
                   .Select(Function(task) DirectCast(task, MSProject.Task)) _
                   .Where(Function(task) task IsNot Nothing AndAlso task.Active AndAlso Not String.IsNullOrEmpty(task.GetField(SettingsProfile.MajorEventFieldId))) _
                   .Select(Function(task) task) _
                   .ToList

                If majorEvents IsNot Nothing AndAlso majorEvents.Count > 0 Then
                    Dim majEventData As List(Of ReportTaskData) = majorEvents.Select(Function(t) ReportTaskData.GetBaseFromProject(t, -1)).ToList
                    ' Ascending total slack gives the worst events and descending gives the best;
                    ' with slacks -5, 0, 3 and 10, worst is -5, 0, 3 and best is 10, 3, 0. With
                    ' fewer than six events the two lists share tasks.
                    Me.Data.TopWorstMajorEvents = majorEvents.OrderBy(Function(t) t.TotalSlack).Take(3).Select(Function(t) ReportTaskData.GetBaseFromProject(t, -1)).ToList
                    Me.Data.TopBestMajorEvents = majorEvents.OrderByDescending(Function(t) t.TotalSlack).Take(3).Select(Function(t) ReportTaskData.GetBaseFromProject(t, -1)).ToList
                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes into Me.Data, so it must run after SetReportData has assigned Data; either report
        ''' argument may be Nothing and is then skipped.
        ''' </summary>
        Public Sub SetDataFromOtherSources(cei As CeiReport, bei As BeiReport)
            Dim ipsResults As New InspectScheduleModel.InspectScheduleResults
            If bei IsNot Nothing AndAlso bei.Data IsNot Nothing AndAlso bei.Data.Trend IsNot Nothing Then
                ' Takes the last trend entry with a positive index; for indexes 0.9, 1.1 and 0 it
                ' picks 1.1, and if none is positive BEI is left unchanged.
                Dim lastBeiData = bei.Data.Trend.Where(Function(t) t IsNot Nothing AndAlso t.Index > 0).LastOrDefault
                If lastBeiData IsNot Nothing Then Me.Data.BEI = CType(lastBeiData.Index, Single?)
            End If
            If cei IsNot Nothing AndAlso cei.Data IsNot Nothing AndAlso cei.Data.Trend IsNot Nothing Then
                Dim lastCeiData = cei.Data.Trend.Where(Function(t) t IsNot Nothing AndAlso t.Index > 0).LastOrDefault
                If lastCeiData IsNot Nothing Then Me.Data.CEI = CType(lastCeiData.Index, Single?)
            End If

            ' The inspection results replace Data's value only when Read returns an object.
            ipsResults = ipsResults.Read(InspectScheduleModel.ResultsFile)
            If ipsResults IsNot Nothing Then Me.Data.InspectScheduleResults = ipsResults
        End Sub

        ''' <summary>
        ''' Returns silently, without writing anything, if Data is Nothing or if either of the two
        ''' sheets or the table is missing from the template.
        ''' </summary>
        Public Overrides Sub RunReport(reportWorkbook As Excel.Workbook, reportProgress As Action(Of String, Boolean))
            Dim reportDataSheet As Excel.Worksheet = Nothing
            Dim reportSheet As Excel.Worksheet = Nothing
            Dim reportTable As Excel.ListObject = Nothing
            Dim rngDest As Excel.Range = Nothing

            Try
                reportProgress.Invoke($"{Me.Name} - Gathering template sheets and ranges...", True)

                If Me.Data Is Nothing Then Exit Sub
                If Not ExcelHelper.SheetExists(reportWorkbook, Me.Name) OrElse Not ExcelHelper.SheetExists(reportWorkbook, Me.Name & " Data") Then Exit Sub

                reportSheet = DirectCast(reportWorkbook.Sheets(Me.Name), Excel.Worksheet)
                reportDataSheet = DirectCast(reportWorkbook.Sheets(Me.Name & " Data"), Excel.Worksheet)

                ' Only the first table matching TABLENAME on the data sheet is filled.
                Dim tableNames As New List(Of String) From {TABLENAME}

                reportTable = Me.GetReportTables(reportDataSheet, tableNames).FirstOrDefault
                If reportTable Is Nothing Then Exit Sub

                reportProgress.Invoke($"{Me.Name} - Populating dashboard data...", True)

                'GET THE MAJOR EVENTS TABLE READY TO FILL
                Dim propertiesToInclude As New List(Of ReportColumnMapping) From {
                    New ReportColumnMapping(NameOf(DashboardTaskData.UID), 1),
                    New ReportColumnMapping(NameOf(DashboardTaskData.Name), 2),
                    New ReportColumnMapping(NameOf(DashboardTaskData.TaskType), 3),
                    New ReportColumnMapping(NameOf(DashboardTaskData.Start), 4),
                    New ReportColumnMapping(NameOf(DashboardTaskData.Finish), 5),
                    New ReportColumnMapping(NameOf(DashboardTaskData.PercentComplete), 6),
                    New ReportColumnMapping(NameOf(DashboardTaskData.ConstraintTypeText), 7),
                    New ReportColumnMapping(NameOf(DashboardTaskData.FSCount), 8),
                    New ReportColumnMapping(NameOf(DashboardTaskData.FFCount), 9),
                    New ReportColumnMapping(NameOf(DashboardTaskData.SFCount), 10),
                    New ReportColumnMapping(NameOf(DashboardTaskData.SSCount), 11),
                    New ReportColumnMapping(NameOf(DashboardTaskData.SlackBinText), 12)}

                ' Produces one array row per dashboard task, with columns in the order of the
                ' mapping numbers above.
                Dim dashMajorEventData As Object(,) = ExcelHelper.ConvertListToArray(Me.Data.AllTasks, propertiesToInclude)

                With reportTable
                    ' The new range spans the header row plus one row per task; with 5 tasks it
                    ' covers Row to Row+5, which is six rows, and it keeps the table's current
                    ' column count.
                    rngDest = reportDataSheet.Range(reportDataSheet.Cells(.Range.Row, .Range.Column),
                                                    reportDataSheet.Cells(.Range.Row + dashMajorEventData.GetLength(0), .Range.Column + .Range.Columns.Count - 1))

                    .Resize(rngDest)
                    .DataBodyRange.Value = dashMajorEventData 'FILL THE DATA FROM THE ARRAY

                End With

                ' A task counts as completed when it has an actual finish, active when it has an
                ' actual start but no finish, and upcoming when it has no actual start.
                Dim simpleValues As New Dictionary(Of String, String) From {
                    {"ActualDuration", Me.Data.ActualProjectDuration},
                    {"RemainingDuration", Me.Data.RemainingProjectDuration},
                    {"CompletedTasks", Me.Data.AllTasks.Where(Function(t) t.ActualFinish.HasValue).Count.ToString},
                    {"ActiveTasks", Me.Data.AllTasks.Where(Function(t) t.ActualStart.HasValue AndAlso Not t.ActualFinish.HasValue).Count.ToString},
                    {"UpcomingTasks", Me.Data.AllTasks.Where(Function(t) Not t.ActualStart.HasValue).Count.ToString}
                   }

                Dim sngValue As Single
                ' Index values are stored as percentages; a BEI of 0.923 is written as "92.3".
                If Me.Data.BEI.HasValue Then sngValue = Me.Data.BEI * 100 : simpleValues.Add("BeiValue", sngValue.ToString)
                If Me.Data.CEI.HasValue Then sngValue = Me.Data.CEI * 100 : simpleValues.Add("CeiValue", sngValue.ToString)

                If Me.Data.InspectScheduleResults?.CPLI IsNot Nothing Then
                    sngValue = CDbl(Me.Data.InspectScheduleResults.CPLI) * 100
                    simpleValues.Add("CpliValue", sngValue.ToString)
                End If

                ' Keys are Excel range names on the data sheet; a name that does not exist in the
                ' template is skipped without error.
                For Each kvp In simpleValues
                    If ExcelHelper.RangeExists(reportDataSheet, kvp.Key) Then
                        reportDataSheet.Range(kvp.Key).Value = kvp.Value
                    End If
                Next

                ' formatValues maps shape names to display text, and indexNames maps the same
                ' index shapes to the colour band that GetIndexFormat picks.
                Dim indexNames As New Dictionary(Of String, IndexFormats)
                Dim formatValues As New Dictionary(Of String, String)
                If Me.Data.BEI.HasValue Then
                    ' The display text shows the raw index to two decimals, so 0.923 becomes
                    ' "0.92", unlike the percentage written to the data sheet.
                    formatValues.Add("BEI Display", Math.Round(CDbl(Me.Data.BEI.Value), 2).ToString("#0.00"))
                    indexNames.Add("BEI Display", GetIndexFormat(Me.Data.BEI.Value, "BEI"))
                End If
                If Me.Data.CEI.HasValue Then
                    formatValues.Add("CEI Display", Math.Round(CDbl(Me.Data.CEI.Value), 2).ToString("#0.00"))
                    indexNames.Add("CEI Display", GetIndexFormat(Me.Data.CEI.Value, "CEI"))
                End If
                If Me.Data.InspectScheduleResults IsNot Nothing Then
                    If Me.Data.InspectScheduleResults.CPLI IsNot Nothing Then
                        formatValues.Add("CPLI Display", Math.Round(CDbl(Me.Data.InspectScheduleResults.CPLI), 2).ToString("#0.00"))
                        indexNames.Add("CPLI Display", GetIndexFormat(CDbl(Me.Data.InspectScheduleResults.CPLI), "CPLI"))
                    End If

                    formatValues.Add("DCMA Pass Count", Me.Data.InspectScheduleResults.DcmaPassCount.ToString)
                    formatValues.Add("DCMA Fail Count", Me.Data.InspectScheduleResults.DcmaFailCount.ToString)

                    formatValues.Add("DECM Pass Count", Me.Data.InspectScheduleResults.DecmPassCount.ToString)
                    formatValues.Add("DECM Fail Count", Me.Data.InspectScheduleResults.DecmFailCount.ToString)

                    formatValues.Add("OPDEC Pass Count", Me.Data.InspectScheduleResults.OpdecPassCount.ToString)
                    formatValues.Add("OPDEC Fail Count", Me.Data.InspectScheduleResults.OpdecFailCount.ToString)
                End If

                If Me.Data.TopWorstMajorEvents IsNot Nothing AndAlso Me.Data.TopWorstMajorEvents.Count > 0 Then
                    ' Fills numbered slots from 1 to at most 3, producing keys such as "Worst ID
                    ' 1", "Worst Name 1" and "Worst Slack 1" that must match shape names in the
                    ' template.
                    For idx As Integer = 0 To Math.Min(Me.Data.TopWorstMajorEvents.Count, 3) - 1
                        formatValues.Add("Worst ID " & (idx + 1).ToString, CStr(Me.Data.TopWorstMajorEvents(idx).ID))
                        formatValues.Add("Worst Name " & (idx + 1).ToString, Me.Data.TopWorstMajorEvents(idx).Name)
                        formatValues.Add("Worst Slack " & (idx + 1).ToString, Common.FormatDuration(Me.Data.TopWorstMajorEvents(idx).TotalSlack, Me.ThisProject))
                    Next
                End If
                If Me.Data.TopBestMajorEvents IsNot Nothing AndAlso Me.Data.TopBestMajorEvents.Count > 0 Then
                    For idx As Integer = 0 To Math.Min(Me.Data.TopBestMajorEvents.Count, 3) - 1
                        formatValues.Add("Best ID " & (idx + 1).ToString, CStr(Me.Data.TopBestMajorEvents(idx).ID))
                        formatValues.Add("Best Name " & (idx + 1).ToString, Me.Data.TopBestMajorEvents(idx).Name)
                        formatValues.Add("Best Slack " & (idx + 1).ToString, Common.FormatDuration(Me.Data.TopBestMajorEvents(idx).TotalSlack, Me.ThisProject))
                    Next
                End If


                formatValues.Add("Project Start", Me.Data.ProjectStart)
                formatValues.Add("Status Date", "Status Date: " & Me.Data.ProjectStatus)
                formatValues.Add("Project Finish", Me.Data.ProjectFinish)

                ' Counts only tasks that are under 100 percent complete, grouped by their slack
                ' bin.
                formatValues.Add("Past Due Count", Me.Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.LessThanZero AndAlso t.PercentComplete < 100).Count)
                formatValues.Add("Due Count", Me.Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.Zero AndAlso t.PercentComplete < 100).Count)
                formatValues.Add("Incoming Count", Me.Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.LessThanTen AndAlso t.PercentComplete < 100).Count)
                formatValues.Add("Free Count", Me.Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.TenPlus AndAlso t.PercentComplete < 100).Count)

                'ADD THE DATA
                For Each kvp In formatValues
                    ' Keys are shape names on the report sheet; a missing shape is skipped, so a
                    ' template can omit any field.
                    If ExcelHelper.ShapeExists(reportSheet, kvp.Key) Then
                        reportSheet.Shapes.Item(kvp.Key).TextFrame.Characters().Text = kvp.Value
                    End If
                Next

                For Each kvp In indexNames
                    If ExcelHelper.ShapeExists(reportSheet, kvp.Key) Then
                        ApplyIndexFormat(reportSheet.Shapes.Item(kvp.Key), kvp.Value)
                    End If
                Next

                Dim deleteRange As Excel.Range = Nothing
                Dim rangeNames As New List(Of String) From {"TaskDepUsageData", "ConstraintUsageData"}
                ' Recalculating first lets formula results in the usage ranges appear before blank
                ' first cells are tested.
                reportDataSheet.Calculate()

                For Each rng As String In rangeNames

                    If ExcelHelper.RangeExists(reportDataSheet, rng) Then

                        deleteRange = reportDataSheet.Range(rng)
                        'REMOVE ROWS FROM THE BOTTOM UP ... THOSE WITHOUT A VALUE IN THE FIRST COLUMN
                        For r As Integer = deleteRange.Row + (deleteRange.Rows.Count - 1) To deleteRange.Row Step -1
                            With reportDataSheet
                                If String.IsNullOrEmpty(.Cells(r, deleteRange.Column).Value) Then
                                    .Range(.Cells(r, deleteRange.Column), .Cells(r, deleteRange.Column + deleteRange.Columns.Count - 1)).Delete(Excel.XlDeleteShiftDirection.xlShiftUp)
                                End If
                            End With
                        Next
                    End If
                Next
                reportProgress.Invoke("", False)

            Catch ex As Exception
                Throw
            Finally
                ' Releases the COM references obtained in this method whether or not an error
                ' occurred, so Excel is not held open by them.
                If reportDataSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportDataSheet)
                If reportTable IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportTable)
                If reportSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
                If rngDest IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rngDest)
            End Try

        End Sub

        ''' <summary>
        ''' CEI is red below 0.7 and yellow below 0.8; BEI and CPLI are red below 0.85 and yellow
        ''' below 0.95; anything else is green. A BEI of 0.9 is yellow and a CEI of 0.9 is green.
        ''' With any other report name both limits stay 0, so negative values are red and the rest
        ''' green.
        ''' </summary>
        Private Function GetIndexFormat(indexValue As Double, reportName As String) As IndexFormats
            Dim format As IndexFormats
            Dim yellowLimit As Double
            Dim redLimit As Double

            Select Case reportName
                Case "CEI"
                    redLimit = 0.7
                    yellowLimit = 0.8
                Case "BEI", "CPLI"
                    redLimit = 0.85
                    yellowLimit = 0.95
            End Select

            If indexValue < redLimit Then
                format = IndexFormats.Red

            ElseIf indexValue >= redLimit And indexValue < yellowLimit Then
                format = IndexFormats.Yellow

            Else
                format = IndexFormats.Green
            End If

            Return format
        End Function

        ''' <summary>
        ''' Sets two colours on the shape's text font according to the band; a Nothing shape is
        ''' ignored, and any format outside the three cases leaves both colours at 0.
        ''' </summary>
        Private Sub ApplyIndexFormat(shape As Excel.Shape, format As IndexFormats)
            If shape Is Nothing Then Exit Sub
            Dim outlineColor As Integer = 0
            Dim fillColor As Integer = 0

            Select Case format
                Case IndexFormats.Red
                    outlineColor = 11513855
                    fillColor = 255

                Case IndexFormats.Yellow
                    outlineColor = 9961471
                    fillColor = 46574

                Case IndexFormats.Green
                    outlineColor = 13169090
                    fillColor = 2386713
            End Select

            ' An UnauthorizedAccessException while setting the colours is caught and ignored, so
            ' one shape that cannot be formatted does not stop the rest of the report.
            Try
                shape.TextFrame2.TextRange.Font.Fill.ForeColor.RGB = outlineColor
                shape.TextFrame2.TextRange.Font.Line.ForeColor.RGB = fillColor
            Catch ex As UnauthorizedAccessException

            End Try

        End Sub
    End Class

End Namespace
