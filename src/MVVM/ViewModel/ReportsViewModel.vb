Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Windows.Threading
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.View

Namespace MVVM.ViewModel
''' <summary>
''' View model for the Schedule Reports window and its four pages (Include, Options, Settings and
''' Run). It creates the reports, keeps the report settings and the reports' options in the
''' profile's 6.xml, and runs ReportsModel on a worker thread.
''' </summary>
Public Class ReportsViewModel
    Inherits ObservableObject

    Private Const TEMPLATE_FILE_NAME As String = "Schedule Report Template.xlsx"

    Private _title As String = "Schedule Reports"
    Private _cancelTokenSource As CancellationTokenSource
    Private _viewClosingHandler As CancelEventHandler = Sub(sender, e) ViewWindowClosingCleanup()

    Private _includePage As ReportsViewIncludePage
    Private _optionsPage As ReportsViewOptionsPage
    Private _settingsPage As ReportsViewSettingsPage
    Private _runPage As ReportsViewRunPage

    ''' <summary>
    ''' The reports are built before the settings load, because loading copies the saved options
    ''' onto them. The pages are built last, since they bind to both.
    ''' </summary>
    Public Sub New(viewWindow As ReportsView)

        'set objects/properties from arguments
        Me.ViewWindow = viewWindow

        'set objects/properties from this ViewModel
        CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        ProjectApp = AddinModule.CurrentInstance.HostApplication
        ThisProject = ProjectApp.ActiveProject
        _cancelTokenSource = New CancellationTokenSource
        IsRunning = False

        ' The first seven follow the Reports enum, so ReportList(Reports.X) is report X. ReportsModel
        ' runs them in this order and holds the Dashboard back until the others have run.
        ReportList = New ObservableCollection(Of IReport) From {
            New BaselineAlignmentReport(ProjectApp, CurrentProfileName, viewWindow),
            New SlippedTasksReport(ProjectApp, CurrentProfileName, viewWindow),
            New TasksNeedingStatusReport(ProjectApp, CurrentProfileName, viewWindow),
            New LookAheadReport(ProjectApp, CurrentProfileName, viewWindow),
            New VariancesReport(ProjectApp, CurrentProfileName, viewWindow),
            New CeiReport(ProjectApp, CurrentProfileName, viewWindow),
            New MajorEventSummaryReport(ProjectApp, CurrentProfileName, viewWindow),
            New BeiReport(ProjectApp, CurrentProfileName, viewWindow),
            New DashboardReport(ProjectApp, CurrentProfileName, viewWindow)
        }

        LoadSettings()
        ' Turning Variances' IncludePrior off clears the prior file's availability; turning it on works it out again.
        AddHandler Variances.PropertyChanged, Sub(sender, e) If e.PropertyName = NameOf(VariancesReport.IncludePrior) AndAlso Variances.IncludePrior Then SetPriorFileAvailability()

        'set Relay Commands
        ShowPageCommand = New RelayCommand(AddressOf ShowPage)
        BrowseCommand = New RelayCommand(AddressOf Browse)
        TrendDataCommand = New RelayCommand(AddressOf ShowTrendData)
        AddIntervalCommand = New RelayCommand(AddressOf AddInterval)
        RemoveIntervalCommand = New RelayCommand(AddressOf RemoveInterval)
        MoveCustomColsCommand = New RelayCommand(AddressOf MoveCustomCols)
        RunCommand = New RelayCommand(AddressOf RunReports)
        CancelCommand = New RelayCommand(AddressOf CancelRun)

        _includePage = New ReportsViewIncludePage(Me)
        _optionsPage = New ReportsViewOptionsPage(Me)
        _settingsPage = New ReportsViewSettingsPage(Me)
        _runPage = New ReportsViewRunPage(Me)
        ShowPage("Include")

        AddHandler ViewWindow.Closing, _viewClosingHandler

    End Sub

    ''' <summary>
    ''' A run still in progress is cancelled; its settings were saved when it started. Otherwise the
    ''' settings are saved here.
    ''' </summary>
    Private Sub ViewWindowClosingCleanup()

        RemoveHandler ViewWindow.Closing, _viewClosingHandler

        If IsRunning Then
            CancelRun()
        Else
            SaveSettings()
        End If

    End Sub

    Public Property ViewWindow As ReportsView
    Public Property ProjectApp As Microsoft.Office.Interop.MSProject.Application
    Private Property ThisProject As Microsoft.Office.Interop.MSProject.Project
    Public Property CurrentProfileName As String

    Private ReadOnly Property SettingsFile As FileInfo
        Get
            ' For a profile named P, the file is AppDataBasePath\P\6.xml.
            Return New FileInfo(Path.Combine(Common.AppDataBasePath, CurrentProfileName, "6.xml"))
        End Get
    End Property

#Region " Reports "

    ''' <summary>
    ''' All nine reports, listed on the Include page.
    ''' </summary>
    Public Property ReportList As ObservableCollection(Of IReport)

    Public ReadOnly Property TasksNeedingStatus As TasksNeedingStatusReport
        Get
            Return DirectCast(ReportList(Reports.TasksNeedingStatus), TasksNeedingStatusReport)
        End Get
    End Property

    Public ReadOnly Property LookAhead As LookAheadReport
        Get
            Return DirectCast(ReportList(Reports.LookAhead), LookAheadReport)
        End Get
    End Property

    Public ReadOnly Property Variances As VariancesReport
        Get
            Return DirectCast(ReportList(Reports.Variances), VariancesReport)
        End Get
    End Property

    Public ReadOnly Property Cei As CeiReport
        Get
            Return DirectCast(ReportList(Reports.CurrentExecutionIndex), CeiReport)
        End Get
    End Property

    Public ReadOnly Property MajorEventSummary As MajorEventSummaryReport
        Get
            Return DirectCast(ReportList(Reports.MajorEventSummary), MajorEventSummaryReport)
        End Get
    End Property

#End Region

#Region " Settings "

    Public Property Settings As ReportsSettings

    Public Property ReportSaveLocation As String
        Get
            Return Settings.ReportSaveLocation
        End Get
        Set(value As String)
            Settings.ReportSaveLocation = value
            OnPropertyChanged(NameOf(ReportSaveLocation))
        End Set
    End Property

    Public Property PriorFileText As String
        Get
            Return Settings.PriorFileText
        End Get
        Set(value As String)
            Settings.PriorFileText = value
            SetPriorFileAvailability()
            OnPropertyChanged(NameOf(PriorFileText))
        End Set
    End Property

    Public Property UsePriorFile As Boolean
        Get
            Return Settings.UsePriorFile
        End Get
        Set(value As Boolean)
            Settings.UsePriorFile = value
            SetPriorFileAvailability()
            OnPropertyChanged(NameOf(UsePriorFile))
        End Set
    End Property

    Public Property TaskImpactMin As UInteger
        Get
            Return Settings.TaskImpactMin
        End Get
        Set(value As UInteger)
            Settings.TaskImpactMin = value
            OnPropertyChanged(NameOf(TaskImpactMin))
        End Set
    End Property

    Public Property TaskImpactMax As UInteger
        Get
            Return Settings.TaskImpactMax
        End Get
        Set(value As UInteger)
            Settings.TaskImpactMax = value
            OnPropertyChanged(NameOf(TaskImpactMax))
        End Set
    End Property

    Public Property TasksAtRishThreshold As UInteger
        Get
            Return Settings.TasksAtRishThreshold
        End Get
        Set(value As UInteger)
            Settings.TasksAtRishThreshold = value
            OnPropertyChanged(NameOf(TasksAtRishThreshold))
        End Set
    End Property

    Private _templateFileText As String
    ''' <summary>
    ''' The workbook ReportsModel copies for each run.
    ''' </summary>
    Public Property TemplateFileText As String
        Get
            Return _templateFileText
        End Get
        Set(value As String)
            _templateFileText = value
            OnPropertyChanged(NameOf(TemplateFileText))
        End Set
    End Property

    Private _useReportExclusions As Boolean
    ''' <summary>
    ''' When True, each report leaves out the tasks whose exclusion field holds its tag.
    ''' </summary>
    Public Property UseReportExclusions As Boolean
        Get
            Return _useReportExclusions
        End Get
        Set(value As Boolean)
            _useReportExclusions = value
            OnPropertyChanged(NameOf(UseReportExclusions))
        End Set
    End Property

    ''' <summary>
    ''' Tool tips of the Settings page thresholds, bound as ToolTips[TaskImpact] and
    ''' ToolTips[TasksAtRisk].
    ''' </summary>
    Public ReadOnly Property ToolTips As New Dictionary(Of ReportsToolTipsIndex, String) From {
        {ReportsToolTipsIndex.TaskImpact, "A task's impact is rated from its total slack in days: below the minimum it is High, " &
                                          "from the minimum up to the maximum it is Medium, and at or above the maximum it is Low."},
        {ReportsToolTipsIndex.TasksAtRisk, "A task is at risk when its CAM % Complete differs from its % Complete " &
                                           "by more than this many percentage points."}
    }

    ''' <summary>
    ''' The Variances report may use the prior file only when one is set to be used.
    ''' </summary>
    Private Sub SetPriorFileAvailability()
        Variances.IsPriorFileAvailable = UsePriorFile AndAlso Not String.IsNullOrWhiteSpace(PriorFileText)
    End Sub

    ''' <summary>
    ''' The saved reports hold only their data members. Their values are copied onto the reports
    ''' built in the constructor, which keep what their constructors read from the schedule (names,
    ''' exclusion tags, the available fields). A missing or unreadable file gives the defaults.
    ''' </summary>
    Private Sub LoadSettings()
        Dim saved As ReportsSettings = Nothing

        Try
            saved = DirectCast(New ReportsSettings().Read(SettingsFile), ReportsSettings)
        Catch ex As Exception
            Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The {0} utility was not able to load your previously saved settings. The default settings will be used.", _title),
                                                            _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error), ViewWindow)
        End Try

        If saved Is Nothing Then
            saved = New ReportsSettings With {
                .ReportSaveLocation = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                .TaskImpactMin = 5,
                .TaskImpactMax = 10,
                .TasksAtRishThreshold = 10,
                .UseReportExclusions = True
            }
        End If

        If saved.ReportList IsNot Nothing Then
            For Each savedReport As IReport In saved.ReportList
                If savedReport Is Nothing Then Continue For
                Dim report As IReport = ReportList.FirstOrDefault(Function(r) r.GetType() Is savedReport.GetType())
                If report IsNot Nothing Then CopyDataMembers(savedReport, report)
            Next
        End If

        Settings = saved
        TemplateFileText = If(String.IsNullOrWhiteSpace(saved.TemplateFileText), Path.Combine(Common.GetAssemblyDir(), TEMPLATE_FILE_NAME), saved.TemplateFileText)
        UseReportExclusions = saved.UseReportExclusions
        SetPriorFileAvailability()

        ' Saved custom columns still carry the display names of when they were saved, and saved
        ' intervals their old end dates.
        TasksNeedingStatus.RefreshCustomColumnDisplayNames()
        LookAhead.RefreshCustomColumnDisplayNames()
        Cei.RefreshCustomColumnDisplayNames()
        LookAhead.InitializeStaticProperties(ThisProject.StatusDate)
    End Sub

    ''' <summary>
    ''' Copies the writable data members in their serialization order, so setters that depend on
    ''' earlier members run as they do when the file is read.
    ''' </summary>
    Private Shared Sub CopyDataMembers(source As IReport, target As IReport)
        Dim members = From p As PropertyInfo In target.GetType().GetProperties()
                      Let member = p.GetCustomAttribute(Of DataMemberAttribute)()
                      Where member IsNot Nothing AndAlso p.CanWrite
                      Order By member.Order
                      Select p

        For Each prop As PropertyInfo In members
            Dim value As Object = prop.GetValue(source)
            If value IsNot Nothing Then prop.SetValue(target, value)
        Next
    End Sub

    Private Sub SaveSettings()
        Settings.TemplateFileText = TemplateFileText
        Settings.UseReportExclusions = UseReportExclusions
        Settings.ReportList = ReportList.ToList()

        ' The Look Ahead report's rows from the last run are output, not settings, and their type
        ' cannot be serialized. The next run builds them again.
        LookAhead.Data = Nothing

        Try
            Settings.Save(SettingsFile)
        Catch ex As Exception
            Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The {0} utility was not able to save your settings.", _title),
                                                            _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error), ViewWindow)
        End Try
    End Sub

#End Region

#Region " ControlsEnabled "

    Private _isRunning As Boolean
    Public Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set(ByVal Value As Boolean)
            _isRunning = Value
            OnPropertyChanged(NameOf(IsRunning))
            ' ControlsEnabled has no backing field, so its change notice is raised here.
            OnPropertyChanged(NameOf(ControlsEnabled))
        End Set
    End Property

    Public ReadOnly Property ControlsEnabled As Boolean
        Get
            Return Not IsRunning
        End Get
    End Property

    Private _progressValue As Integer
    Public Property ProgressValue As Integer
        Get
            Return _progressValue
        End Get
        Set(ByVal Value As Integer)
            _progressValue = Value
            OnPropertyChanged(NameOf(ProgressValue))
        End Set
    End Property

    Private _progressMaximum As Integer
    Public Property ProgressMaximum As Integer
        Get
            Return _progressMaximum
        End Get
        Set(ByVal Value As Integer)
            _progressMaximum = Value
            OnPropertyChanged(NameOf(ProgressMaximum))
        End Set
    End Property

    Private _statusText As String
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(ByVal Value As String)
            _statusText = Value
            OnPropertyChanged(NameOf(StatusText))
        End Set
    End Property

#End Region

#Region " Commands "

    ''' <summary>Parameter: "Include", "Options", "Settings" or "Run".</summary>
    Public Property ShowPageCommand As RelayCommand

    ''' <summary>Parameter: a ReportBrowseTypes value or its name.</summary>
    Public Property BrowseCommand As RelayCommand

    ''' <summary>Parameter: TrendDataViewModel.CeiFolderName ("CEI") or MajorEventFolderName ("MajorEventSummary").</summary>
    Public Property TrendDataCommand As RelayCommand

    ''' <summary>Adds an interval from LookAhead.IntervalName, DurationText and SelectedDuration.</summary>
    Public Property AddIntervalCommand As RelayCommand

    ''' <summary>Parameter: the LookAheadInterval to remove.</summary>
    Public Property RemoveIntervalCommand As RelayCommand

    ''' <summary>Parameter: {left list, right list, selected items, MoveButtonDirection}.</summary>
    Public Property MoveCustomColsCommand As RelayCommand

    Public Property RunCommand As RelayCommand

    Public Property CancelCommand As RelayCommand

#End Region

#Region " Widget Command Handlers "

    Private Sub ShowPage(page As Object)
        Select Case CStr(page)
            Case "Options"
                ViewWindow.ReportsPageControl.Content = _optionsPage
            Case "Settings"
                ViewWindow.ReportsPageControl.Content = _settingsPage
            Case "Run"
                ViewWindow.ReportsPageControl.Content = _runPage
            Case Else
                ViewWindow.ReportsPageControl.Content = _includePage
        End Select
    End Sub

    Private Sub Browse(browseType As Object)
        Dim fileName As String

        Select Case DirectCast([Enum].Parse(GetType(ReportBrowseTypes), CStr(browseType)), ReportBrowseTypes)
            Case ReportBrowseTypes.PriorFile
                fileName = Core.Message.GetUserFile(ViewWindow, "Select the prior schedule file.", "Microsoft Project Files (*.mpp)|*.mpp", 1, ThisProject.Path & "\")
                If fileName <> "" Then PriorFileText = fileName

            Case ReportBrowseTypes.SaveLocation
                Using folderDialog As New System.Windows.Forms.FolderBrowserDialog With {
                    .Description = "Select the folder where the reports are saved.",
                    .SelectedPath = ReportSaveLocation}
                    If folderDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then ReportSaveLocation = folderDialog.SelectedPath
                End Using

            Case ReportBrowseTypes.ReportingCalendar
                Dim calendarView As New CalendarMgmtView With {.Owner = ViewWindow}
                calendarView.ShowDialog()

            Case ReportBrowseTypes.TemplateLocation
                fileName = Core.Message.GetUserFile(ViewWindow, "Select the report template.", "Excel Workbooks (*.xlsx)|*.xlsx", 1, "")
                If fileName <> "" Then TemplateFileText = fileName
        End Select
    End Sub

    ''' <summary>
    ''' Opens the saved trend snapshots of the CEI or Major Event Summary report for the status
    ''' date's period, weekly or monthly as the report's SetReportData chooses.
    ''' </summary>
    Private Sub ShowTrendData(reportFolderName As Object)
        Dim reportName As String = CStr(reportFolderName)
        Dim isWeekly As Boolean

        If reportName = TrendDataViewModel.MajorEventFolderName Then
            isWeekly = Not MajorEventSummary.UseMonthlyTrend AndAlso MajorEventSummary.UseWeeklyTrend
        Else
            reportName = TrendDataViewModel.CeiFolderName
            isWeekly = Cei.UseWeeklyTrend
        End If

        Dim calendar As CalendarMgmtViewModel.CalendarSettings = Nothing
        Try
            calendar = DirectCast(New CalendarMgmtViewModel.CalendarSettings().Read(CalendarMgmtViewModel.SettingsFile), CalendarMgmtViewModel.CalendarSettings)
        Catch ex As Exception
            ' An unreadable calendar file is treated as no calendar.
        End Try

        Dim statusDate As Date
        If calendar Is Nothing OrElse Not Date.TryParse(CStr(ThisProject.StatusDate), statusDate) Then
            Core.Message.ShowMessage(New ShowMessageBoxArgs("The trend data needs a reporting calendar and a Status Date. " &
                                                            "Please import a reporting calendar on the Settings page and set the Status Date of this schedule.",
                                                            _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
            Exit Sub
        End If

        Dim trendView As New TrendDataView(reportName, If(isWeekly, CObj(calendar.CalendarWeekly), calendar.CalendarMonthly), statusDate, isWeekly) With {.Owner = ViewWindow}
        trendView.ShowDialog()
    End Sub

    ''' <summary>
    ''' Days are counted as given, a week as 7 days and a month as 30, the same rule the Tasks
    ''' Needing Status look-ahead uses.
    ''' </summary>
    Private Sub AddInterval()
        Dim duration As UInteger

        If String.IsNullOrWhiteSpace(LookAhead.IntervalName) OrElse
           Not UInteger.TryParse(LookAhead.DurationText, duration) OrElse duration = 0 OrElse
           String.IsNullOrEmpty(LookAhead.SelectedDuration) Then
            Core.Message.ShowMessage(New ShowMessageBoxArgs("Please enter an Interval Name and a Duration that is a whole number greater than zero.",
                                                            _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
            Exit Sub
        End If

        Dim interval As New LookAheadInterval With {
            .Name = LookAhead.IntervalName,
            .Duration = duration,
            .DurationUom = LookAhead.SelectedDuration,
            .Selected = True
        }

        Select Case DirectCast([Enum].Parse(GetType(LookAheadDuration), interval.DurationUom, True), LookAheadDuration)
            Case LookAheadDuration.Days
                interval.ElapsedDays = duration
            Case LookAheadDuration.Weeks
                interval.ElapsedDays = duration * 7UI
            Case LookAheadDuration.Months
                interval.ElapsedDays = duration * 30UI
        End Select

        interval.CalculateEndDate(ThisProject.StatusDate)
        LookAhead.Intervals.Add(interval)

        LookAhead.IntervalName = ""
        LookAhead.DurationText = ""
    End Sub

    Private Sub RemoveInterval(interval As Object)
        Dim toRemove As LookAheadInterval = TryCast(interval, LookAheadInterval)
        If toRemove IsNot Nothing Then LookAhead.Intervals.Remove(toRemove)
    End Sub

    ''' <summary>
    ''' OneRight moves the selected items from the left list to the right one, AllRight the whole
    ''' left list; OneLeft and AllLeft move back from the right list. The items are copied first,
    ''' since removing them changes the selection lists the Options page keeps.
    ''' </summary>
    Private Sub MoveCustomCols(parameter As Object)
        Dim items As Object() = TryCast(parameter, Object())
        If items Is Nothing OrElse items.Length <> 4 OrElse items.Any(Function(t) t Is Nothing) Then Exit Sub

        Dim leftCols As ObservableCollection(Of ProjFieldData) = TryCast(items(0), ObservableCollection(Of ProjFieldData))
        Dim rightCols As ObservableCollection(Of ProjFieldData) = TryCast(items(1), ObservableCollection(Of ProjFieldData))
        Dim selectedCols As ObservableCollection(Of ProjFieldData) = TryCast(items(2), ObservableCollection(Of ProjFieldData))
        If leftCols Is Nothing OrElse rightCols Is Nothing OrElse selectedCols Is Nothing Then Exit Sub

        Dim fromCols As ObservableCollection(Of ProjFieldData)
        Dim toCols As ObservableCollection(Of ProjFieldData)
        Dim toMove As List(Of ProjFieldData)

        Select Case DirectCast([Enum].Parse(GetType(MoveButtonDirection), CStr(items(3))), MoveButtonDirection)
            Case MoveButtonDirection.OneRight
                fromCols = leftCols : toCols = rightCols : toMove = selectedCols.ToList()
            Case MoveButtonDirection.AllRight
                fromCols = leftCols : toCols = rightCols : toMove = leftCols.ToList()
            Case MoveButtonDirection.OneLeft
                fromCols = rightCols : toCols = leftCols : toMove = selectedCols.ToList()
            Case MoveButtonDirection.AllLeft
                fromCols = rightCols : toCols = leftCols : toMove = rightCols.ToList()
            Case Else
                Exit Sub
        End Select

        For Each col As ProjFieldData In toMove
            If fromCols.Remove(col) Then toCols.Add(col)
        Next
    End Sub

#End Region

#Region " Run Reports "

    ''' <summary>
    ''' Checks every selected report's settings on the UI thread, where their prompts may show,
    ''' then runs the reports on a pool thread. Async Sub so the command returns at once.
    ''' </summary>
    Private Async Sub RunReports()

        'if already running then exit sub
        If IsRunning Then
            Exit Sub
        End If

        ' The prior file is chosen once on the Settings page and given to the reports that read
        ' it, only when it is to be used.
        Dim priorFile As String = If(UsePriorFile, PriorFileText, "")
        Cei.PriorFileText = priorFile
        Variances.PriorFileText = priorFile

        For Each report As IReport In ReportList.Where(Function(r) r.IsSelected)
            Dim result As ValidationResult = report.ValidateSettings()
            If Not result.IsValid Then
                ' An empty message means the user declined a warning, so nothing more is shown.
                If Not String.IsNullOrEmpty(result.Message) Then result.Show(ViewWindow, _title)
                Exit Sub
            End If
        Next

        SaveSettings()

        'If not already running then set running and proceed
        IsRunning = True
        _cancelTokenSource = New CancellationTokenSource

        Dim model As New ReportsModel(ProjectApp) With {
            .Settings = Settings,
            .Reports = ReportList.ToList(),
            .ReportsView = ViewWindow,
            .ReportsViewModel = Me
        }

        Try
            ' RunReports logs its own errors and checks the token between reports.
            Await Task.Run(Sub() model.RunReports(_cancelTokenSource.Token))
        Finally
            model.Dispose()
            IsRunning = False
        End Try

    End Sub

    Private Sub CancelRun()
        _cancelTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Called from the worker thread. Dispatcher.Invoke runs the update on the UI thread and blocks
    ''' the caller until it finishes. With no window, the values are set directly. (0, 0) clears
    ''' the display.
    ''' </summary>
    Public Sub UpdateProgress(current As Integer, max As Integer, Optional status As String = "")
        If ViewWindow?.Dispatcher Is Nothing Then
            SetProgress(current, max, status)
        Else
            ViewWindow.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub() SetProgress(current, max, status)))
        End If
    End Sub

    Private Sub SetProgress(current As Integer, max As Integer, status As String)
        ProgressMaximum = max
        ' With a maximum of 0 the bar is emptied.
        ProgressValue = If(max = 0, 0, current)
        StatusText = status
    End Sub

#End Region

    ''' <summary>
    ''' Saved per profile in 6.xml. ReportList holds the reports, of which only the data members
    ''' are written.
    ''' </summary>
    <DataContract(Name:="ReportsSettings")>
    <KnownType(GetType(BaselineAlignmentReport)), KnownType(GetType(SlippedTasksReport)),
     KnownType(GetType(TasksNeedingStatusReport)), KnownType(GetType(LookAheadReport)),
     KnownType(GetType(VariancesReport)), KnownType(GetType(CeiReport)),
     KnownType(GetType(MajorEventSummaryReport)), KnownType(GetType(BeiReport)),
     KnownType(GetType(DashboardReport))>
    Public Class ReportsSettings : Inherits Core.SettingsBase

        <DataMember(Name:="ReportSaveLocation", Order:=1)>
        Public Property ReportSaveLocation As String

        <DataMember(Name:="PriorFileText", Order:=2)>
        Public Property PriorFileText As String

        <DataMember(Name:="UsePriorFile", Order:=3)>
        Public Property UsePriorFile As Boolean

        ''' <summary>Slack thresholds in days for the Low/Medium/High impact rating.</summary>
        <DataMember(Name:="TaskImpactMin", Order:=4)>
        Public Property TaskImpactMin As UInteger

        <DataMember(Name:="TaskImpactMax", Order:=5)>
        Public Property TaskImpactMax As UInteger

        ''' <summary>Percentage points between CAM % Complete and % Complete that mark a task at risk.</summary>
        <DataMember(Name:="TasksAtRishThreshold", Order:=6)>
        Public Property TasksAtRishThreshold As UInteger

        <DataMember(Name:="TemplateFileText", Order:=7)>
        Public Property TemplateFileText As String

        <DataMember(Name:="UseReportExclusions", Order:=8)>
        Public Property UseReportExclusions As Boolean

        <DataMember(Name:="ReportList", Order:=9)>
        Public Property ReportList As List(Of IReport)

    End Class

    ''' <summary>
    ''' One Look Ahead interval. EndDate is the status date plus ElapsedDays; it is worked out again
    ''' whenever the window opens.
    ''' </summary>
    <DataContract(Name:="LookAheadInterval")>
    Public Class LookAheadInterval

        <DataMember(Name:="Name", Order:=1)>
        Public Property Name As String

        <DataMember(Name:="Duration", Order:=2)>
        Public Property Duration As UInteger

        ''' <summary>"days", "weeks" or "months".</summary>
        <DataMember(Name:="DurationUom", Order:=3)>
        Public Property DurationUom As String

        <DataMember(Name:="ElapsedDays", Order:=4)>
        Public Property ElapsedDays As UInteger

        <DataMember(Name:="EndDate", Order:=5)>
        Public Property EndDate As Date

        ''' <summary>True when the interval is included in the report.</summary>
        <DataMember(Name:="Selected", Order:=6)>
        Public Property Selected As Boolean

        ''' <summary>
        ''' The time of day is dropped, so EndDate is midnight at the start of the last day. A status
        ''' date that is not a date (such as "NA") leaves EndDate as it was.
        ''' </summary>
        Public Sub CalculateEndDate(statusDate As Object)
            Dim statDate As Date
            If Date.TryParse(CStr(statusDate), statDate) Then
                EndDate = statDate.Date.AddDays(ElapsedDays)
            End If
        End Sub

    End Class

End Class
End Namespace
