Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Windows.Forms
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.ViewModel.CalendarMgmtViewModel
Imports ScheduleAssistant.MVVM.ViewModel.ReportsViewModel
Imports ScheduleAssistant.MVVM.ViewModel.SettingsViewModel
Imports MSP = Microsoft.Office.Interop.MSProject
Imports Excel = Microsoft.Office.Interop.Excel
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel
Imports System.Linq

Namespace MVVM.Model
    ''' <summary>
    ''' Builds the progress-report workbook from the active schedule. Only Settings-free state is
    ''' kept here, and every member shown is excluded from serialization.
    ''' </summary>
    <DataContract(Name:="ReportsModel")>
    Public Class ReportsModel
        Implements IDisposable

        <IgnoreDataMember>
        Public Property Settings As ReportsSettings

        <IgnoreDataMember>
        Private _settingsProfile As SettingsProfile
        ''' <summary>
        ''' Loaded on first use and then reused for the life of this model, so profile changes made
        ''' during a run are not picked up.
        ''' </summary>
        Private ReadOnly Property SettingsProfile As SettingsProfile
            Get
                If _settingsProfile Is Nothing Then
                    _settingsProfile = Common.GetSettingsProfile()
                End If
                Return _settingsProfile
            End Get
        End Property

        <IgnoreDataMember>
        Public Property Reports As List(Of IReport)

        <IgnoreDataMember>
        Public Property ReportsView As ReportsView

        <IgnoreDataMember>
        Public Property ReportsViewModel As ReportsViewModel

        Private _allTaskData As List(Of ReportTaskData)
        Private _reportHelper As ExcelReportHelper
        Private _projectApp As MSP.Application
        Private _activeProject As MSP.Project
        Private _calendarSettings As CalendarSettings

        ''' <summary>
        ''' The active project is captured once here, so switching projects after construction does
        ''' not change which schedule is reported on.
        ''' </summary>
        Public Sub New(projectApp As MSP.Application)
            _projectApp = projectApp
            _activeProject = _projectApp.ActiveProject
        End Sub

        ''' <summary>
        ''' Runs the reports method. Called on a background thread by the view model.
        ''' </summary>
        ''' <param name="cancelToken">The CancellationToken object used to break the loop if requested</param>
        Public Sub RunReports(cancelToken As CancellationToken)
            Dim success As Boolean = False
            Dim exitCheck As ValidationResult
            Dim priorIsNeeded As Boolean = IsPriorNeeded()
            Dim priorFile As MSP.Project = Nothing
            Dim needsFormatChange As Boolean = False
            Dim dashboard As DashboardReport = Nothing
            Dim progressStepCounter As Integer
            Dim progressMaxValue As Integer
            Dim additionalSteps As Integer = 0

            If _activeProject Is Nothing Then
                Exit Sub
            End If

            Try
                'FIRST STEP: Add up the total number of progress steps needed to calculate and run each report
                progressMaxValue = (From t As IReport In Reports
                    Where t.IsSelected = True
                    Select t.StepCount).Sum

                'add 1 for starting the reports and each report
                progressMaxValue += (From t As IReport In Reports
                    Where t.IsSelected = True).Count

                'additional steps for the start and finish and any extra fixed steps needed
                If priorIsNeeded Then
                    ' The one extra fixed step accounts for the "Closing the prior file" progress
                    ' update, which only happens when a prior file is opened.
                    additionalSteps = 9
                Else
                    additionalSteps = 8
                End If

                progressMaxValue += additionalSteps

                'STEP 2: Get the task data from the project the first time so it can be shared and not re-done over and over
                progressStepCounter += 1
                ' Progress is updated on every step so the bar advances even though this runs off
                ' the UI thread.
                ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Gathering all task data from the current schedule...")
                _allTaskData = GetAllTaskData(_activeProject)

                'STEP 3: Check for any show stoppers before starting
                progressStepCounter += 1
                ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Checking for any issues prior to running...")
                ' This also creates _reportHelper and opens the template copy, so nothing before
                ' this point can use the helper.
                exitCheck = CheckExitConditions()

                If Not exitCheck.IsValid Then
                    ' Exiting here still runs the Finally block with success False, so an already
                    ' created helper gets cleaned up.
                    exitCheck.Show(ReportsView, "OBTEREL Schedule Assistant")
                    Exit Sub
                End If

                'STEP 4: Get the calendar if one has been set by the user
                progressStepCounter += 1
                ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Gathering the user-defined calendar...")
                _calendarSettings = GetUserCalendar()

                'STEP 5: If Prior File has been selected for use and it's needed for one of the reports, open the file and store a reference
                progressStepCounter += 1
                ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Opening the prior file if needed...")
                If priorIsNeeded Then
                    'keep the main window on top while the prior file is opened
                    ReportsViewModel.ViewWindow.Dispatcher.Invoke(
                        Sub()
                            ReportsViewModel.ViewWindow.Topmost = True
                        End Sub)

                    Try
                        priorFile = GetPriorProject()
                    Catch
                        Throw
                    Finally
                        ' Failures while resetting Topmost are swallowed so they cannot replace
                        ' the result or exception from opening the prior file.
                        Try
                            'make sure the main window regains focus, so the prior project does not open behind the Schedule Assistant window
                            ReportsViewModel.ViewWindow.Dispatcher.Invoke(
                                Sub()
                                    ReportsViewModel.ViewWindow.Topmost = False
                                End Sub)
                        Catch

                        End Try
                    End Try
                End If

                'make sure the prior project isn't the current active project shown in the top left of the UI
                If priorFile IsNot Nothing Then
                    ' Only the file names are compared, not full paths, so a prior file in another
                    ' folder with the same name is also rejected.
                    If priorFile.Name = _activeProject.Name Then
                        Dim args = New ShowMessageBoxArgs(
                        "The prior file cannot have the same name as the current active project. " &
                        "Please select a different prior file or uncheck the option to use a prior file.",
                        "OBTEREL Schedule Assistant",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
                        Core.Message.ShowMessage(args, ReportsView)
                        ' Clearing the reference means the Finally block will not try to close it.
                        priorFile = Nothing
                        Exit Sub
                    End If
                End If

                'STEP 6: Loop through each report and run them
                For Each report As IReport In Reports
                    'handle the checked/enabled reports first
                    If report.IsSelected Then
                        ' The dashboard is held back because it is built from the CEI and BEI
                        ' reports' results, which only exist after this loop. If more than one
                        ' DashboardReport is selected, only the last one is kept.
                        If report.GetType Is GetType(DashboardReport) Then
                            'skip the dashboard report until all other reports are populated
                            'run alone, since processing it at the same time as the others could run out of memory on a very large schedule
                            dashboard = report
                        Else
                            ' Cancellation is only checked between reports, not while one is
                            ' running. The bar is filled before exiting, and the Finally block
                            ' then cleans up because success is still False.
                            If cancelToken.IsCancellationRequested = True Then
                                progressStepCounter = progressMaxValue
                                ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue)
                                Exit Sub
                            End If

                            'populate the data needed for this specific report that may not have been available during initialization
                            report.ThisProject = _activeProject
                            ' This is Nothing whenever no selected report needs a prior file.
                            report.PriorProject = priorFile
                            report.SettingsProfile = SettingsProfile
                            report.ReportsSettings = Settings
                            report.UserCalendarSettings = _calendarSettings

                            'STEP 6A: Gather the report's dataset for out-of-the-box reports
                            progressStepCounter += 1
                            ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, $"{report.Name} - Calculating the report's dataset...")
                            ' All reports share the single task list gathered in step 2 rather
                            ' than re-reading the schedule.
                            report.SetReportData(_allTaskData, ReportsViewModel.UseReportExclusions)

                            'STEP 6B: Add a new sheet here and populate it with data
                            If report.HasData Then
                                _reportHelper.RunReportMethod(AddressOf report.RunReport, _
                                                              Sub(statusText, increment)
                                                                  ' The report decides which status updates count as a
                                                                  ' step. Because the lambda captures
                                                                  ' progressStepCounter, the shared counter can drift
                                                                  ' from the StepCount total; the drift is corrected
                                                                  ' after the loop.
                                                                  If increment Then progressStepCounter += 1
                                                                  ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, statusText)
                                                              End Sub)
                                needsFormatChange = True
                            End If
                        End If
                    Else
                        ' Sheets for unselected reports are removed from the copied template.
                        _reportHelper.RemoveReportSheet(report.Name)
                    End If
                Next

                'STEP 7: If the report is checked, add the dashboard report data now so all other reports' data can be incorporated
                If dashboard IsNot Nothing Then
                    Dim ceiRpt As CeiReport = GetReportByType(Of CeiReport)(Reports)
                    Dim beiRpt As BeiReport = GetReportByType(Of BeiReport)(Reports)

                    dashboard.ThisProject = _activeProject
                    dashboard.SettingsProfile = SettingsProfile
                    dashboard.ReportsSettings = Settings

                    ' The CEI report's period takes precedence; the BEI period is used only when
                    ' no CEI report is found.
                    If ceiRpt IsNot Nothing Then
                        dashboard.ReportPeriod = ceiRpt.ReportPeriod
                    ElseIf beiRpt IsNot Nothing Then
                        dashboard.ReportPeriod = beiRpt.ReportPeriod
                    End If

                    'STEP 6A: Gather the report's dataset for out-of-the-box reports
                    progressStepCounter += 1
                    ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, $"{dashboard.Name} - Calculating the report's dataset...")
                    dashboard.SetReportData(_allTaskData, ReportsViewModel.UseReportExclusions)

                    'pass in the CEI/BEI dashboard data so statuses and calcs can be calculated already
                    dashboard.SetDataFromOtherSources(ceiRpt, beiRpt)

                    'STEP 6B: Run the dashboard the same way all other reports have been run
                    _reportHelper.RunReportMethod(AddressOf dashboard.RunReport,
                                                              Sub(statusText, increment)
                                                                  If increment Then progressStepCounter += 1
                                                                  ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, statusText)
                                                              End Sub)

                    needsFormatChange = True
                End If

                'STEP 8: Hide the hidden dashboard data sheet since its just used for reference
                Dim success1 As Boolean = _reportHelper.HideReportSheet("Dashboard Data")

                'STEP 9: Close the prior file if one was used
                If priorFile IsNot Nothing Then
                    progressStepCounter += 1
                    ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Closing the prior file...")
                    ClosePriorFile(priorFile)
                End If

                'collapse all additional steps into the final two
                If progressStepCounter <> progressMaxValue - 3 Then
                    progressStepCounter = progressMaxValue - 3
                End If

                'STEP 9: ADD A COVER SHEET AND DO SOME FINAL REPORT FORMATTING
                If needsFormatChange Then
                    Dim fname As String = Path.Combine(Settings.ReportSaveLocation, $"Schedule Report - ")
                    Dim createdDate As Date = Date.Now

                    createdDate.ToString(("yyyyMMdd_HHmm"))

                    'fill in all the relevant details in the cover sheet
                    Dim coverSheetArgs As New CoverSheetData With {
                            .ReportCreated = createdDate.ToString("g")
                        }

                    If _activeProject IsNot Nothing Then
                        coverSheetArgs.ProjectFileName = _activeProject.Name
                    End If

                    Dim statusDate As Date
                    ' StatusDate may hold non-date text. If parsing fails, statusDate keeps the
                    ' default Date value, and that value is still used for the calendar lookup
                    ' below.
                    If Date.TryParse(_activeProject.StatusDate, statusDate) Then
                        coverSheetArgs.ProjectFileStatusDate = statusDate.ToString("d")
                    End If

                    If _calendarSettings IsNot Nothing AndAlso
                       _calendarSettings.CalendarMonthly IsNot Nothing AndAlso
                       _calendarSettings.CalendarMonthly.Count > 0 Then

                        Dim rptPeriod As String = _calendarSettings.GetMonthlyDataFromDate(statusDate)?.ReportPeriod

                        If Not String.IsNullOrEmpty(rptPeriod) Then
                            ' The monthly entry is matched by comparing its YYYYMM text to the
                            ' report period string.
                            Dim monthlyData As CalendarDataMonthly = _calendarSettings.CalendarMonthly.Where(Function(t) t.YYYYMM.ToString = rptPeriod).FirstOrDefault

                            If monthlyData IsNot Nothing Then
                                coverSheetArgs.CalendarMonth = monthlyData.YYYYMM.ToString
                                coverSheetArgs.CalendarStart = monthlyData.Start.ToString("d")
                                coverSheetArgs.CalendarFinish = monthlyData.Finish.ToString("d")
                            End If
                        End If
                    End If

                    'STEP 9A: ADD A COVER SHEET TO THE WORKBOOK
                    progressStepCounter += 1
                    ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Creating the cover sheet...")
                    _reportHelper.AddCoverSheet(coverSheetArgs)

                    ' The same sheet list is passed to both the autofit and table-style steps.
                    Dim shtsWithData As List(Of String) = {"Cover Sheet", "Dashboard", "Dashboard Data", "CEI Data"}.ToList

                    'STEP 9B: AUTOFIT COLUMNS
                    progressStepCounter += 1
                    ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Autofitting each report's columns...")
                    _reportHelper.AutoFitWorkbook(shtsWithData)

                    'STEP 9C: APPLY TABLE STYLES ON expanded data tables
                    progressStepCounter += 1
                    ReportsViewModel.UpdateProgress(progressStepCounter, progressMaxValue, "Applying the template's table style to each report...")
                    _reportHelper.ApplyTableStyles(shtsWithData)

                    ' This runs only after the cover sheet exists, because it may activate "Cover
                    ' Sheet".
                    ApplyReportSpecificFormatting()
                Else
                    _reportHelper.CleanUp()
                    Exit Sub
                End If

                ' Resetting to 0/0 clears the progress display on success.
                ReportsViewModel.UpdateProgress(0, 0)
                success = True
            Catch ex As Exception
                ' The exception is logged and not rethrown, so the caller sees the run finish
                ' normally and the Finally block does the cleanup.
                Dim logger As New ErrorLogger(ReportsView)
                logger.LogException(ex, False)
                success = False
            Finally
                'STEP 10: If successful, present the file to the end user in Excel
                If success Then
                    Dim ceiRpt As CeiReport = GetReportByType(Of CeiReport)(Reports)
                    Dim invalidFolderMsg As String = ""
                    Dim invalidFolderIcon As MessageBoxIcon = MessageBoxIcon.Information

                    If ceiRpt IsNot Nothing AndAlso
                       ceiRpt.IsSelected AndAlso
                       ceiRpt.SaveTrendData Then

                        Dim curStatusDate As Date
                        If Date.TryParse(_activeProject.StatusDate, curStatusDate) Then
                            'remove the hour and min from the project status date
                            curStatusDate = curStatusDate.Date

                            Dim weeklyRptPeriod As CalendarDataWeekly = Nothing
                            Dim monthlyRptPeriod As CalendarDataMonthly = Nothing

                            If _calendarSettings IsNot Nothing Then
                                'Use GetMonthlyDataFromDate and GetWeeklyDataFromDate to find the reporting periods of the status date
                                weeklyRptPeriod = _calendarSettings.GetWeeklyDataFromDate(curStatusDate)
                                monthlyRptPeriod = _calendarSettings.GetMonthlyDataFromDate(curStatusDate)
                            End If

                            If weeklyRptPeriod IsNot Nothing AndAlso monthlyRptPeriod IsNot Nothing Then
                                'handle the edge case where the week and month finish are the same date
                                'use monthlyRptPeriod finish because the month finish always lands on the same day as the end of a week
                                If Date.Compare(weeklyRptPeriod.Finish.Date, monthlyRptPeriod.Finish.Date) = 0 Then
                                    Dim weeklyFilePath As String = Path.Combine(TrendDataViewModel.TrendDataCeiFolderDir, "Weekly", $"{weeklyRptPeriod.ReportPeriod}.xml")
                                    Dim monthlyFilePath As String = Path.Combine(TrendDataViewModel.TrendDataCeiFolderDir, $"{monthlyRptPeriod.ReportPeriod}.xml")
                                    Dim weeklyFileExists As Boolean = File.Exists(weeklyFilePath)
                                    Dim monthlyFileExists As Boolean = File.Exists(monthlyFilePath)

                                    If Not weeklyFileExists OrElse Not monthlyFileExists Then
                                        invalidFolderMsg = $"{Environment.NewLine}{Environment.NewLine}" &
                                                           $"Note: The status date of this schedule correlates to a Week and Month end in the Reporting Calendar. " &
                                                           $"Consider running two separate CEI reports (one with 'Use Weekly Trend' and one with 'Use Monthly Trend') " &
                                                           $"with two different Prior Files to save the historical data trend for each forecast scope."
                                        invalidFolderIcon = MessageBoxIcon.Warning
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' The message is shown before the file is handed to the user.
                    Core.Message.ShowMessage(New ShowMessageBoxArgs($"Report generated! Please view the report now.{invalidFolderMsg}",
                                                   "OBTEREL Schedule Assistant",
                                                   MessageBoxButtons.OK,
                                                   invalidFolderIcon),
                                        ReportsView)

                    ' Reached only on success; the workbook is handed over instead of being
                    ' cleaned up.
                    _reportHelper.PresentFileToUser()
                Else
                    ' The helper is Nothing when the task-data check failed before it was created.
                    If _reportHelper IsNot Nothing Then
                        _reportHelper.CleanUp()
                    End If

                    'Close the prior file if it was opened before the exception was encountered
                    If priorFile IsNot Nothing Then
                        ClosePriorFile(priorFile)
                    End If
                End If
            End Try
        End Sub

        ''' <summary>
        ''' A method that handles any formatting for a report sheet(s) or workbook-level formatting that can only be applied once all reports are context free.
        ''' </summary>
        Private Sub ApplyReportSpecificFormatting()
            'APPLY COLOR CODES BASED ON DATES THAT MATCH THE CALENDAR
            Dim mesRpt As MajorEventSummaryReport = GetReportByType(Of MajorEventSummaryReport)(Me.Reports)

            If mesRpt IsNot Nothing AndAlso mesRpt.IsSelected Then
                Dim sheet As Excel.Worksheet = Nothing
                Dim dataBodyRange As Excel.Range = Nothing

                Try
                    sheet = _reportHelper.TargetSheets("Major Event Summary")
                    ' ListObjects(1) throws when the sheet has no table. In that case sheet may be
                    ' set while dataBodyRange stays Nothing, and both are still passed on.
                    dataBodyRange = _reportHelper.TargetSheets("Major Event Summary").ListObjects(1).DataBodyRange
                Catch
                    'eat it and continue on if tables didn't get created for some reason
                End Try

                mesRpt.ApplyDateColorCodes(sheet, dataBodyRange)
            End If

            Dim lookAheadReport As LookAheadReport = GetReportByType(Of LookAheadReport)(Me.Reports)
            If lookAheadReport IsNot Nothing AndAlso lookAheadReport.IsSelected Then
                Dim sheet As Excel.Worksheet = Nothing
                Dim dataBodyRange As Excel.Range = Nothing

                Try
                    sheet = _reportHelper.TargetSheets("Look Ahead")
                    dataBodyRange = _reportHelper.TargetSheets("Look Ahead").ListObjects(1).DataBodyRange
                Catch
                    'eat it and continue on if tables didn't get created for some reason
                End Try

                lookAheadReport.ColorCodeIntervals(sheet, dataBodyRange)

                ' The worksheet and range obtained for the look-ahead report are released here
                ' once coloring is done.
                If sheet IsNot Nothing Then
                    Marshal.ReleaseComObject(sheet)
                End If

                If dataBodyRange IsNot Nothing Then
                    Marshal.ReleaseComObject(dataBodyRange)
                End If
            End If

            ' The Dashboard sheet is activated when a DashboardReport exists in the list and the
            ' sheet is present. Otherwise the cover sheet becomes the visible sheet.
            If GetReportByType(Of DashboardReport)(Me.Reports) IsNot Nothing AndAlso
               ExcelHelper.SheetExists(_reportHelper.TargetBook, "Dashboard") Then
                _reportHelper.TargetSheets("Dashboard").Activate()
            Else
                _reportHelper.TargetSheets("Cover Sheet").Activate()
            End If

            Dim varRpt As VariancesReport = GetReportByType(Of VariancesReport)(Reports)
            If varRpt IsNot Nothing AndAlso
               varRpt.IsSelected AndAlso
               varRpt.ApplyOutlineFormatting Then

                Dim varSht As Excel.Worksheet = varRpt.GetReportSheet(_reportHelper.TargetBook)
                ' Outlining is keyed on the "Task Name" column and the report's base tasks.
                ExcelReportHelper.SetOutlineFormatting(varRpt.GetReportTables(varSht, New List(Of String) From {"Variances_Info"}).FirstOrDefault,
                                                       "Task Name",
                                                       varRpt.Data.BaseTasks)
            End If

            Dim tasksOnDeckRpt As TasksNeedingStatusReport = GetReportByType(Of TasksNeedingStatusReport)(Reports)
            If tasksOnDeckRpt IsNot Nothing AndAlso
               tasksOnDeckRpt.IsSelected AndAlso
               tasksOnDeckRpt.IncludeSummaries Then

                Dim tOnDeckSheet As Excel.Worksheet = tasksOnDeckRpt.GetReportSheet(_reportHelper.TargetBook)
                ExcelReportHelper.SetOutlineFormatting(tasksOnDeckRpt.GetReportTables(tOnDeckSheet,
                                                                                       New List(Of String) From {"TasksNeedingStatus"}).FirstOrDefault,
                                                       "Task Name",
                                                       tasksOnDeckRpt.Data.BaseTasks)
            End If
        End Sub

        ''' <summary>
        ''' The parameter is ByRef so the caller's variable becomes Nothing after closing.
        ''' </summary>
        Private Sub ClosePriorFile(ByRef priorFile As MSP.Project)
            'don't show prompt when prior file is closed
            AddinModule.CurrentInstance.SetProfileOnWindowActivate = False

            ' The prior file must be the active project, because FileCloseEx closes the active
            ' one.
            priorFile.Activate()
            _projectApp.FileCloseEx(MSP.PjSaveType.pjDoNotSave)

            'set back to nothing for method to verify if it's still needed for a report later
            priorFile = Nothing

            'return the setting back to how it was before calling this method
            AddinModule.CurrentInstance.SetProfileOnWindowActivate = True
        End Sub

        Private Function GetUserCalendar() As CalendarSettings
            Dim userSetting As FileInfo = SettingsFile
            Dim calendarSettings As New CalendarSettings
            Return calendarSettings.Read(userSetting)
        End Function

        Private Function GetPriorProject() As MSP.Project
            Dim priorFile As MSP.Project = Nothing

            'don't show prompt when prior file is opened
            AddinModule.CurrentInstance.SetProfileOnWindowActivate = False
            Try
                ' The prior file is opened read-only.
                Dim openResult As Boolean = _projectApp.FileOpenEx(Settings.PriorFileText, True)

                If openResult Then
                    For Each proj As MSP.Project In _projectApp.Projects
                        ' The match is an exact string comparison with the stored path. If no open
                        ' project matches, Nothing is returned even though the open succeeded.
                        If proj.FullName = Settings.PriorFileText Then
                            priorFile = proj
                        End If
                    Next
                End If
            Finally
                'return the setting back to how it was before calling this method
                AddinModule.CurrentInstance.SetProfileOnWindowActivate = True
            End Try

            Return priorFile
        End Function

        ''' <summary>
        ''' A CEI report always needs the prior file. A Variances report needs it only when both its
        ''' IncludePrior and UsePriorFile flags are True.
        ''' </summary>
        Private Function IsPriorNeeded() As Boolean
            If Settings.UsePriorFile = False Then
                Return False
            Else
                Dim availableReports As IEnumerator(Of IReport) = (From t As IReport In Reports Where t.IsSelected = True).GetEnumerator
                Dim currentType As Type

                Do While availableReports.MoveNext
                    currentType = availableReports.Current.GetType

                    If currentType Is GetType(CeiReport) Then
                        Return True
                    ElseIf currentType Is GetType(VariancesReport) Then
                        ' The flags are read by property name through reflection, so renaming
                        ' either property fails here at runtime.
                        If CBool(currentType.GetProperty("IncludePrior").GetValue(availableReports.Current)) Then
                            If CBool(currentType.GetProperty("UsePriorFile").GetValue(availableReports.Current)) Then
                                Return True
                            End If
                        End If
                    End If
                Loop
            End If

            Return False
        End Function

        Private Function GetAllTaskData(project As MSP.Project) As List(Of ReportTaskData)
            ' Returning Nothing here makes CheckExitConditions report that no valid task data was
            ' found.
            If project Is Nothing OrElse project.Tasks Is Nothing OrElse project.Tasks.Count = 0 Then
                Return Nothing
            End If

            ' Blank task rows come back as Nothing from the Tasks collection and are skipped,
            ' along with inactive tasks.
            Dim taskData As List(Of MSP.Task) = (From task As MSP.Task In (From task1 As Object In project.Tasks
                                 Select CType(task1, MSP.Task))
                                 Where task IsNot Nothing AndAlso task.Active
                                 Select task).ToList

            Dim allTaskData As List(Of ReportTaskData) = (From t As MSP.Task In taskData
                                                          Select ReportTaskData.GetBaseFromProject(t, SettingsProfile.ExclusionFieldId)).ToList

            For Each task As ReportTaskData In allTaskData
                task.SetDisplayTextForDurations(project)
            Next

            'releasing any COM objects used in this method
            For Each task As MSP.Task In taskData
                If task IsNot Nothing Then
                    Marshal.ReleaseComObject(task)
                End If
            Next

            Return allTaskData
        End Function

        Private Function CheckExitConditions() As ValidationResult
            Dim success As ValidationResult = ValidationResult.Success()

            If _allTaskData Is Nothing OrElse _allTaskData.Count = 0 Then
                success = ValidationResult.Failure("The Schedule Assistant did not find valid task data in the active project. Please ensure the schedule you want to report on is selected.")
                Return success
            End If

            ' The helper is created only after task data is confirmed, so a failure above leaves
            ' it Nothing.
            _reportHelper = New ExcelReportHelper(ReportsViewModel.TemplateFileText)

            'check for the template
            success = _reportHelper.TryInitializeExcel()

            If Not success.IsValid Then
                Return success
            End If

            'copy the template file to the save location and open it
            success = _reportHelper.TryCopyOpenTemplate(Settings.ReportSaveLocation)
            Return success
        End Function

        Private _disposed As Boolean = False
        ''' <summary>
        ''' Only the active project reference is released. A failure to release is ignored, and
        ''' repeated calls do nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _disposed Then
                If _activeProject IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(_activeProject)
                    Catch
                    End Try

                    _activeProject = Nothing
                End If

                _disposed = True
            End If
        End Sub
    End Class

End Namespace
