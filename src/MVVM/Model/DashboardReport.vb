' Builds a schedule dashboard from the open Microsoft Project plan and writes it into an Excel
' workbook template. SetReportData fills Data with one row per reported task, the project dates
' and durations, and the three lowest-slack and three highest-slack major events.
' SetDataFromOtherSources then adds BEI and CEI from the other reports' trends and computes CPLI
' by temporarily changing milestone constraints and recalculating the plan. RunReport reads Data,
' so it must run after both: it fills the table and named cells on the data sheet, writes text and
' colours into named shapes on the report sheet, and deletes empty rows from two summary ranges.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Office.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.Core

Namespace MVVM.Model

    ''' <summary>
    ''' The dashboard report, hidden from COM. It is serialized under the contract name
    ''' "DashboardReport", but its Data, ExclusionTag and StepCount members are marked
    ''' IgnoreDataMember, so none of them is written out.
    ''' </summary>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.None)>
    <DataContract(Name:="DashboardReport")>
    Public Class DashboardReport
        Inherits Report(Of DashboardData)

        ' The report's name and sheet; the table of the same name sits on the "Dashboard Data"
        ' sheet.
        Public Const TABLENAME As String = "Dashboard"

        ''' <summary>
        ''' Backing field for Data. It stays Nothing until SetReportData gets past the status-date
        ''' check, and RunReport exits early while it is Nothing.
        ''' </summary>
        Private _Data As DashboardData
        ''' <summary>
        ''' Backing field for ExclusionTag. The constructor sets it, and SetReportData matches it
        ''' against each task's exclude field value.
        ''' </summary>
        Private _ExclusionTag As String

#Region "Data"

        <IgnoreDataMember>
        Protected Overrides ReadOnly Property StepCount() As Integer
            Get
                ' Fixed number of steps reported for this report.
                Return 2
            End Get
        End Property
        <IgnoreDataMember>
        Public Overrides Property Data() As DashboardData
            Get
                ' Returns the data object built by the most recent successful SetReportData call.
                ' SetDataFromOtherSources writes into this same object.
                Return _Data
            End Get
            Set(value As DashboardData)
                ' Replaced as a whole by SetReportData, which discards any BEI, CEI or CPLI values
                ' set earlier, so SetDataFromOtherSources has to be called again afterwards.
                _Data = value
            End Set
        End Property
        <IgnoreDataMember>
        Public Overrides Property ExclusionTag() As String
            Get
                ' The marker a task's exclude field must contain for the task to be left out of
                ' this report.
                Return _ExclusionTag
            End Get
            Set(value As String)
                ' The value is not validated, so an empty string here would match every task in
                ' SetReportData's Contains test.
                _ExclusionTag = value
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Passes the Project application, profile name and view to the base report. Setting Name
        ''' to TABLENAME makes RunReport look for the sheets "Dashboard" and "Dashboard Data".
        ''' </summary>
        Public Sub New(projectApp As MSProject.Application, profileName As String, viewWindow As ReportsView)

            ' Base construction must come first, because it sets up the shared report state that
            ' Name and the later calls depend on.
            MyBase.New(projectApp, profileName, viewWindow)
            ' Name also prefixes every progress message in RunReport.
            Me.Name = TABLENAME

            'Exclusion tag
            ExclusionTag = "{DSH}"

        End Sub

#End Region

#Region "Methods"

#Region "Validation & Set Data"

        ''' <summary>
        ''' Validates report.
        ''' </summary>
        ''' <returns>True if validation is successful or False if not successful.</returns>
        ''' <remarks></remarks>
        Public Overrides Function ValidateSettings() As ValidationResult

            'Create result
            Dim result As ValidationResult = ValidationResult.Success()

            'Validate base settings shared by all reports (including Status Date and duration)
            result = ValidateStatus()
            ' The base status check is the only validation this report does, so its result is
            ' passed straight back.
            If Not result.IsValid Then
                Return result
            End If


            ' Reached only when the base status check succeeded.
            Return result

        End Function

        ''' <summary>
        ''' Sets report data.
        ''' </summary>
        ''' <param name="allTasks"></param>
        ''' <remarks></remarks>
        Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)

            ' Any failure propagates unchanged to the caller.
            Try

                'Get list of tasks to report on respecting exclusions
                Dim reportTasks As List(Of ReportTaskData)
                ' With exclusions on, a task whose exclude field contains "{DSH}" anywhere is
                ' dropped. For example, a field value "{BEI}{DSH}" excludes the task from this
                ' report only.
                If excludeExclusions Then
                    ' This throws if ExcludeFieldValue is Nothing for any task, so every task is
                    ' expected to carry a string here.
                    reportTasks = allTasks.Where(Function(t) Not t.ExcludeFieldValue.Contains(ExclusionTag)).ToList
                Else
                    ' Without exclusions, the caller's list is used as is, not copied.
                    reportTasks = allTasks
                End If

                'Validate status date to ensure it is a date
                Dim statusDate As DateTime
                ' If the status date does not parse, the method exits before Data is replaced.
                ' Data then keeps its earlier value, or Nothing, in which case RunReport writes
                ' nothing.
                If Not (DateTime.TryParse(ThisProject.StatusDate, statusDate)) Then
                    ' Quietly skips the report rather than raising an error.
                    Return
                End If

                'Base data
                Data = New DashboardData(ThisProject)

                'All base task report data
                Dim reportTaskData As DashboardTaskData
                ' Each base task is converted into a DashboardTaskData, and the project-dependent
                ' extra fields are added. These rows become the table rows and the source of the
                ' counts in RunReport.
                For Each task As ReportTaskData In reportTasks
                    ' The object built here is replaced by the result of CreateFromBase on the
                    ' next line.
                    reportTaskData = New DashboardTaskData()
                    reportTaskData = reportTaskData.CreateFromBase(task)
                    ' Extra properties are computed against the same project, which fills fields
                    ' such as SlackBin that RunReport's counts use.
                    reportTaskData.SetAdditionalProperties(ThisProject)
                    ' Rows are added in the order of the filtered input list.
                    Me.Data.AllTasks.Add(reportTaskData)
                Next

                'Page 1
                Data.ActualProjectDuration = ThisProject.ActualDuration
                ' Durations, dates and status date are copied exactly as the Project object
                ' returns them. RunReport later writes these values into cells and shapes as text.
                Data.RemainingProjectDuration = ThisProject.RemainingDuration
                Data.ProjectStart = ThisProject.Start
                Data.ProjectFinish = ThisProject.Finish
                Data.ProjectStatus = ThisProject.StatusDate
                ' Major events are only gathered when the profile names a major-event field. The
                ' field id must be above zero, and an id of zero means none is set.
                If SettingsProfile IsNot Nothing AndAlso SettingsProfile.MajorEventFieldId > 0 Then

                    'Top 3 major events - worst have the lowest slack, best have the highest slack
                    Dim majorEvents As List(Of Task) = (From task As Task In ThisProject.Tasks
                                                        Where task IsNot Nothing AndAlso task.Active AndAlso Not String.IsNullOrEmpty(task.GetField(SettingsProfile.MajorEventFieldId))
                                                        Select task).ToList()
                    ' A task counts as a major event when it is active and the chosen field is not
                    ' empty. Unlike the task list above, this reads every project task and ignores
                    ' exclusions.
                    If majorEvents IsNot Nothing AndAlso majorEvents.Count > 0 Then
                        ' Builds base rows for all major events. The worst and best lists below
                        ' are built separately from the same tasks.
                        Dim majorEventData As List(Of ReportTaskData) = (From t As Task In majorEvents
                                                                         Select ReportTaskData.GetBaseFromProject(t, -1)).ToList()
                        ' Orders by total slack, lowest first, and keeps up to three. With slacks
                        ' of −5, 0, 2 and 8 days, the worst three are −5, 0 and 2.
                        Dim worstMilestones As List(Of ReportTaskData) = (From t As Task In majorEvents.OrderBy(Function(m) m.TotalSlack).Take(3)
                                                                          Select ReportTaskData.GetBaseFromProject(t, -1)).ToList()
                        ' The same tasks ordered highest slack first. With fewer than six major
                        ' events the two lists overlap; with the example above, the best three are
                        ' 8, 2 and 0.
                        Dim bestMilestones As List(Of ReportTaskData) = (From t As Task In majorEvents.OrderByDescending(Function(m) m.TotalSlack).Take(3)
                                                                         Select ReportTaskData.GetBaseFromProject(t, -1)).ToList()

                        'Store as lists
                        Data.TopWorstMajorEvents = worstMilestones
                        ' If no major events are found, both lists keep whatever value the new
                        ' DashboardData gave them, and RunReport checks for Nothing and empty
                        ' before using them.
                        Data.TopBestMajorEvents = bestMilestones
                    End If

                End If


            Catch ex As Exception
                ' The error is rethrown without any cleanup; Data may hold a partly filled object.
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Sets the data from the other reports that are not independent of each other.
        ''' </summary>
        ''' <param name="cei"></param>
        ''' <param name="bei"></param>
        ''' <remarks></remarks>
        Public Sub SetDataFromOtherSources(ByVal cei As CeiReport, ByVal bei As BeiReport)

            'BEI
            If bei IsNot Nothing AndAlso bei.IsSelected AndAlso bei.Data IsNot Nothing AndAlso bei.Data.Trend IsNot Nothing Then
                ' Takes the last trend point with a positive index, so trailing points with zero
                ' or no index are skipped. For indexes 0.9, 0.95 and 0, the value 0.95 is chosen.
                Dim latestBei As BeiTrendData = bei.Data.Trend.Where(Function(t) t IsNot Nothing AndAlso t.Index > 0).LastOrDefault()
                ' If no trend point qualifies, Data.BEI keeps its earlier value.
                If latestBei IsNot Nothing Then
                    ' Data must already be set by SetReportData, otherwise this line throws.
                    Data.BEI = latestBei.Index
                End If
            End If

            'CEI
            If cei IsNot Nothing AndAlso cei.IsSelected AndAlso cei.Data IsNot Nothing AndAlso cei.Data.Trend IsNot Nothing Then
                ' Same selection as for BEI, except the CEI index is nullable, so points without a
                ' value are skipped first.
                Dim latestCei As CeiTrendData = cei.Data.Trend.Where(Function(t) t IsNot Nothing AndAlso t.Index.HasValue AndAlso t.Index > 0).LastOrDefault()
                If latestCei IsNot Nothing Then
                    ' The CEI is only taken from a report that is selected and has trend data.
                    Data.CEI = latestCei.Index
                End If
            End If

            'CPLI
            If SettingsProfile IsNot Nothing AndAlso SettingsProfile.EvtFieldId > 0 AndAlso SettingsProfile.MajorEventFieldId > 0 Then
                ' CPLI needs both the activity-type field and the major-event field. CalculateCPLI
                ' returns Nothing when it cannot produce a value, which clears any earlier CPLI.
                Data.CPLI = CalculateCPLI()
            End If

        End Sub

        ''' <summary>
        ''' Calculates the CPLI value.
        ''' <para />Removes milestone constraints that impact the critical path length and are not driving the project completion date.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CalculateCPLI() As Single?

            ' Set once the critical milestone is chosen. The error handler clears its temporary
            ' constraint.
            Dim milestone As Task = Nothing
            ' Critical path length, in working days from the status date to the chosen milestone's
            ' finish.
            Dim cpl As Double = 0
            ' Total slack of that milestone in working days after a finish-no-later-than
            ' constraint at its baseline finish is applied.
            Dim newCPL As Double = 0
            ' These four lists are filled in step with each other. Entry i of each list holds the
            ' saved ID, constraint type, constraint date and deadline of the i-th milestone, so
            ' they can be restored later.
            Dim taskIDs As New List(Of Long)
            Dim constraintTypes As New List(Of PjConstraint)
            Dim constraintDates As New List(Of Object)
            Dim deadlines As New List(Of Object)
            ' True only while constraints are removed and not yet restored. The error handler uses
            ' it to decide whether to roll back.
            Dim hasRemovedConstraints As Boolean = False
            ' Changes the live project schedule, so every route out after constraints are removed
            ' has to restore them.
            Try

                'Exit if the activity evt field or the major event field has no name
                If String.IsNullOrEmpty(ThisProject.Application.FieldConstantToFieldName(SettingsProfile.EvtFieldId)) OrElse
                    String.IsNullOrEmpty(ThisProject.Application.FieldConstantToFieldName(SettingsProfile.MajorEventFieldId)) Then
                    ' Returns Nothing, through the Finish label, when either field id does not map
                    ' to a field name.
                    GoTo Finish
                End If

                'Get list of milestones to check
                Dim milestones As New List(Of Task)
                ' Candidates are unfinished, non-LOE major events whose baseline finish is after
                ' the status date. CDate on BaselineFinish only runs after IsDate has passed,
                ' because of AndAlso.
                For Each task As Task In ThisProject.Tasks
                    If Not (task Is Nothing OrElse Not task.Active) Then
                        If Not String.IsNullOrEmpty(task.GetField(SettingsProfile.MajorEventFieldId)) AndAlso
                            task.GetField(SettingsProfile.EvtFieldId) <> "LOE" AndAlso
                            Not IsDate(task.ActualFinish) AndAlso
                            IsDate(task.BaselineFinish) AndAlso
                            CDate(task.BaselineFinish) > ThisProject.StatusDate Then
                            milestones.Add(task)
                        End If
                    End If
                Next

                ' Nothing is changed in the project if no milestone qualifies, and CPLI stays
                ' Nothing.
                If milestones.Count = 0 Then
                    GoTo Finish
                End If

                'Set flag to true for constraints removed for any error handling
                hasRemovedConstraints = True
                ' The state is saved before any change, so restoring can later look each task up
                ' by ID.
                For Each taskMilestone As Task In milestones

                    'Store info on constraints
                    taskIDs.Add(taskMilestone.ID)
                    constraintTypes.Add(taskMilestone.ConstraintType)
                    ' Entries that are not dates are stored as Nothing, so restoring leaves that
                    ' task's constraint date as the reset left it.
                    constraintDates.Add(If(IsDate(taskMilestone.ConstraintDate), taskMilestone.ConstraintDate, Nothing))
                    deadlines.Add(If(IsDate(taskMilestone.Deadline), taskMilestone.Deadline, Nothing))

                    'Remove constraints
                    taskMilestone.ConstraintType = 0
                    ' With the constraints removed, the next recalculation gives unconstrained
                    ' finish dates.
                    taskMilestone.Deadline = "NA"

                Next

                'Recalculate project
                ThisProject.Application.CalculateProject()

                'Get most critical milestone
                milestone = milestones.OrderBy(Function(t) CDate(t.Finish)).First

                'Get project CPM
                cpl = (ThisProject.Application.DateDifference(ThisProject.StatusDate, milestone.Finish)) / (ThisProject.HoursPerDay * 60)

                'Add hard constraint to last milestone, new CPM
                milestone.ConstraintType = PjConstraint.pjFNLT
                ' This assignment is made after the FNLT type is set, so the date belongs to that
                ' constraint.
                milestone.ConstraintDate = milestone.BaselineFinish
                ' This recalculation is needed before TotalSlack is read, otherwise the slack
                ' would reflect the unconstrained schedule.
                ThisProject.Application.CalculateProject()
                ' Slack is in minutes, so it becomes working days the same way; for example, −960
                ' minutes at 8 hours per day gives −2.
                newCPL = milestone.TotalSlack / (ThisProject.HoursPerDay * 60)
                ' Removes the temporary constraint before the saved values are put back.
                milestone.ConstraintType = 0

                'Loop through milestones to reapply original constraints
                For index As Integer = 0 To taskIDs.Count - 1
                    ' Each task is looked up again by its saved ID, and the saved type, date and
                    ' deadline are restored.
                    Dim originalMilestone As Task = ThisProject.Tasks.Item(taskIDs(index))
                    If originalMilestone IsNot Nothing Then
                        originalMilestone.ConstraintType = constraintTypes(index)
                        ' The constraint date is restored after the type, so it applies to the
                        ' restored constraint.
                        If constraintDates(index) IsNot Nothing AndAlso IsDate(constraintDates(index)) Then originalMilestone.ConstraintDate = constraintDates(index)
                        If deadlines(index) IsNot Nothing AndAlso IsDate(deadlines(index)) Then originalMilestone.Deadline = deadlines(index)
                    End If
                Next

                'Recalculate project
                hasRemovedConstraints = False
                ' Recalculates so the schedule again reflects the original constraints.
                ThisProject.Application.CalculateProject()

                'Calculate next milestone CPLI
                If cpl = 0 Then
                    ' Prevents division by zero when the milestone finishes exactly on the status
                    ' date.
                    Return Nothing
                End If
                ' CPLI = (CPL + slack) / CPL, rounded to two places. With cpl 10 and newCPL −2
                ' this gives 8 / 10 = 0.8.
                Return Math.Round((cpl + newCPL) / (cpl), 2)

' Shared exit for the two early-out checks; constraints have not been touched on either path.
Finish:
                ' Nothing means no CPLI, and RunReport then skips the CPLI cells and shapes.
                Return Nothing

            Catch ex As Exception

                'Clean up any constraints removed
                If hasRemovedConstraints AndAlso taskIDs.Count > 0 Then
                    ' Restores on a best-effort basis: errors during restore are swallowed so the
                    ' original exception is the one rethrown.
                    Try
                        ' Clears the temporary FNLT constraint first. The restore loop then puts
                        ' back that task's saved constraint type.
                        If milestone IsNot Nothing Then
                            milestone.ConstraintType = 0
                        End If
                        ' Mirrors the normal restore loop above.
                        For index As Integer = 0 To taskIDs.Count - 1
                            Dim taskMilestone As Task = ThisProject.Tasks.Item(taskIDs(index))
                            If taskMilestone IsNot Nothing Then
                                taskMilestone.ConstraintType = constraintTypes(index)
                                If constraintDates(index) IsNot Nothing AndAlso IsDate(constraintDates(index)) Then taskMilestone.ConstraintDate = constraintDates(index)
                                If deadlines(index) IsNot Nothing AndAlso IsDate(deadlines(index)) Then taskMilestone.Deadline = deadlines(index)
                            End If
                        Next
                        ' Recalculates so the restored constraints take effect before control
                        ' leaves.
                        ThisProject.Application.CalculateProject()
                    Catch rollbackEx As Exception
                    End Try
                End If

                ' Rethrows the original error after the rollback attempt.
                Throw

            End Try

        End Function

        ''' <summary>
        ''' Writes Data into the template. It does nothing if there is no task data, if either sheet
        ''' is missing, or if the data sheet has no "Dashboard" table. Progress messages are sent
        ''' through reportProgress, and the call with False after the last write ends the progress
        ''' display.
        ''' </summary>
        Public Overrides Sub RunReport(ByVal reportWorkbook As Workbook, ByVal reportProgress As Action(Of String, Boolean))

            ' These four COM references are released in Finally whichever way the method exits.
            Dim resultSheet As Worksheet = Nothing
            Dim dataSheet As Worksheet = Nothing
            Dim dataTable As ListObject = Nothing, tableRange As Range = Nothing
            Try

                ' The True argument goes with each in-progress message, and the final call passes
                ' an empty string with False.
                reportProgress.Invoke(String.Format("{0} - Gathering template sheets and ranges...", Name), True)

                'Exit if no data
                If Data Is Nothing OrElse Data.AllTasks Is Nothing OrElse Data.AllTasks.Count = 0 Then
                    ' Returns without touching the workbook, so the template keeps its earlier
                    ' contents.
                    Return
                End If

                'Exit if no report sheet
                If Not ExcelHelper.SheetExists(reportWorkbook, Name) OrElse Not ExcelHelper.SheetExists(reportWorkbook, String.Concat(Name, " Data")) Then
                    ' Both sheets are required: "Dashboard" for the shapes and "Dashboard Data"
                    ' for the table and named ranges.
                    Return
                End If

                'Report sheet and data table
                resultSheet = DirectCast(reportWorkbook.Sheets(Name), Worksheet)
                dataSheet = DirectCast(reportWorkbook.Sheets(String.Concat(Name, " Data")), Worksheet)
                ' Only the table named TABLENAME is looked up on the data sheet.
                Dim tableNames As New List(Of String) From {TABLENAME}
                dataTable = GetReportTables(dataSheet, tableNames).FirstOrDefault()
                ' Without the table there is nowhere to write the task rows.
                If dataTable Is Nothing Then
                    Return
                End If

                'Task data
                reportProgress.Invoke(String.Format("{0} - Populating dashboard data...", Name), True)
                ' Maps each DashboardTaskData property to a 1-based column of the output array, in
                ' the table's column order from UID through SlackBinText.
                Dim resultsTableMapping As List(Of ReportColumnMapping) = New List(Of ReportColumnMapping) From {New ReportColumnMapping("UID", 1), New ReportColumnMapping("Name", 2), New ReportColumnMapping("TaskType", 3),
                                                                                          New ReportColumnMapping("Start", 4), New ReportColumnMapping("Finish", 5), New ReportColumnMapping("PercentComplete", 6), New ReportColumnMapping("ConstraintTypeText", 7),
                                                                                          New ReportColumnMapping("FSCount", 8), New ReportColumnMapping("FFCount", 9), New ReportColumnMapping("SFCount", 10), New ReportColumnMapping("SSCount", 11),
                                                                                          New ReportColumnMapping("SlackBinText", 12)}
                ' The result has one array row per task in AllTasks, in list order.
                Dim resultData(,) As Object = ExcelHelper.ConvertListToArray(Data.AllTasks, resultsTableMapping)
                With dataTable
                    ' The range runs from the header row down one row per task and keeps the
                    ' table's width. With the table at row 3 and 5 tasks, it covers rows 3 to 8.
                    tableRange = dataSheet.Range(dataSheet.Cells(.Range.Row, .Range.Column),
                                                 dataSheet.Cells(.Range.Row + resultData.GetLength(0), .Range.Column + .Range.Columns.Count - 1))
                    ' The table is resized before the data goes in, so the rows fit the new body
                    ' exactly.
                    .Resize(tableRange)
                    PopulateTableData(dataTable, resultData, dataSheet, tableRange)
                End With

                'Project durations
                Dim cells As New Dictionary(Of String, String) From {
                    {"ActualDuration", Data.ActualProjectDuration},
                    {"RemainingDuration", Data.RemainingProjectDuration}
                }

                'Add counts
                cells.Add("CompletedTasks", Data.AllTasks.Where(Function(t) t.ActualFinish IsNot Nothing).Count.ToString)
                ' The three counts split the tasks by actual dates: finished (actual finish set),
                ' in progress (started but not finished), and not started.
                cells.Add("ActiveTasks", Data.AllTasks.Where(Function(t) t.ActualStart IsNot Nothing AndAlso t.ActualFinish Is Nothing).Count.ToString)
                ' A task with an actual finish but no actual start would be counted both as
                ' completed and as upcoming.
                cells.Add("UpcomingTasks", Data.AllTasks.Where(Function(t) t.ActualStart Is Nothing).Count.ToString)

                'Add indexes
                If Data.BEI IsNot Nothing Then cells.Add("BeiValue", CType(Data.BEI.Value * 100, Single).ToString)
                ' CType to Single makes the text shorter than that of the Double product.
                If Data.CEI IsNot Nothing Then cells.Add("CeiValue", CType(Data.CEI.Value * 100, Single).ToString)
                ' The CPLI cell is written only when CalculateCPLI produced a value.
                If Data.CPLI IsNot Nothing Then cells.Add("CpliValue", CType(Data.CPLI.Value * 100, Single).ToString)
                ' Only names that exist as ranges on the data sheet are written, so missing names
                ' are skipped silently.
                For Each cell In cells
                    ' The dictionary keys are the range names in the template.
                    If ExcelHelper.RangeExists(dataSheet, cell.Key) Then
                        ' Cells get text values, and Excel's own formatting or formulas on that
                        ' sheet handle them from there.
                        dataSheet.Range(cell.Key).Value = cell.Value
                    End If
                Next

                'Indexes and formatting
                Dim textBoxFormats As New Dictionary(Of String, IndexFormats)
                ' A new dictionary, this time keyed by shape names on the report sheet.
                cells = New Dictionary(Of String, String)
                ' Each index is shown to two decimal places, so 0.876 becomes "0.88". Its colour
                ' band is chosen from the unrounded value.
                If Data.BEI IsNot Nothing Then
                    cells.Add("BEI Display", Math.Round(Data.BEI.Value, 2).ToString("#0.00"))
                    ' The colour is only recorded here and applied after the text is written.
                    textBoxFormats.Add("BEI Display", GetIndexFormat(Data.BEI.Value, "BEI"))
                End If
                ' Skipped when no CEI was found in the other report.
                If Data.CEI IsNot Nothing Then
                    cells.Add("CEI Display", Math.Round(Data.CEI.Value, 2).ToString("#0.00"))
                    textBoxFormats.Add("CEI Display", GetIndexFormat(Data.CEI.Value, "CEI"))
                End If
                ' Skipped when CalculateCPLI returned Nothing.
                If Data.CPLI IsNot Nothing Then
                    cells.Add("CPLI Display", Math.Round(Data.CPLI.Value, 2).ToString("#0.00"))
                    textBoxFormats.Add("CPLI Display", GetIndexFormat(Data.CPLI.Value, "CPLI"))
                End If

                'Milestone data
                If Data.TopWorstMajorEvents IsNot Nothing AndAlso Data.TopWorstMajorEvents.Count > 0 Then
                    ' Writes at most three ranked entries, numbered 1 to 3 in the shape names.
                    ' Fewer events simply leave the later shapes untouched.
                    For index As Integer = 0 To Math.Min(Data.TopWorstMajorEvents.Count, 3) - 1
                        cells.Add("Worst ID " & (index + 1), CStr(Data.TopWorstMajorEvents(index).ID))
                        cells.Add("Worst Name " & (index + 1), Data.TopWorstMajorEvents(index).Name)
                        ' Slack is shown through Common.FormatDuration using the project's
                        ' settings.
                        cells.Add("Worst Slack " & (index + 1), Common.FormatDuration(Data.TopWorstMajorEvents(index).TotalSlack, ThisProject))
                    Next
                End If
                ' Same layout as the worst events, under the "Best" shape names.
                If Data.TopBestMajorEvents IsNot Nothing AndAlso Data.TopBestMajorEvents.Count > 0 Then
                    For index As Integer = 0 To Math.Min(Data.TopBestMajorEvents.Count, 3) - 1
                        cells.Add("Best ID " & (index + 1), CStr(Data.TopBestMajorEvents(index).ID))
                        cells.Add("Best Name " & (index + 1), Data.TopBestMajorEvents(index).Name)
                        cells.Add("Best Slack " & (index + 1), Common.FormatDuration(Data.TopBestMajorEvents(index).TotalSlack, ThisProject))
                    Next
                End If

                'Add project data
                cells.Add("Project Start", Data.ProjectStart)
                ' The status date shape gets a text label in front of the date itself.
                cells.Add("Status Date", String.Concat("Status Date: ", Data.ProjectStatus))
                cells.Add("Project Finish", Data.ProjectFinish)

                'Controls
                cells.Add("Past Due Count", Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.Negative AndAlso t.PercentComplete < 100).Count)
                ' Zero-slack tasks still in progress count as due.
                cells.Add("Due Count", Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.Zero AndAlso t.PercentComplete < 100).Count)
                ' The bin name suggests under ten days of slack; the bin itself is set elsewhere.
                cells.Add("Incoming Count", Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.LessThanTen AndAlso t.PercentComplete < 100).Count)
                ' Tasks in the ten-plus bin count as free.
                cells.Add("Free Count", Data.AllTasks.Where(Function(t) t.SlackBin = SlackBins.TenPlus AndAlso t.PercentComplete < 100).Count)

                'Format shapes
                For Each cell In cells
                    ' Text only goes into shapes that exist, so a template without a shape simply
                    ' does not show that value.
                    If ExcelHelper.ShapeExists(resultSheet, cell.Key) Then
                        ' Sets the whole text of the shape's frame, replacing any placeholder
                        ' text.
                        resultSheet.Shapes.Item(cell.Key).TextFrame.Characters().Text = cell.Value
                    End If
                Next
                ' Colours are applied after the text has been set.
                For Each textBox In textBoxFormats
                    If ExcelHelper.ShapeExists(resultSheet, textBox.Key) Then
                        ' Each index box gets the colours of its band.
                        ApplyIndexFormat(resultSheet.Shapes.Item(textBox.Key), textBox.Value)
                    End If
                Next

                'Remove unused rows in summary tables if needed
                Dim tableRange2 As Range = Nothing
                ' These two named ranges on the data sheet are summary tables whose empty rows get
                ' deleted.
                Dim sheetNames As New List(Of String) From {"TaskDepUsageData", "ConstraintUsageData"}
                Dim sheet As Worksheet = Nothing
                ' The sheet is recalculated first, so formulas in the first column reflect the new
                ' table data before emptiness is tested.
                dataSheet.Calculate()
                For Each sheetName As String In sheetNames
                    If ExcelHelper.RangeExists(dataSheet, sheetName) Then
                        tableRange2 = DirectCast(dataSheet.Range(sheetName), Range)
                        ' Walks from the last row upward, so deleting a row does not shift rows
                        ' that have not been checked yet.
                        For rowAddress As Integer = tableRange2.Row + tableRange2.Rows.Count - 1 To tableRange2.Row Step -1
                            sheet = dataSheet
                            ' A row counts as unused when its first cell is empty, and only that
                            ' row's cells within the range are deleted.
                            If String.IsNullOrEmpty(sheet.Cells(rowAddress, tableRange2.Column).Value) Then
                                ' Cells below shift up, within the range's columns only.
                                sheet.Range(sheet.Cells(rowAddress, tableRange2.Column),
                                            sheet.Cells(rowAddress, tableRange2.Column + tableRange2.Columns.Count - 1)).Delete(XlDeleteShiftDirection.xlShiftUp)
                            End If

                        Next
                    End If
                Next
                ' An empty message with False signals that the report has finished.
                reportProgress.Invoke("", False)
                ' Returns through the Finally block, which releases the COM references.
                Return

            Catch ex As Exception
                ' Errors are rethrown, and Finally still runs.
                Throw
            Finally
                ' Releases the report's Excel COM references so Excel can free them. The workbook
                ' came from the caller and is not released here.
                If dataSheet IsNot Nothing Then Marshal.ReleaseComObject(dataSheet)
                If dataTable IsNot Nothing Then Marshal.ReleaseComObject(dataTable)
                If resultSheet IsNot Nothing Then Marshal.ReleaseComObject(resultSheet)
                If tableRange IsNot Nothing Then Marshal.ReleaseComObject(tableRange)
            End Try

        End Sub

        ''' <summary>
        ''' Maps an index value to a colour band. Below the yellow threshold gives Red, from yellow
        ''' up to green gives Yellow, and green or above gives Green.
        ''' </summary>
        Private Function GetIndexFormat(indexValue As Double, reportName As String) As IndexFormats
            ' Both thresholds start at 0, so a report name not listed below makes every value of
            ' zero or more Green.
            Dim greenIndex As Double, yellowIndex As Double
            ' Thresholds differ for each index, and the names match the strings passed in by
            ' RunReport.
            Select Case reportName
                Case "CEI"
                    ' For CEI, 0.8 and above is Green.
                    greenIndex = 0.8
                    ' For CEI, 0.7 to below 0.8 is Yellow, and below 0.7 is Red; for example, 0.75
                    ' gives Yellow.
                    yellowIndex = 0.7
                Case "BEI", "CPLI"
                    ' For BEI and CPLI, 0.95 and above is Green.
                    greenIndex = 0.95
                    ' For BEI and CPLI, 0.85 to below 0.95 is Yellow; for example, a CPLI of 0.8
                    ' gives Red.
                    yellowIndex = 0.85
            End Select
            ' Red is checked first, so no value below yellow reaches the other branches.
            If indexValue < yellowIndex Then
                Return IndexFormats.Red
            ElseIf indexValue >= yellowIndex And indexValue < greenIndex Then
                ' The value is within the yellow band.
                Return IndexFormats.Yellow
            Else
                ' The value is at or above the green threshold.
                Return IndexFormats.Green
            End If
        End Function

        ''' <summary>
        ''' Colours a shape's text: fill for the character fill and outline for the character
        ''' outline.
        ''' </summary>
        Private Sub ApplyIndexFormat(shape As Excel.Shape, format As IndexFormats)
            ' A missing shape is ignored.
            If shape IsNot Nothing Then
                ' Stays 0 if the format matches none of the cases.
                Dim fill As Integer = 0
                Dim outline As Integer = 0
                ' Each band has one fixed pair of Excel RGB integers, one for fill and one for
                ' outline.
                Select Case format
                    Case IndexFormats.Red
                        fill = 11513855
                        outline = 255
                    Case IndexFormats.Yellow
                        fill = 9961471
                        outline = 46574
                    Case IndexFormats.Green
                        fill = 13169090
                        outline = 2386713
                End Select
                ' Setting the font colours can fail with UnauthorizedAccessException, for example
                ' on a protected sheet. That error is ignored, so the shape keeps its template
                ' colours, while any other error propagates.
                Try
                    ' Text fill colour of the whole text range.
                    shape.TextFrame2.TextRange.Font.Fill.ForeColor.RGB = fill
                    ' Text outline colour of the whole text range.
                    shape.TextFrame2.TextRange.Font.Line.ForeColor.RGB = outline
                Catch ex As UnauthorizedAccessException
                    'Permissions denied - do nothing
                End Try
            End If
        End Sub

#End Region

#End Region

    End Class

End Namespace
