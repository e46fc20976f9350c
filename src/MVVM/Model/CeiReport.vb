' Builds the Current Execution Index report from two Microsoft Project schedules and writes it
' into an Excel workbook. ValidateSettings checks the user's choices before a run. SetReportData
' takes the prior file's unfinished tasks due in the current calendar period, matches them by UID
' to the active schedule's tasks, and fills a CeiData with trend rows, current-period detail and
' next-period detail. RunReport then resizes the template tables, pastes the arrays and extends
' the charts. Inside SetReportData, ValidatePriorPeriod must run before the trend and next-period
' steps, because it sets ReportPeriod and those steps parse it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Shell
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.None)>
    <DataContract(Name:="CeiReport")>
    Partial Public Class CeiReport

        Inherits Report(Of CeiData)

        ' Template names: the threshold table sits on the "CEI Data" sheet, the other tables and
        ' both charts on the report's own sheet.
        Private Const SHEET_NAME_THRESHOLD As String = "CEI Data"
        Private Const TABLE_NAME_TREND As String = "CeiTrendTable"
        Private Const TABLE_NAME_CURR As String = "CeiCurrentTable"
        Private Const TABLE_NAME_NEXT As String = "CeiNextTable"
        Private Const TABLE_NAME_THRESHOLD As String = "CeiThresholdTable"
        Private Const CHART_NAME_CEI As String = "CeiTrendChart"
        Private Const CHART_NAME_COMPL As String = "CeiCompletionChart"
        ' The custom values follow the nine mapped columns of the Current and Next tables.
        Private Const CUST_COL_INDEX_IN_TABLE As Integer = 10

        ''' <summary>
        ''' Report payload filled by SetReportData and read by RunReport. It is set to Nothing
        ''' whenever SetReportData finds no usable prior file, period or projected task, and
        ''' RunReport then returns without writing anything.
        ''' </summary>
        Private _Data As CeiData
        Private _ExclusionTag As String
        ''' <summary>
        ''' Backing fields for the persisted options below; each setter raises PropertyChanged so
        ''' bound views refresh.
        ''' </summary>
        Private _saveTrendData As Boolean
        Private _priorFileText As String
        Private _useWeeklyTrend As Boolean
        Private _useMonthlyTrend As Boolean
        Private _includeCustomCols As Boolean
        ''' <summary>
        ''' Left lists hold the custom fields offered from the schedule and right lists the ones
        ''' chosen for output. Only RightCustomCols feeds validation and the report columns, and the
        ''' Selected lists are not persisted.
        ''' </summary>
        Private _leftCustomCols As ObservableCollection(Of ProjFieldData)
        Private _selectedLeftCustomCols As ObservableCollection(Of ProjFieldData)
        Private _rightCustomCols As ObservableCollection(Of ProjFieldData)
        Private _selectedRightCustomCols As ObservableCollection(Of ProjFieldData)
        Private _UserCalendarSettings As CalendarMgmtViewModel.CalendarSettings
        ''' <summary>
        ''' Prior schedule exposed through the protected PriorProject property; SetReportData treats
        ''' Nothing as no data.
        ''' </summary>
        Private _priorProject As Microsoft.Office.Interop.MSProject.Project
        Private _customList As List(Of ProjFieldData)
        ''' <summary>
        ''' Tasks of the prior schedule, cached by SetReportData so that GetProjected can query
        ''' them; it must be set before GetProjected runs.
        ''' </summary>
        Private _priorTasks As Microsoft.Office.Interop.MSProject.Tasks

        <IgnoreDataMember>
        Protected Overrides ReadOnly Property StepCount As Integer
            Get
                Return 2
            End Get
        End Property

        <IgnoreDataMember>
        Public Overrides Property Data As CeiData
            Get
                Return _Data
            End Get
            Set(value As CeiData)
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
        ''' The Order values fix the element sequence when these settings are serialized, and
        ''' members marked IgnoreDataMember are left out of it.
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

        ''' <summary>
        ''' ValidateSettings hands this text to the base class's ValidatePriorFile.
        ''' </summary>
        <DataMember(Name:="PriorFileText", Order:=2)>
        Public Property PriorFileText As String
            Get
                Return _priorFileText
            End Get
            Set(value As String)
                _priorFileText = value
                OnPropertyChanged("PriorFileText")
            End Set
        End Property

        <DataMember(Name:="UseWeeklyTrend", Order:=3)>
        Public Property UseWeeklyTrend As Boolean
            Get
                Return _useWeeklyTrend
            End Get
            Set(value As Boolean)
                _useWeeklyTrend = value
                OnPropertyChanged("UseWeeklyTrend")
            End Set
        End Property

        <DataMember(Name:="UseMonthlyTrend", Order:=4)>
        Public Property UseMonthlyTrend As Boolean
            Get
                Return _useMonthlyTrend
            End Get
            Set(value As Boolean)
                _useMonthlyTrend = value
                OnPropertyChanged("UseMonthlyTrend")
            End Set
        End Property

        <DataMember(Name:="IncludeCustomCols", Order:=5)>
        Public Property IncludeCustomCols As Boolean
            Get
                Return _includeCustomCols
            End Get
            Set(value As Boolean)
                _includeCustomCols = value
                OnPropertyChanged("IncludeCustomCols")
            End Set
        End Property

        ''' <summary>
        ''' Created on first read, so the getter never returns Nothing, even after deserialization
        ''' leaves the field empty.
        ''' </summary>
        <DataMember(Name:="LeftCustomCols", Order:=6)>
        Public Property LeftCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _leftCustomCols Is Nothing Then
                    _leftCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return _leftCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _leftCustomCols = value
                OnPropertyChanged("LeftCustomCols")
            End Set
        End Property

        <IgnoreDataMember>
        Public Property SelectedLeftCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _selectedLeftCustomCols Is Nothing Then
                    _selectedLeftCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return _selectedLeftCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _selectedLeftCustomCols = value
                OnPropertyChanged("SelectedLeftCustomCols")
            End Set
        End Property

        <DataMember(Name:="RightCustomCols", Order:=7)>
        Public Property RightCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _rightCustomCols Is Nothing Then
                    _rightCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return _rightCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _rightCustomCols = value
                OnPropertyChanged("RightCustomCols")
            End Set
        End Property

        <IgnoreDataMember>
        Public Property SelectedRightCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _selectedRightCustomCols Is Nothing Then
                    _selectedRightCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return _selectedRightCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _selectedRightCustomCols = value
                OnPropertyChanged("SelectedRightCustomCols")
            End Set
        End Property

        <IgnoreDataMember>
        Public Overrides Property UserCalendarSettings As CalendarMgmtViewModel.CalendarSettings
            Get
                Return _UserCalendarSettings
            End Get
            Set(value As CalendarMgmtViewModel.CalendarSettings)
                _UserCalendarSettings = value
            End Set
        End Property

        Protected Overrides Property PriorProject As Microsoft.Office.Interop.MSProject.Project
            Get
                Return _priorProject
            End Get
            Set(value As Microsoft.Office.Interop.MSProject.Project)
                _priorProject = value
            End Set
        End Property

        ''' <summary>
        ''' After the base constructor runs, this names the report and sets the exclusion tag that
        ''' SetReportData looks for in task exclude fields. It then loads the schedule's task fields
        ''' into LeftCustomCols.
        ''' </summary>
        Public Sub New(projectApp As Microsoft.Office.Interop.MSProject.Application, profileName As String, viewWindow As ReportsView)
            MyBase.New(projectApp, profileName, viewWindow)

            Me.Name = "Current Execution Index"
            Me.ExclusionTag = "{CEI}"
            Me.ProfileName = profileName
            Call GetCustomColumnsFromSchedule()
        End Sub

        ''' <summary>
        ''' Gathers the Project application's task fields into _customList and copies them into
        ''' LeftCustomCols as the fields offered for selection.
        ''' </summary>
        Private Sub GetCustomColumnsFromSchedule()
            _customList = New List(Of ProjFieldData)
            ' Only fields whose identifier starts with pjTask are wanted. The dictionary gives
            ' ProjFieldDataList _customList as the target list for this pattern, and the loop
            ' below copies whatever it holds afterwards.
            Dim projFieldRegEx As New Regex("^pjTask")
            Dim lookupTable As New Dictionary(Of Regex, List(Of ProjFieldData)) From {
                {projFieldRegEx, _customList}
            }
            Dim pfd As New ProjFieldDataList(Me.ProjectApp, lookupTable)
            Call pfd.GetDisplayNames()

            ' Items are appended rather than replaced, so each call adds to whatever
            ' LeftCustomCols already holds.
            For Each c As ProjFieldData In _customList
                LeftCustomCols.Add(c)
            Next

        End Sub

        ''' <summary>
        ''' Re-reads the display names of the fields already in both lists from the current Project
        ''' application, so renamed fields show their new names. Only when a list is Nothing are
        ''' both lists rebuilt from the schedule.
        ''' </summary>
        Public Sub RefreshCustomColumnDisplayNames()
            If LeftCustomCols Is Nothing OrElse RightCustomCols Is Nothing Then
                LeftCustomCols = New ObservableCollection(Of ProjFieldData)
                RightCustomCols = New ObservableCollection(Of ProjFieldData)
                Call GetCustomColumnsFromSchedule()
                Return
            End If

            For Each c As ObservableCollection(Of ProjFieldData) In New List(Of ObservableCollection(Of ProjFieldData))() From {LeftCustomCols, RightCustomCols}
                If c Is Nothing Then
                    c = New ObservableCollection(Of ProjFieldData)
                    Continue For
                End If

                For Each col In c
                    col.RefreshDisplayName(Me.ProjectApp)
                Next

            Next
        End Sub

        ''' <summary>
        ''' Checks stop at the first failure. The order is: period type, custom column choice, the
        ''' base class's status, prior file and calendar checks, and finally whether the calendar
        ''' has a period containing the status date. A passing result can still be a Warning, and
        ''' answering No to the overwrite question turns it into an invalid result with an empty
        ''' message.
        ''' </summary>
        Public Overrides Function ValidateSettings() As ValidationResult
            Dim result As ValidationResult = ValidationResult.Success

            ' Fails only when neither period type is chosen; the later steps each branch on a
            ' single flag.
            If Me.UseMonthlyTrend = False And Me.UseWeeklyTrend = False Then
                result = ValidationResult.Failure($"{Me.Name}: You must select either a 'Monthly' or 'Weekly' calendar type.")
                Return result
            End If

            ' Custom values are only output from RightCustomCols, so an empty selection fails
            ' whenever IncludeCustomCols is on.
            If Me.IncludeCustomCols Then
                If Me.RightCustomCols Is Nothing OrElse Me.RightCustomCols.Count = 0 Then
                    result = ValidationResult.Failure(FailureMessages(FailureTypes.NoCustomColumnsSelected))
                    Return result
                End If
            End If

            result = MyBase.ValidateStatus
            If result.IsValid = False Then
                Return result
            End If

            result = MyBase.ValidatePriorFile(Me.PriorFileText)
            If result.IsValid = False Then
                Return result
            End If

            result = MyBase.ValidateUserCalendar(Me.ThisProject.Start, Me.ThisProject.Finish)
            If result.IsValid = False Then
                Return result
            End If

            ' Held as Object so that either the monthly or the weekly lookup result fits; Nothing
            ' means the calendar has no period containing the status date.
            Dim currPeriodData As Object
            If UseMonthlyTrend Then
                currPeriodData = Me.UserCalendarSettings.GetMonthlyDataFromDate(Me.ThisProject.StatusDate)
            Else
                currPeriodData = Me.UserCalendarSettings.GetWeeklyDataFromDate(Me.ThisProject.StatusDate)
            End If
            If currPeriodData Is Nothing Then
                result = ValidationResult.Failure($"A report period encompassing the current file's Status Date of {Me.ThisProject.StatusDate} " &
                                                  $"was not found in your reporting calendar. Please check your reporting calendar and " &
                                                  $"try again.")
                Return result
            End If

            ' priorPeriodDisplay holds the trend data file name that TrendDataViewModel gives for
            ' the current period. When saving is on and that file exists, the user is asked before
            ' it is overwritten.
            Dim priorPeriodDisplay As String = TrendDataViewModel.GetTrendDataFilename(Name, UseMonthlyTrend, currPeriodData)
            If SaveTrendData AndAlso Not String.IsNullOrWhiteSpace(priorPeriodDisplay) AndAlso File.Exists(priorPeriodDisplay) Then
                result = ValidationResult.Warning($"A trend data file already exists for the current report period. " &
                                                  $"If you continue, your existing CEI trend data file will be overwritten. " &
                                                  $"Do you want to continue generating the report?")
                Dim warnResult As MessageBoxResult = result.WarnUserAndGetResult(Me.ViewWindow, $"{Me.Name} Report")
                If warnResult = MessageBoxResult.No Then
                    ' Declining marks the result invalid and clears its message, so no error text
                    ' is attached to the failure.
                    result.IsValid = False
                    result.Message = ""
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Builds Data in this order: checks the prior schedule and its status date, validates and
        ''' records the report periods, and finds the prior tasks projected to finish in the current
        ''' period. It then drops excluded tasks and fills the trend, current detail and next
        ''' detail. A failed check sets Data to Nothing instead of throwing, while exceptions from
        ''' the later steps are rethrown unchanged.
        ''' </summary>
        Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)
            Try
                Dim statusDateCurr As Date = Me.ThisProject.StatusDate

                ' Without a prior schedule there is nothing to compare against. Data is cleared
                ' here rather than left over from an earlier run.
                If Me.PriorProject Is Nothing Then
                    Me.Data = Nothing
                    Return
                End If
                Dim statusDatePrior As Date
                ' The prior status date comes through COM and is parsed, so a value that is not a
                ' date yields no report data. The time part is dropped so that period matching
                ' compares whole days.
                If Date.TryParse(Me.PriorProject.StatusDate, statusDatePrior) = False Then
                    Me.Data = Nothing
                    Return
                Else
                    statusDatePrior = statusDatePrior.Date
                End If

                ' Cached for GetProjected, which reads _priorTasks rather than taking it as a
                ' parameter.
                _priorTasks = Me.PriorProject.Tasks
                If _priorTasks Is Nothing OrElse _priorTasks.Count = 0 Then
                    Me.Data = Nothing
                    Return
                End If

                ' Besides checking period order and gap, this call sets ReportPeriod and
                ' PriorReportPeriod, which SetTrendData and the next-detail helpers parse later. A
                ' blank message means the user already declined a warning, so nothing more is
                ' shown.
                Dim valResult As ValidationResult = ValidatePriorPeriod(statusDateCurr, statusDatePrior)
                If valResult.IsValid = False Then
                    If valResult.Message?.Length > 0 Then
                        valResult.Show(Me.ViewWindow, $"{Me.Name} Report")
                    End If
                    Me.Data = Nothing
                    Return
                End If

                Dim currPeriodData As Object
                Dim priorPeriodData As Object
                ' The projection window comes from calendar boundaries, not from the status dates
                ' themselves: it runs from the end of the prior period to the end of the current
                ' one.
                If UseWeeklyTrend Then
                    priorPeriodData = UserCalendarSettings.GetWeeklyDataFromDate(statusDatePrior)
                    currPeriodData = UserCalendarSettings.GetWeeklyDataFromDate(statusDateCurr)
                Else
                    priorPeriodData = UserCalendarSettings.GetMonthlyDataFromDate(statusDatePrior)
                    currPeriodData = UserCalendarSettings.GetMonthlyDataFromDate(statusDateCurr)
                End If
                ' If either status date lies outside every period of the chosen kind, no data is
                ' produced.
                If currPeriodData Is Nothing OrElse priorPeriodData Is Nothing Then
                    Me.Data = Nothing
                    Return
                End If

                ' Example, monthly calendar with the prior status in January and the current
                ' status in February: the prior file's unfinished tasks finishing after January's
                ' end and up to February's end are the ones expected this period. When no such
                ' task exists, GetProjected returns Nothing and the report gets no data.
                Dim projected As List(Of ProjectedTaskData) = GetProjected(priorPeriodData.Finish, currPeriodData.Finish)
                If projected Is Nothing Then
                    Me.Data = Nothing
                    Return
                End If

                Dim allTasksFiltered As New List(Of ReportTaskData)
                If excludeExclusions Then
                    ' Filter out tasks that are marked with the exclude tag.
                    For Each t As ReportTaskData In allTasks
                        ' An exclusion on the current task keeps it out of the current list and
                        ' also drops its UID from the projection, so it counts as neither a hit
                        ' nor a miss.
                        If t.ExcludeFieldValue.Contains(Me.ExclusionTag) Then
                            ' Exclude requested. Remove the prior task from the projected list.
                            Dim p As ProjectedTaskData = projected.FirstOrDefault(Function(pt) pt.UID = t.UID)
                            If p IsNot Nothing Then
                                projected.Remove(p)
                            End If
                        Else
                            allTasksFiltered.Add(t)
                        End If
                    Next
                Else
                    ' leave the list as is
                    allTasksFiltered = allTasks
                End If

                ' Get the current ReportTaskData for the tasks projected for this period.
                Dim projectedCurrent As List(Of ReportTaskData) = allTasksFiltered.Where(Function(at As ReportTaskData)
                                                                                             Return projected.Any(Function(p) at.UID = p.UID)
                                                                                         End Function).ToList()
                ' Data must exist before the helpers run, because each one writes its own part
                ' into it. projectedCurrent holds only the projected tasks still present in the
                ' filtered current list. A projected task missing there therefore counts as a miss
                ' in SetTrendData and gets a placeholder row in SetCurrentDetailData.
                Me.Data = New CeiData
                Call SetTrendData(allTasksFiltered, projected, projectedCurrent)
                Call SetCurrentDetailData(projected, projectedCurrent)
                Call SetNextDetailData(allTasksFiltered)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Chooses the monthly or the weekly check; any setting other than monthly goes through the
        ''' weekly check. A missing calendar fails before either check runs, since both read its
        ''' period lists.
        ''' </summary>
        Private Function ValidatePriorPeriod(currStatus As Date, priorStatus As Date) As ValidationResult
            If Me.UserCalendarSettings Is Nothing Then
                Return New ValidationResult With {
                    .IsValid = False,
                    .Message = $"The calendar does not exist or is not loaded. " &
                               $"This report requires a valid calendar to run. " &
                               $"Please check your calendar on the Report Settings tab."
                }
            ElseIf Me.UseMonthlyTrend Then
                Return ValidatePriorMonthPeriod(currStatus, priorStatus)
            Else
                Return ValidatePriorWeekPeriod(currStatus, priorStatus)
            End If
        End Function

        Private Function ValidatePriorMonthPeriod(currStatus As Date, priorStatus As Date) As ValidationResult
            Dim result As ValidationResult = ValidationResult.Success
            Dim periodList As List(Of CalendarMgmtViewModel.CalendarDataMonthly) = Me.UserCalendarSettings.CalendarMonthly
            ' Each status date is matched to the first period whose start and finish days contain
            ' it, inclusive at both ends. Overlapping periods resolve to the earlier entry in the
            ' list.
            Dim priorPeriod As CalendarMgmtViewModel.CalendarDataMonthly =
                periodList.FirstOrDefault(Function(c) c.Start.Date <= priorStatus.Date AndAlso c.Finish.Date >= priorStatus.Date)
            Dim currentPeriod As CalendarMgmtViewModel.CalendarDataMonthly =
                periodList.FirstOrDefault(Function(c) c.Start.Date <= currStatus.Date AndAlso c.Finish.Date >= currStatus.Date)

            If priorPeriod Is Nothing OrElse currentPeriod Is Nothing Then
                If priorPeriod Is Nothing AndAlso currentPeriod Is Nothing Then
                    Return ValidationResult.Failure($"The user calendar does not have periods defined for both the " &
                                                    $"Prior File status date of '{priorStatus:d}' and the active " &
                                                    $"schedule's status date of '{currStatus:d}'.")
                ElseIf priorPeriod Is Nothing Then
                    Return ValidationResult.Failure($"The user calendar does not have a period defined for the " &
                                                    $"Prior File's status date of '{priorStatus:d}'.")
                Else
                    Return ValidationResult.Failure($"The user calendar does not have a period defined for the " &
                                                    $"active schedule's status date of '{currStatus:d}'.")
                End If
            End If

            ' Both periods are recorded before the order checks, so they stay set even when a
            ' failure follows. Monthly periods are stored as their YYYYMM value.
            Me.ReportPeriod = currentPeriod.YYYYMM
            Me.PriorReportPeriod = priorPeriod.YYYYMM
            ' A prior period later than the current one fails outright. The same period, or a gap
            ' of more than one month, only warns, and answering No turns the warning into a
            ' failure with an empty message.
            If priorPeriod.YYYYMM > currentPeriod.YYYYMM Then
                result = ValidationResult.Failure($"The Prior File's status date cannot be in a period that is greater than " &
                                                  $"the active schedule's status date. Please check that you selected the " &
                                                  $"correct Prior File and the calendar you defined in the Report Settings.")
            ElseIf priorPeriod.YYYYMM = currentPeriod.YYYYMM Then
                result = ValidationResult.Warning($"The calendar defines the Prior File's status date and the active " &
                                                  $"schedule's status date as being in the same period of {priorPeriod.YYYYMM}. " &
                                                  $"Do you want to continue generating the {Me.Name} report?")
                Dim r As MessageBoxResult = result.WarnUserAndGetResult(Me.ViewWindow, $"{Me.Name} Report")
                If r = MessageBoxResult.No Then
                    result = ValidationResult.Failure("")
                End If
            ElseIf ((currentPeriod.YYYYMM \ 100) * 12 + (currentPeriod.YYYYMM Mod 100)) -
                   ((priorPeriod.YYYYMM \ 100) * 12 + (priorPeriod.YYYYMM Mod 100)) > 1 Then
                ' Reached when the month gap exceeds one. Periods are turned into month counts
                ' (year × 12 + month) so that year ends subtract correctly. For example, 202401
                ' against 202311 gives 24289 − 24287 = 2 and warns. 202401 against 202312 gives 1
                ' and passes, where plain subtraction would give 89.
                result = ValidationResult.Warning($"The Prior File's status date indicates that it is more than one period in the past in comparison " &
                                                   $"to the active schedule's status date. You may have selected the wrong Prior File. " &
                                                   $"Do you want to continue generating the {Me.Name} report?")
                Dim r As MessageBoxResult = result.WarnUserAndGetResult(Me.ViewWindow, $"{Me.Name} Report")
                If r = MessageBoxResult.No Then
                    result = ValidationResult.Failure("")
                End If
            End If

            Return result
        End Function

        Private Function ValidatePriorWeekPeriod(currStatus As Date, priorStatus As Date) As ValidationResult
            Dim result As ValidationResult = ValidationResult.Success
            Dim periodList As List(Of CalendarMgmtViewModel.CalendarDataWeekly) = Me.UserCalendarSettings.CalendarWeekly
            ' Uses the same day-containment lookup as the monthly check, but against the weekly
            ' entries.
            Dim priorPeriod As CalendarMgmtViewModel.CalendarDataWeekly =
                periodList.FirstOrDefault(Function(c) c.Start.Date <= priorStatus.Date AndAlso c.Finish.Date >= priorStatus.Date)
            Dim currentPeriod As CalendarMgmtViewModel.CalendarDataWeekly =
                periodList.FirstOrDefault(Function(c) c.Start.Date <= currStatus.Date AndAlso c.Finish.Date >= currStatus.Date)

            If priorPeriod Is Nothing OrElse currentPeriod Is Nothing Then
                If priorPeriod Is Nothing AndAlso currentPeriod Is Nothing Then
                    Return ValidationResult.Failure($"The user calendar does not have weeks defined for " &
                                                    $"both the Prior File status date of '{priorStatus:d}' " &
                                                    $"and the active schedule's status date of '{currStatus:d}'.")
                ElseIf priorPeriod Is Nothing Then
                    Return ValidationResult.Failure($"The user calendar does not have a week defined for " &
                                                    $"the Prior File's status date of '{priorStatus:d}'.")
                Else
                    Return ValidationResult.Failure($"The user calendar does not have a week defined for " &
                                                    $"the active schedule's status date of '{currStatus:d}'.")
                End If
            End If

            ' Weekly periods are stored as text such as 202403-W2 (YYYYMM, then -W, then the week
            ' number). SetTrendData and SetNextWeeklyDetail parse this exact layout back apart.
            Me.ReportPeriod = $"{currentPeriod.YYYYMM.ToString}-W{currentPeriod.Week.ToString}"
            Me.PriorReportPeriod = $"{priorPeriod.YYYYMM.ToString}-W{priorPeriod.Week.ToString}"

            ' Weeks are compared by their position in the calendar list, which treats list order
            ' as time order.
            Dim currentPeriodPos As Integer = periodList.IndexOf(currentPeriod)
            Dim priorPeriodPos As Integer = periodList.IndexOf(priorPeriod)
            If priorPeriodPos = -1 OrElse currentPeriodPos = -1 Then
                Return ValidationResult.Failure($"Could not determine the position of the weekly periods in the calendar.")
            End If

            ' Same week warns, a gap of more than one position warns, and a later prior week
            ' fails. Exactly one position back passes. For example, prior at index 4 with current
            ' at 6 warns, while prior at 5 passes silently.
            If priorPeriodPos = currentPeriodPos Then
                ' We're in the same week.
                result = ValidationResult.Warning($"The Prior File and the current schedule are in the same week: " &
                                                  $"{priorPeriod.YYYYMM}-W{priorPeriod.Week}. " &
                                                  $"Do you want to continue generating the {Me.Name} report?")
                Dim r As MessageBoxResult = result.WarnUserAndGetResult(Me.ViewWindow, $"{Me.Name} Report")
                If r = MessageBoxResult.No Then
                    Return ValidationResult.Failure("")
                Else
                    Return result
                End If
            ElseIf priorPeriodPos < currentPeriodPos - 1 Then
                result = ValidationResult.Warning($"The Prior File is more than one week behind the active schedule. " &
                                                   $"You may have selected the wrong prior file. " &
                                                   $"Do you want to continue generating the {Me.Name} report?")
                Dim r As MessageBoxResult = result.WarnUserAndGetResult(Me.ViewWindow, $"{Me.Name} Report")
                If r = MessageBoxResult.No Then
                    Return ValidationResult.Failure("")
                Else
                    Return result
                End If
            ElseIf priorPeriodPos > currentPeriodPos Then
                Return ValidationResult.Failure($"The Prior File's status date cannot be in a period that is greater than " &
                                                $"the active schedule's status date. Please check that you selected the " &
                                                $"correct Prior File and the calendar you defined in the Report Settings.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Builds Data.Trend in order: earlier saved periods, then the current period, then
        ''' forecast periods. It can also save the current period to disk and record it in the trend
        ''' settings file.
        ''' </summary>
        Private Sub SetTrendData(allTasks As List(Of ReportTaskData), projected As List(Of ProjectedTaskData),
                                 projectedCurrent As List(Of ReportTaskData))
            ' Latest finish across all current tasks. Monthly forecast periods, and weekly ones in
            ' later months, that start on or after this date are left off. Max needs at least one
            ' task in allTasks.
            Dim currFinishDate As Date = allTasks.Max(Function(t) t.Finish)
            ' A hit is a projected task, still in the current schedule, that now has an actual
            ' finish. The finish date is not compared, so a late finish still counts as a hit.
            Dim finishedTasks As List(Of ReportTaskData) = projectedCurrent.Where(Function(p) p.ActualFinish.HasValue).ToList
            ' Early finishers are hits whose actual finish day is on or before the finish the
            ' prior file planned for them.
            Dim earlyFinishTasks As List(Of ReportTaskData) = projectedCurrent.Where(Function(pcurr)
                                                                                         Dim proj As Date? = projected.Where(Function(p) p.UID = pcurr.UID).FirstOrDefault()?.Finish
                                                                                         If pcurr.ActualFinish.HasValue AndAlso proj.HasValue Then
                                                                                             Return pcurr.ActualFinish.Value.Date <= proj.Value.Date
                                                                                         Else
                                                                                             Return False
                                                                                         End If
                                                                                     End Function).ToList()
            ' Miss counts every projected task without an actual finish, including ones missing
            ' from the current schedule. Example: 8 projected and 6 finished gives Hit 6, Miss 2
            ' and Index 0.75. When nothing is projected, Index is 0 instead of a division by zero.
            Dim currPeriodTrend As New CeiTrendData(ReportPeriod) With {
                .Count = projected.Count,
                .Hit = finishedTasks.Count,
                .Miss = projected.Count - finishedTasks.Count,
                .Forecast = Nothing,
                .EarlyFinishCount = earlyFinishTasks.Count,
                .Index = If(.Count = 0, 0, CSng(.Hit) / .Count.Value),
                .PriorStatusDate = DirectCast(Me.PriorProject.StatusDate, Date?),
                .CurrentStatusDate = DirectCast(Me.ThisProject.StatusDate, Date?),
                .Selected = True
            }
            Dim currPeriodTrendFullFilename As String
            Me.Data.Trend = New List(Of CeiTrendData)
            ' Save the current file's trend result.
            currPeriodTrendFullFilename = ""
            ' Monthly files go straight into the CEI trend folder and weekly ones into its Weekly
            ' subfolder, each named after ReportPeriod. A rerun for the same period therefore
            ' writes the same file name.
            If SaveTrendData Then
                If UseMonthlyTrend Then
                    currPeriodTrendFullFilename = Path.Combine(CStr(TrendDataViewModel.TrendDataCeiFolderDir), $"{ReportPeriod}.xml")
                Else
                    currPeriodTrendFullFilename = Path.Combine(CStr(TrendDataViewModel.TrendDataCeiFolderDir), "Weekly", $"{ReportPeriod}.xml")
                End If
                currPeriodTrend.Save(New System.IO.FileInfo(currPeriodTrendFullFilename))
            End If

            ' Set previous data, if the user selected any trend data files to be shown.
            Dim showPriorData As Boolean = False
            Dim trendDataSettings As New TrendDataSettings
            ' The settings file lists earlier trend files and which of them the user selected.
            ' Without it, or with nothing selected, only the current and forecast periods appear.
            Dim trendDataSettingsFilename As String = Path.Combine(CStr(TrendDataViewModel.TrendDataRootFolder), $"{TrendDataViewModel.CeiFolderName} Trend Settings.xml")
            Dim trendDataSettingsFile As New System.IO.FileInfo(trendDataSettingsFilename)
            If File.Exists(trendDataSettingsFilename) Then
                trendDataSettings = DirectCast(trendDataSettings.Read(trendDataSettingsFile), TrendDataSettings)
                If trendDataSettings IsNot Nothing AndAlso trendDataSettings.TrendDataList IsNot Nothing AndAlso trendDataSettings.TrendDataList.Count > 0 Then
                    ' Check to make sure at least one period has been selected to be shown.
                    If trendDataSettings.TrendDataList.Any(Function(t) t.Selected) Then
                        showPriorData = True
                    End If
                End If
            End If

            ' Save the current file's trend result in the trend data settings.
            If SaveTrendData Then
                ' The current period is recorded only after showPriorData is decided, and the loop
                ' below takes only files whose SortKey is below ReportPeriodSortKey. When no
                ' settings file existed, this saves a new one starting from an empty
                ' TrendDataSettings.
                trendDataSettings.SetPeriodSelectionDefault(Me.ReportPeriod, currPeriodTrendFullFilename)
                trendDataSettings.Save(trendDataSettingsFile)
            End If

            If showPriorData = True Then
                Dim td As CeiTrendData
                For Each tf As TrendData In trendDataSettings.TrendDataList.OrderBy(Function(t) t.SortKey)
                    If tf.Selected Then
                        ' Make sure the selected file exists and is older than the current file, then add it to the report.
                        If File.Exists(tf.FullFileName) AndAlso tf.SortKey < Me.ReportPeriodSortKey Then
                            ' Skips files of the other granularity. With a monthly report, periods
                            ' containing -W are weekly and are skipped; with a weekly report,
                            ' periods without -W are skipped.
                            If UseMonthlyTrend = tf.Period.Contains("-W") Then
                                Continue For
                            End If
                            td = New CeiTrendData(tf.Period)
                            ' The object read from the file replaces the one just constructed, and
                            ' is appended in SortKey order so that prior rows come out oldest
                            ' first.
                            td = DirectCast(td.Read(New System.IO.FileInfo(tf.FullFileName)), CeiTrendData)
                            Me.Data.Trend.Add(td)
                        End If
                    End If
                Next
            End If
            ' Add the current (most recent) period to the data.
            Me.Data.Trend.Add(currPeriodTrend)

            ' Add forecast trends for the periods beyond the current period.
            If UseMonthlyTrend Then
                ' Forecast rows follow the current period. Count, Hit, Miss and early finishes
                ' stay empty, and Forecast holds how many current tasks finish inside that period
                ' by day, whether or not they are already complete.
                Dim monthCal As List(Of CalendarMgmtViewModel.CalendarDataMonthly) = Me.UserCalendarSettings.CalendarMonthly
                For Each calentry As CalendarMgmtViewModel.CalendarDataMonthly In
                        monthCal.Where(Function(c) c.YYYYMM > CLng(Me.ReportPeriod) And c.Start < currFinishDate)
                    Dim tlist As List(Of ReportTaskData) = allTasks.Where(Function(t) t.Finish.Date >= calentry.Start.Date AndAlso t.Finish.Date <= calentry.Finish.Date).ToList()
                    currPeriodTrend = New CeiTrendData(calentry.ReportPeriod) With {
                        .Count = Nothing,
                        .Hit = Nothing,
                        .Miss = Nothing,
                        .Forecast = tlist.Count,
                        .EarlyFinishCount = Nothing
                    }
                    Me.Data.Trend.Add(currPeriodTrend)
                Next
            ElseIf UseWeeklyTrend Then
                Dim weekCal As List(Of CalendarMgmtViewModel.CalendarDataWeekly) = Me.UserCalendarSettings.CalendarWeekly
                Dim reportPeriodYearMonth As Long
                Dim reportPeriodWeek As Long
                ' ReportPeriod is expected in the form YYYYMM-W<week>. The first six characters
                ' give the year-month and the digits after W give the week, so 202403-W2 yields
                ' 202403 and 2; any other layout throws.
                If Long.TryParse(Me.ReportPeriod.Substring(0, 6), reportPeriodYearMonth) = False Then
                    Throw New Exception("Invalid report period value detected while setting the CEI trend data.")
                End If
                If Me.ReportPeriod.IndexOf("W") = -1 Then
                    Throw New Exception("Invalid report period value detected while setting the CEI trend data.")
                End If
                If Long.TryParse(Me.ReportPeriod.Substring(Me.ReportPeriod.IndexOf("W") + 1), reportPeriodWeek) = False Then
                    Throw New Exception("Invalid report period value detected while setting the CEI trend data.")
                End If
                For Each calentry As CalendarMgmtViewModel.CalendarDataWeekly In
                        weekCal.Where(Function(c) (c.YYYYMM = reportPeriodYearMonth AndAlso c.Week > reportPeriodWeek) OrElse
                                                  (c.YYYYMM > reportPeriodYearMonth AndAlso c.Start < currFinishDate))
                    ' Forecast weeks are the later weeks of the same month, with no finish-date
                    ' limit, plus weeks of later months that start before the latest task finish.
                    Dim tlist As List(Of ReportTaskData) = allTasks.Where(Function(t) t.Finish.Date >= calentry.Start.Date AndAlso t.Finish.Date <= calentry.Finish.Date).ToList()
                    currPeriodTrend = New CeiTrendData(calentry.ReportPeriod) With {
                        .Count = Nothing,
                        .Hit = Nothing,
                        .Miss = Nothing,
                        .Forecast = tlist.Count,
                        .EarlyFinishCount = Nothing
                    }
                    Me.Data.Trend.Add(currPeriodTrend)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Writes one row per projected task, in projection order, pairing the prior file's planned
        ''' start and finish with the task's current values.
        ''' </summary>
        Private Sub SetCurrentDetailData(projected As List(Of ProjectedTaskData), projectedCurrent As List(Of ReportTaskData))
            Me.Data.CurrDetail = New List(Of CeiDetailData)

            Dim detail As CeiDetailData
            Dim currTaskData As ReportTaskData
            ' The chosen custom fields are sorted once by CustomSortID, so every row's extra
            ' values follow the same column order. It is Nothing when custom columns are off.
            Dim additionalProjFieldData As List(Of ProjFieldData) = If(IncludeCustomCols, Me.RightCustomCols.OrderBy(Function(t) t.CustomSortID).ToList(), Nothing)
            For Each p As ProjectedTaskData In projected
                currTaskData = projectedCurrent.Where(Function(c) c.UID = p.UID).FirstOrDefault()
                If currTaskData Is Nothing Then
                    ' A projected task absent from the filtered current list gets a placeholder
                    ' row with ID -1 and no current dates, so the prior plan stays visible.
                    detail = New CeiDetailData With {
                        .UID = p.UID,
                        .ID = -1,
                        .Name = "Task not found in current schedule.",
                        .Start = Nothing,
                        .Finish = Nothing,
                        .ActualStart = Nothing,
                        .ActualFinish = Nothing,
                        .PriorFileStart = p.Start,
                        .PriorFileFinish = p.Finish
                    }
                Else
                    detail = New CeiDetailData With {
                            .UID = currTaskData.UID,
                            .ID = currTaskData.ID,
                            .Name = currTaskData.Name,
                            .Start = currTaskData.Start,
                            .Finish = currTaskData.Finish,
                            .ActualStart = currTaskData.ActualStart,
                            .ActualFinish = currTaskData.ActualFinish,
                            .PriorFileStart = p.Start,
                            .PriorFileFinish = p.Finish
                        }
                End If
                If IncludeCustomCols Then
                    ' Custom values come from the active schedule through ThisProject, in the
                    ' sorted field order.
                    detail.SetAdditionalProperties(Me.ThisProject, additionalProjFieldData)
                End If
                Me.Data.CurrDetail.Add(detail)
            Next
        End Sub

        ''' <summary>
        ''' Fills Data.NextDetail with tasks finishing in the period after the current one. When
        ''' custom columns are chosen, it then attaches their values from the active schedule.
        ''' </summary>
        Private Sub SetNextDetailData(allTasks As List(Of ReportTaskData))
            ' Get the next report period data and set it as the NextDetail Property.
            If Me.UseMonthlyTrend Then
                Call SetNextMonthlyDetail(allTasks)
            Else
                Call SetNextWeeklyDetail(allTasks)
            End If

            Dim msp_Tasks As Microsoft.Office.Interop.MSProject.Tasks
            Dim msp_Task As Microsoft.Office.Interop.MSProject.Task
            ' NextDetail is Nothing when the current period is the calendar's last, and the custom
            ' step is skipped in that case.
            If Me.IncludeCustomCols AndAlso Me.RightCustomCols IsNot Nothing AndAlso Me.RightCustomCols.Count > 0 AndAlso Me.Data.NextDetail IsNot Nothing Then
                msp_Tasks = Me.ThisProject.Tasks
                Dim additionalProjFieldData As List(Of ProjFieldData) = Me.RightCustomCols.OrderBy(Function(t) t.CustomSortID).ToList()
                For Each nextDetail As ReportTaskData In Me.Data.NextDetail
                    ' Each next-period task is looked up in the active schedule by its unique ID
                    ' to read the chosen field values.
                    msp_Task = msp_Tasks.UniqueID(nextDetail.UID)
                    nextDetail.SetCustomColumnData(msp_Task, additionalProjFieldData)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Locates the current week from ReportPeriod, takes the next entry in the calendar list,
        ''' and collects the tasks whose finish day falls inside it. The last week of the calendar,
        ''' or a ReportPeriod with no matching week, leaves NextDetail as Nothing.
        ''' </summary>
        Private Sub SetNextWeeklyDetail(allTasks As List(Of ReportTaskData))
            Dim weekCal As List(Of CalendarMgmtViewModel.CalendarDataWeekly) = Me.UserCalendarSettings.CalendarWeekly
            Dim reportPeriodYearMonth As Long
            Dim reportPeriodWeek As Long
            If Long.TryParse(Me.ReportPeriod.Substring(0, 6), reportPeriodYearMonth) = False Then
                Throw New Exception("Invalid report period value detected while setting the CEI trend data.")
            End If
            If Me.ReportPeriod.IndexOf("W") = -1 Then
                Throw New Exception("Invalid report period value detected while setting the CEI trend data.")
            End If
            If Long.TryParse(Me.ReportPeriod.Substring(Me.ReportPeriod.IndexOf("W") + 1), reportPeriodWeek) = False Then
                Throw New Exception("Invalid report period value detected while setting the CEI trend data.")
            End If

            Dim currPeriodData As CalendarMgmtViewModel.CalendarDataWeekly =
                weekCal.Where(Function(c) c.YYYYMM = reportPeriodYearMonth AndAlso c.Week = reportPeriodWeek).FirstOrDefault
            Dim currPeriodDataIndex As Integer = weekCal.IndexOf(currPeriodData)

            If currPeriodData Is Nothing Then
                Me.Data.NextDetail = Nothing
                Return
            Else
                If currPeriodDataIndex = weekCal.Count - 1 Then
                    Me.Data.NextDetail = Nothing
                    Return
                End If
            End If
            Dim nextPeriodData As CalendarMgmtViewModel.CalendarDataWeekly = weekCal(weekCal.IndexOf(currPeriodData) + 1)
            Dim nextReportData As List(Of ReportTaskData) = allTasks.Where(Function(t) t.Finish.Date >= nextPeriodData.Start.Date AndAlso
                                                                                        t.Finish.Date <= nextPeriodData.Finish.Date).ToList()

            For Each t As ReportTaskData In nextReportData
                ' Only the weekly path computes Impact, using the minimum and maximum from the
                ' reports settings; the monthly path does not call SetImpact.
                t.SetImpact(Me.ThisProject, CUInt(Me.ReportsSettings.TaskImpactMin), CUInt(Me.ReportsSettings.TaskImpactMax))
            Next

            Me.Data.NextDetail = nextReportData

        End Sub

        ''' <summary>
        ''' Monthly counterpart of SetNextWeeklyDetail. The current month is found by converting
        ''' ReportPeriod to a number and comparing it with YYYYMM, and the following list entry
        ''' supplies the next month's day range.
        ''' </summary>
        Private Sub SetNextMonthlyDetail(allTasks As List(Of ReportTaskData))
            Dim monthCal As List(Of CalendarMgmtViewModel.CalendarDataMonthly) = Me.UserCalendarSettings.CalendarMonthly

            Dim currPeriodData As CalendarMgmtViewModel.CalendarDataMonthly =
                monthCal.Where(Function(c) c.YYYYMM = CDbl(Me.ReportPeriod)).FirstOrDefault
            Dim currPeriodDataIndex As Integer = monthCal.IndexOf(currPeriodData)

            If currPeriodData Is Nothing Then
                Me.Data.NextDetail = Nothing
                Return
            Else
                If currPeriodDataIndex = monthCal.Count - 1 Then
                    Me.Data.NextDetail = Nothing
                    Return
                End If
            End If
            Dim nextPeriodData As CalendarMgmtViewModel.CalendarDataMonthly = monthCal(monthCal.IndexOf(currPeriodData) + 1)
            Dim nextReportData As List(Of ReportTaskData) = allTasks.Where(Function(t) t.Finish.Date >= nextPeriodData.Start.Date AndAlso
                                                                                        t.Finish.Date <= nextPeriodData.Finish.Date).ToList()

            Me.Data.NextDetail = nextReportData
        End Sub

        ''' <summary>
        ''' Returns the prior file's active, non-summary, unfinished tasks whose planned finish is
        ''' after projectedPeriodStart and on or before projectedPeriodFinish, as UID, start and
        ''' finish. SetReportData passes the prior period's finish and the current period's finish
        ''' here. It returns Nothing, not an empty list, when no task qualifies.
        ''' </summary>
        Private Function GetProjected(projectedPeriodStart As Date, projectedPeriodFinish As Date) As List(Of ProjectedTaskData)
            ' A task with any date in ActualFinish counts as finished and is left out. Null
            ' entries in the collection are skipped before any of their properties are read.
            Dim unfinishedPriorTasksToProject As List(Of Microsoft.Office.Interop.MSProject.Task) =
                (From task As Microsoft.Office.Interop.MSProject.Task In Me._priorTasks
                 Where task IsNot Nothing AndAlso
                      CBool(task.Active) = True AndAlso
                      CBool(Not task.Summary) AndAlso
                      Not IsDate(task.ActualFinish) AndAlso
                      task.Finish > projectedPeriodStart AndAlso
                      task.Finish <= projectedPeriodFinish
                 Select task).ToList()

            Dim projTasks As List(Of ProjectedTaskData) = Nothing
            If unfinishedPriorTasksToProject.Any = True Then
                projTasks = New List(Of ProjectedTaskData)
                For Each t As Microsoft.Office.Interop.MSProject.Task In unfinishedPriorTasksToProject
                    projTasks.Add(New ProjectedTaskData(t.UniqueID, CDate(t.Start), CDate(t.Finish)))
                Next

            End If
            Return projTasks

        End Function

        ''' <summary>
        ''' Writes Data into the report workbook. It finds the three data tables and two charts on
        ''' the report sheet, adjusts the custom columns, resizes each table to its data and pastes
        ''' it, sizes the threshold table to the trend rows, and then extends both charts.
        ''' </summary>
        Public Overrides Sub RunReport(reportWorkbook As Microsoft.Office.Interop.Excel.Workbook, reportProgress As Action(Of String, Boolean))
            Dim reportTables As List(Of Microsoft.Office.Interop.Excel.ListObject) = Nothing
            Dim reportCharts As List(Of Microsoft.Office.Interop.Excel.Chart) = Nothing
            Dim trendTable As Microsoft.Office.Interop.Excel.ListObject = Nothing
            Dim currentTable As Microsoft.Office.Interop.Excel.ListObject = Nothing
            Dim nextTable As Microsoft.Office.Interop.Excel.ListObject = Nothing
            Dim firstColumnRange As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim reportRange As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim reportSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Dim thresholdSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Dim thresholdTable As Microsoft.Office.Interop.Excel.ListObject = Nothing

            Try
                reportProgress.Invoke($"{Me.Name} - Gathering template sheets and ranges...", True)

                ' No data, or no trend rows, ends the run before the workbook is changed.
                If Me.Data Is Nothing OrElse Me.Data.Trend Is Nothing OrElse Me.Data.Trend.Count = 0 Then
                    Return
                End If

                reportSheet = Me.GetReportSheet(reportWorkbook)
                If reportSheet Is Nothing Then Return
                If ExcelHelper.SheetExists(reportWorkbook, SHEET_NAME_THRESHOLD) Then
                    thresholdSheet = reportWorkbook.Sheets(SHEET_NAME_THRESHOLD)
                End If

                Dim reportDataTables As New List(Of String) From {
                    TABLE_NAME_TREND,
                    TABLE_NAME_CURR,
                    TABLE_NAME_NEXT
                }
                Dim reportChartsNames As New List(Of String) From {
                    CHART_NAME_CEI,
                    CHART_NAME_COMPL
                }
                reportTables = Me.GetReportTables(reportSheet, reportDataTables)
                reportCharts = Me.GetReportCharts(reportSheet, reportChartsNames)
                If reportTables IsNot Nothing Then
                    ' Positions follow reportDataTables: trend, then current, then next.
                    trendTable = reportTables(0)
                    currentTable = reportTables(1)
                    nextTable = reportTables(2)
                End If

                Try
                    ' A missing threshold sheet leaves thresholdSheet as Nothing, so this line
                    ' throws and, like a missing table, ends with thresholdTable as Nothing. The
                    ' later threshold steps check for that.
                    thresholdTable = thresholdSheet.ListObjects(TABLE_NAME_THRESHOLD)
                Catch
                    thresholdTable = Nothing
                End Try

                ' Each mapping pairs a data property with a 1-based column of the matching table.
                Dim trendColMapping As New List(Of ReportColumnMapping) From {
                    New ReportColumnMapping("ReportPeriodDisplay", 1),
                    New ReportColumnMapping("Count", 2),
                    New ReportColumnMapping("Hit", 3),
                    New ReportColumnMapping("Miss", 4),
                    New ReportColumnMapping("Index", 5),
                    New ReportColumnMapping("Forecast", 6),
                    New ReportColumnMapping("EarlyFinishCount", 7)
                }

                Dim currColMapping As New List(Of ReportColumnMapping) From {
                    New ReportColumnMapping("UID", 1),
                    New ReportColumnMapping("ID", 2),
                    New ReportColumnMapping("Name", 3),
                    New ReportColumnMapping("Start", 4),
                    New ReportColumnMapping("Finish", 5),
                    New ReportColumnMapping("PriorFileStart", 6),
                    New ReportColumnMapping("PriorFileFinish", 7),
                    New ReportColumnMapping("ActualStart", 8),
                    New ReportColumnMapping("ActualFinish", 9)
                }

                Dim nextColMapping As New List(Of ReportColumnMapping) From {
                    New ReportColumnMapping("UID", 1),
                    New ReportColumnMapping("ID", 2),
                    New ReportColumnMapping("Name", 3),
                    New ReportColumnMapping("DurationDisplay", 4),
                    New ReportColumnMapping("Start", 5),
                    New ReportColumnMapping("Finish", 6),
                    New ReportColumnMapping("TotalSlackDisplay", 7),
                    New ReportColumnMapping("Impact", 8),
                    New ReportColumnMapping("ActualStart", 9)
                    }

                ' Each detail table is treated as ending in two custom columns, with the custom
                ' mapping starting at column 10. One chosen field deletes one of those columns,
                ' two keep both, and more insert extra sheet columns; without custom columns both
                ' are deleted.
                If Me.IncludeCustomCols AndAlso Me.RightCustomCols IsNot Nothing AndAlso Me.RightCustomCols.Count > 0 Then
                    currColMapping.Add(New ReportColumnMapping("CustomValues", CUST_COL_INDEX_IN_TABLE))
                    nextColMapping.Add(New ReportColumnMapping("CustomValues", CUST_COL_INDEX_IN_TABLE))
                    Dim customColCount As Long = Me.RightCustomCols.Count
                    If customColCount = 1 Then
                        ' On the 'Current' worksheet, ensure the unused hidden 'custom' column is deleted.
                        currentTable.ListColumns(currentTable.ListColumns.Count).Range.EntireColumn.Delete()
                        ' On the 'Next' worksheet, ensure the unused hidden 'custom' column is deleted.
                        nextTable.ListColumns(nextTable.ListColumns.Count).Range.EntireColumn.Delete()
                    ElseIf customColCount <> 2 Then
                        ' On the 'Current' table, move the custom cols all the way to the right, over the XML "Custom" cols.
                        Dim currTableRightCustomCol As Long = nextTable.Range.Column - 1
                        ' Inserts customColCount − 2 entire columns, starting at the column just
                        ' left of the Next table, and shifts that column and everything to its
                        ' right. For 5 chosen fields the range spans 3 columns: the start column
                        ' plus 5 − 3 = 2 more.
                        Dim currTableRightColIncrement As Long = customColCount - 3
                        With reportSheet
                            firstColumnRange = .Range(.Cells(1, currTableRightCustomCol),
                                        .Cells(1, currTableRightCustomCol + currTableRightColIncrement)).EntireColumn
                        End With
                        firstColumnRange.Insert(XlInsertShiftDirection.xlShiftToRight)
                    End If
                Else
                    ' Delete the "Custom" columns in both the current and next tables' worksheets since they were not needed.
                    currentTable.ListColumns(currentTable.ListColumns.Count).Range.EntireColumn.Delete()
                    ' Called twice per table: each call removes whatever is currently the last
                    ' column, so both trailing columns go.
                    currentTable.ListColumns(currentTable.ListColumns.Count).Range.EntireColumn.Delete()
                    nextTable.ListColumns(nextTable.ListColumns.Count).Range.EntireColumn.Delete()
                    nextTable.ListColumns(nextTable.ListColumns.Count).Range.EntireColumn.Delete()
                End If

                reportProgress.Invoke($"{Me.Name} - Inserting report data...", True)

                ' Built in the same order as reportTables, so index i pairs each array with its
                ' table.
                Dim allDataArrays As New List(Of Object(,)) From {
                    ExcelHelper.ConvertListToArray(Me.Data.Trend, trendColMapping), ''Trend
                    ExcelHelper.ConvertListToArray(Me.Data.CurrDetail, currColMapping), ''Curr
                    ExcelHelper.ConvertListToArray(Me.Data.NextDetail, nextColMapping) ''Next
                }

                Dim lCnt As Long
                Dim currentTableLastRow As Long
                Dim i As Integer
                For i = 0 To reportTables.Count - 1
                    If allDataArrays(i) IsNot Nothing AndAlso reportTables(i) IsNot Nothing Then
                        With reportSheet
                            ' The target range starts at the table's header row and covers one row
                            ' per data row below it and one column per array column. Example: a
                            ' 12-row, 7-column array for a table whose header sits at row 5,
                            ' column 2 gives rows 5 to 17 and columns 2 to 8.
                            reportRange = .Range(.Cells(reportTables(i).Range.Row, reportTables(i).Range.Column),
                                             .Cells(reportTables(i).Range.Row + allDataArrays(i).GetLength(0), reportTables(i).Range.Column + allDataArrays(i).GetLength(1) - 1))
                        End With
                        reportTables(i).Resize(reportRange)
                        Call PopulateTableData(reportTables(i), allDataArrays(i), reportSheet, reportRange)

                        ' The trend table at index 0 also drives the threshold table and the chart
                        ' row limits; currentTableLastRow holds the trend table's last row.
                        If i = 0 Then
                            currentTableLastRow = reportRange.Row + reportRange.Rows.Count - 1
                            ' lCnt is the row that End(xlUp) reaches from sheet column 5 of that
                            ' last row. It sets how many threshold rows are written and where the
                            ' CEI chart series stop.
                            lCnt = reportSheet.Cells(currentTableLastRow, 5).End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row
                            If thresholdSheet IsNot Nothing AndAlso thresholdTable IsNot Nothing Then
                                ' Add threshold table
                                Dim tableAdjust As Long = lCnt - reportRange.Row
                                ' tableAdjust counts the rows between the trend header and lCnt,
                                ' so the threshold table gets that many data rows under its own
                                ' header.
                                With thresholdSheet
                                    reportRange = .Range(.Cells(thresholdTable.Range.Row, thresholdTable.Range.Column),
                                    .Cells(thresholdTable.Range.Row + tableAdjust, thresholdTable.Range.Column + thresholdTable.Range.Columns.Count - 1))
                                End With
                                thresholdTable.Resize(reportRange)
                                Dim thresholdArray As Object(,) = GetThresholdArray(CInt(tableAdjust))
                                Call PopulateTableData(thresholdTable, thresholdArray, thresholdSheet, reportRange)
                            End If
                        ElseIf i > 0 And Me.IncludeCustomCols = True Then
                            ' Make sure column headers are populated.
                            ExcelHelper.PopulateCustomHeaders(reportTables(i), Me.RightCustomCols.ToList(), CUST_COL_INDEX_IN_TABLE)
                        End If
                    End If
                Next

                ' The completion chart (the second chart name) runs to the trend table's last row,
                ' forecast periods included. The CEI chart below stops at lCnt and also takes
                ' columns 2 to 4 of the threshold sheet.
                ExcelHelper.ExtendChartSeriesToRow(reportSheet, reportCharts(1), currentTableLastRow, 0, Nothing, Nothing)

                If (thresholdSheet IsNot Nothing AndAlso thresholdTable IsNot Nothing) AndAlso (thresholdTable.DataBodyRange IsNot Nothing) Then
                    ' Set chart data range to include thresholds.
                    Dim thresholdTableFirstDataRow As Long = 0
                    thresholdTableFirstDataRow = thresholdTable.DataBodyRange.Rows.Count + 1
                    ExcelHelper.ExtendChartSeriesToRow(reportSheet, reportCharts(0), lCnt, thresholdTableFirstDataRow, thresholdSheet, New List(Of Integer) From {2, 3, 4})
                End If

                reportProgress.Invoke("", False)

            Catch ex As Exception
                Throw
            Finally
                ' Runs whether or not an error occurred, and releases every Excel COM object this
                ' method obtained that is not Nothing.
                If reportCharts IsNot Nothing Then
                    For Each rchart As Microsoft.Office.Interop.Excel.Chart In reportCharts
                        If rchart IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(rchart)
                        End If
                    Next
                End If
                If reportTables IsNot Nothing Then
                    For Each rtable As Microsoft.Office.Interop.Excel.ListObject In reportTables
                        If rtable IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(rtable)
                        End If
                    Next
                End If
                If trendTable IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(trendTable)
                End If
                If currentTable IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(currentTable)
                End If
                If nextTable IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(nextTable)
                End If
                If thresholdTable IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(thresholdTable)
                End If
                If firstColumnRange IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(firstColumnRange)
                End If
                If reportRange IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(reportRange)
                End If

                If reportSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
                If thresholdSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(thresholdSheet)

            End Try
        End Sub

        ''' <summary>
        ''' Produces rowCount rows of the three CeiTrendData thresholds (green, yellow, red), one
        ''' row for each row the threshold table covers. A rowCount of 0 gives an array with no
        ''' rows.
        ''' </summary>
        Public Shared Function GetThresholdArray(ByVal rowCount As Integer) As Object(,)
            Dim outputArray(rowCount - 1, 2) As Object
            For r As Integer = 0 To rowCount - 1
                outputArray(r, 0) = CeiTrendData.GreenThreshold
                outputArray(r, 1) = CeiTrendData.YellowThreshold
                outputArray(r, 2) = CeiTrendData.RedThreshold
            Next
            Return outputArray
        End Function

    End Class
End Namespace
