' Backs the Inspect Schedule window. It builds a fixed catalogue of schedule checks in three
' groups plus a combined group, exposes the chosen group for binding, and hands the checks to the
' model to run or export on a background task. The constructor has a required order: it creates
' the model, loads the settings profile, calls PrepareProjForAuto, builds the groups, selects the
' first group, wires the commands and hooks the ribbon profile drop-down and window closing.
' Closing reverses the hooks, cancels any run and calls RestoreProjAuto. Before each run the
' current Checks collection, the profile and the exclusion flag are pushed onto Model, and a fresh
' cancellation source is created.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Threading
Imports System.Windows
Imports AddinExpress.MSO
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.Core.ViewManagerViews
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.Model.InspectScheduleModel
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel.SettingsViewModel
Imports System.Windows.Threading

Namespace MVVM.ViewModel
Public Class InspectScheduleViewModel
    Inherits ObservableObject

    ''' <summary>
    ''' Format for the StatusDate text: month and day without leading zeros, a four-digit year, and
    ''' a 12-hour clock with AM/PM.
    ''' </summary>
    Private Const DATETIMEFORMAT As String = "M/d/yyyy hh:mm tt"
    ''' <summary>
    ''' Captured once in the constructor from the active project.
    ''' </summary>
    Property ThisProject As Microsoft.Office.Interop.MSProject.Project
    Private _projectApp As Microsoft.Office.Interop.MSProject.Application
    Private _checks As ObservableCollection(Of InspectCheckData)
    ''' <summary>
    ''' One collection per view key. The All entry holds the same InspectCheckData instances as the
    ''' three group entries, so a selection or result set in one view shows in the others.
    ''' </summary>
    Private _checkGroups As Dictionary(Of ViewManagerViews, ObservableCollection(Of InspectCheckData))
    Private _currentGroupIndex As ViewManagerViews
    Private _currentProfileName As String
    ''' <summary>
    ''' Kept in a field so that ViewWindowClosingCleanup can remove this exact delegate. Re-reading
    ''' the profile name goes through the CurrentProfileName setter, which reloads SettingsProfile
    ''' and WindowTopmost.
    ''' </summary>
    Private _settingsRibbonOnActionHandler As ADXRibbonOnActionSelected_EventHandler = Sub() CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
    ''' <summary>
    ''' Held for the same reason: RemoveHandler needs the same delegate instance that AddHandler
    ''' received.
    ''' </summary>
    Private _viewClosingHandler As CancelEventHandler = Sub(sender, e) ViewWindowClosingCleanup()
    ''' <summary>
    ''' Replaced at the start of every run and export, so CancelRun only affects the operation in
    ''' progress.
    ''' </summary>
    Private _cancelTokenSource As CancellationTokenSource

    Private _windowTopmost As Boolean

    ''' <summary>
    ''' Follows the profile's ShowWindowsOnTop setting, and is forced to True while a run or export
    ''' is in progress.
    ''' </summary>
    Public Property WindowTopmost As Boolean
        Get
            Return _windowTopmost
        End Get
        Set(value As Boolean)
            _windowTopmost = value
            OnPropertyChanged("WindowTopmost")
        End Set
    End Property

    Private _viewWindowCursor As System.Windows.Input.Cursor
    Private _nameColumnCursor As System.Windows.Input.Cursor

    Public Property ViewWindowCursor As System.Windows.Input.Cursor
        Get
            Return _viewWindowCursor
        End Get
        Set(value As System.Windows.Input.Cursor)
            _viewWindowCursor = value
            OnPropertyChanged("ViewWindowCursor")
        End Set
    End Property

    Public Property ClickableColumnCursor As System.Windows.Input.Cursor
        Get
            Return _nameColumnCursor
        End Get
        Set(value As System.Windows.Input.Cursor)
            _nameColumnCursor = value
            OnPropertyChanged("ClickableColumnCursor")
        End Set
    End Property

    Private _statusDateWarningVisibility As Visibility
    Private _progressBarVisibility As Visibility
    Private _excludedVisibility As Visibility

    Private _statusDate As String
    Private _isAllSelected As Boolean
    Private _useExclusions As Boolean
    Private _progressMaximum As Integer
    Private _progressValue As Integer
    Private _statusText As String
    Private _isRunning As Boolean

    Public Property ProgressBarVisibility As Visibility
        Get
            Return _progressBarVisibility
        End Get
        Set(value As Visibility)
            _progressBarVisibility = value
            OnPropertyChanged("ProgressBarVisibility")
        End Set
    End Property

    Public Property ProgressMaximum As Integer
        Get
            Return _progressMaximum
        End Get
        Set(value As Integer)
            _progressMaximum = value
            OnPropertyChanged("ProgressMaximum")
        End Set
    End Property

    Public Property ProgressValue As Integer
        Get
            Return _progressValue
        End Get
        Set(value As Integer)
            _progressValue = value
            OnPropertyChanged("ProgressValue")
        End Set
    End Property

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            _statusText = value
            OnPropertyChanged("StatusText")
        End Set
    End Property

    ''' <summary>
    ''' Drives the busy state. When running, it shows the AppStarting cursor, shows the name column
    ''' as a plain arrow, resets the progress bar and shows it. When idle, the Hand cursor marks the
    ''' clickable column again. ControlsEnabled is derived from this value, so its change is raised
    ''' here as well.
    ''' </summary>
    Public Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set(value As Boolean)
            _isRunning = value
            If value Then
                ViewWindowCursor = System.Windows.Input.Cursors.AppStarting
                ClickableColumnCursor = System.Windows.Input.Cursors.Arrow
                ' The total of 1 keeps the dispatcher branch of UpdateProgress away from dividing
                ' by zero; the bar starts at 0 of 1.
                UpdateProgress(0, 1, "")
                ProgressBarVisibility = Visibility.Visible
            Else
                ViewWindowCursor = System.Windows.Input.Cursors.Arrow
                ClickableColumnCursor = System.Windows.Input.Cursors.Hand
                ProgressBarVisibility = Visibility.Hidden
            End If
            OnPropertyChanged("IsRunning")
            OnPropertyChanged("ControlsEnabled")
        End Set
    End Property

    ''' <summary>
    ''' Has no backing field. Only the IsRunning setter raises its change notification.
    ''' </summary>
    Public ReadOnly Property ControlsEnabled As Boolean
        Get
            Return Not IsRunning
        End Get
    End Property

    ''' <summary>
    ''' Setting a name looks up the matching SettingsProfile. WindowTopmost is updated only when a
    ''' profile is found; otherwise it keeps its earlier value.
    ''' </summary>
    Public Property CurrentProfileName As String
        Get
            Return _currentProfileName
        End Get
        Set(value As String)
            _currentProfileName = value
            OnPropertyChanged("CurrentProfileName")
            SettingsProfile = GetSettingsProfile()
            If SettingsProfile IsNot Nothing Then
                WindowTopmost = SettingsProfile.ShowWindowsOnTop
            End If
        End Set
    End Property

    Public Property StatusDateWarningVisibility As Visibility
        Get
            Return _statusDateWarningVisibility
        End Get
        Set(value As Visibility)
            _statusDateWarningVisibility = value
            OnPropertyChanged("StatusDateWarningVisibility")
        End Set
    End Property

    Public Property StatusDate As String
        Get
            Return _statusDate
        End Get
        Set(value As String)
            _statusDate = value
            OnPropertyChanged("StatusDate")
        End Set
    End Property

    ''' <summary>
    ''' Collapsed rather than Hidden, so the Excluded column takes no layout space when exclusions
    ''' are off.
    ''' </summary>
    Public Property UseExclusions As Boolean
        Get
            Return _useExclusions
        End Get
        Set(value As Boolean)
            _useExclusions = value
            If value Then
                ExcludedVisibility = Visibility.Visible
            Else
                ExcludedVisibility = Visibility.Collapsed
            End If
            OnPropertyChanged("UseExclusions")
        End Set
    End Property

    Public Property ExcludedVisibility As Visibility
        Get
            Return _excludedVisibility
        End Get
        Set(value As Visibility)
            _excludedVisibility = value
            OnPropertyChanged("ExcludedVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Applies the value to every check in the current Checks collection. When Checks is the All
    ''' group, that covers every check in every group.
    ''' </summary>
    Public Property IsAllSelected As Boolean
        Get
            Return _isAllSelected
        End Get
        Set(value As Boolean)
            _isAllSelected = value
            ToggleAllSelection(value)
            OnPropertyChanged("IsAllSelected")
        End Set
    End Property

    Public Property Model As InspectScheduleModel
    Public Property ViewWindow As InspectScheduleView
    Public Property SettingsProfile As SettingsProfile

    ''' <summary>
    ''' Filled lazily from the add-in host on first read, unless a value was assigned first.
    ''' </summary>
    Public Property ProjectApp As Microsoft.Office.Interop.MSProject.Application
        Get
            If _projectApp Is Nothing Then _projectApp = AddinModule.CurrentInstance.HostApplication
            Return _projectApp
        End Get
        Set(value As Microsoft.Office.Interop.MSProject.Application)
            _projectApp = value
        End Set
    End Property

    Public Property CheckGroups As Dictionary(Of ViewManagerViews, ObservableCollection(Of InspectCheckData))
        Get
            Return _checkGroups
        End Get
        Set(value As Dictionary(Of ViewManagerViews, ObservableCollection(Of InspectCheckData)))
            _checkGroups = value
            OnPropertyChanged("CheckGroups")
        End Set
    End Property

    Public Property Checks As ObservableCollection(Of InspectCheckData)
        Get
            Return _checks
        End Get
        Set(value As ObservableCollection(Of InspectCheckData))
            _checks = value
            OnPropertyChanged("Checks")
        End Set
    End Property

    Public Property RunCommand As RelayCommand
    Public Property CloseCommand As RelayCommand
    Public Property CancelCommand As RelayCommand
    Public Property CurrentGroupIndex As ViewManagerViews
        Get
            Return _currentGroupIndex
        End Get
        Set(value As ViewManagerViews)
            _currentGroupIndex = value
            OnPropertyChanged("CurrentGroupIndex")
        End Set
    End Property

    Public Property SetGroupCommand As RelayCommand
    Public Property FilterOnClickCommand As RelayCommand
    Public Property OpenCustColViewCommand As RelayCommand
    Public Property ExportToExcelCommand As RelayCommand

    ''' <summary>
    ''' Model must exist before InitializeGroups, because every check's delegate is taken with
    ''' AddressOf from this Model instance.
    ''' </summary>
    Public Sub New(viewWindow As InspectScheduleView, viewIndex As ViewManagerViews)

        Me.ViewWindow = viewWindow
        Model = New InspectScheduleModel(viewWindow, Me)
        _cancelTokenSource = New CancellationTokenSource
        ' Set before anything reads SettingsProfile; the setter also sets WindowTopmost from the
        ' profile.
        CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        ThisProject = ProjectApp.ActiveProject
        Model.PrepareProjForAuto()

        InitializeGroups()
        ' viewIndex must be one of the four keys added by InitializeGroups, or the dictionary
        ' lookup throws KeyNotFoundException.
        SetChecksItemsSource(viewIndex)

        ' The command parameter is used directly as the CheckGroups key.
        SetGroupCommand = New RelayCommand(Sub(i) SetChecksItemsSource(i))
        RunCommand = New RelayCommand(Sub() RunChecks())
        CloseCommand = New RelayCommand(Sub() Close())
        FilterOnClickCommand = New RelayCommand(Sub(c) FilterForCheck(c))
        CancelCommand = New RelayCommand(Sub() CancelRun())
        OpenCustColViewCommand = New RelayCommand(Sub() OpenCustomColumnView())
        ExportToExcelCommand = New RelayCommand(Sub() RunExport())

        ' Puts the window in its idle state: arrow and hand cursors, progress bar hidden.
        IsRunning = False

        StatusDateWarningVisibility = GetWarningVisibility()

        ' StatusDate is left unset when the project has no valid status date. The warning computed
        ' above covers that case.
        If IsDate(ProjectApp.ActiveProject.StatusDate) = True Then
            StatusDate = Strings.Format(ProjectApp.ActiveProject.StatusDate, DATETIMEFORMAT)
        End If

        AddHandlers()

    End Sub

    ''' <summary>
    ''' Shows the warning when there is no active project, when the status date is not a date, or
    ''' when its time of day differs from the project's default finish time. Times are compared as
    ''' "hh:mm tt" text. For example, a status time of 08:00 AM against a default finish of 05:00 PM
    ''' gives Visible. A match gives Collapsed.
    ''' </summary>
    Private Function GetWarningVisibility() As Visibility
        If ProjectApp?.ActiveProject Is Nothing Then
            Return Visibility.Visible
        ElseIf Not IsDate(ProjectApp.ActiveProject.StatusDate) Then
            Return Visibility.Visible
        ElseIf Strings.Format(ProjectApp.ActiveProject.StatusDate, "hh:mm tt") <> Strings.Format(ProjectApp.ActiveProject.DefaultFinishTime, "hh:mm tt") Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    ''' <summary>
    ''' Both handlers are removed again in ViewWindowClosingCleanup.
    ''' </summary>
    Private Sub AddHandlers()

        AddHandler CType(AddinModule.CurrentInstance.rbndropProfiles, ADXRibbonCustomDropDown).OnAction, _settingsRibbonOnActionHandler
        AddHandler ViewWindow.Closing, _viewClosingHandler

    End Sub

    ''' <summary>
    ''' The handlers are unhooked first, so later profile changes on the ribbon no longer reach this
    ''' instance. A running check is then cancelled. Any exception from RestoreProjAuto is ignored,
    ''' so closing still completes.
    ''' </summary>
    Private Sub ViewWindowClosingCleanup()

        RemoveHandler CType(AddinModule.CurrentInstance.rbndropProfiles, ADXRibbonCustomDropDown).OnAction, _settingsRibbonOnActionHandler
        RemoveHandler ViewWindow.Closing, _viewClosingHandler
        If IsRunning Then CancelRun()
        Try
            Model.RestoreProjAuto()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Touches only the checks in the current group.
    ''' </summary>
    Private Sub ToggleAllSelection(isChecked As Boolean)
        For Each check In Checks
            check.Selected = isChecked
        Next
    End Sub

    ''' <summary>
    ''' Adds 1, then maps 1 to "A" and 26 to "Z", and uses two letters above 26. Traced: input 1
    ''' gives 2, "B"; 25 gives 26, "Z"; 26 gives 27, Int(26/26)=1 gives "A" and 26 Mod 26=0 gives
    ''' "A", so "AA"; 54 gives 55, 2 gives "B" and 2 gives "C", so "BC". Two letters reach at most
    ''' an input of 701.
    ''' </summary>
    Private Function ColumnLetter(ColumnNumber As Integer) As String
        ColumnNumber += 1 ' since Chr(65) = 'A', i.e. column 1
        If ColumnNumber > 26 Then
            ColumnLetter = Chr(Int((ColumnNumber - 1) / 26) + 64) +
                           Chr(((ColumnNumber - 1) Mod 26) + 65)
        Else
            ColumnLetter = Chr(ColumnNumber + 64)
        End If
    End Function

    ''' <summary>
    ''' Only checks selected in the current group are passed to the dialog.
    ''' </summary>
    Private Sub OpenCustomColumnView()

        Dim selectedChecks As List(Of InspectCheckData) = Checks.Where(Function(chk) chk.Selected = True).ToList

        If selectedChecks Is Nothing OrElse selectedChecks.Count = 0 Then
            Message.ShowMessage(New ShowMessageBoxArgs("You must select the check(s) to edit the Custom Export Columns for.",
                                "Inspect Schedule",
                                Forms.MessageBoxButtons.OK,
                                Forms.MessageBoxIcon.Exclamation),
                                ViewWindow)
            Return
        End If

        ' Owner ties the dialog to the inspect window; ShowDialog blocks until the dialog closes.
        Dim custColWindow As New InspectCustColView(selectedChecks) With {
            .Owner = ViewWindow
        }

        custColWindow.ShowDialog()

    End Sub

    ''' <summary>
    ''' Builds four dictionary entries: All, DCMA, DECM and OBTEREL. The All collection gets the
    ''' checks appended group by group, so its order is DCMA, then DECM, then OBTEREL. Tags come
    ''' from a single counter that runs across all groups. Because the counter advances in insertion
    ''' order and the UniqueIDs are listed in the same order, each check's tag is ColumnLetter of
    ''' its UniqueID. Reordering or inserting lines changes the tags that FilterForCheck passes to
    ''' the model.
    ''' </summary>
    Private Sub InitializeGroups()

        CheckGroups = New Dictionary(Of ViewManagerViews, ObservableCollection(Of InspectCheckData))
        CheckGroups.Add(InspectScheduleView_All, New ObservableCollection(Of InspectCheckData))

        Dim groupChecks As ObservableCollection(Of InspectCheckData) = New ObservableCollection(Of InspectCheckData)

        ' The group name is stored on every check. Later code tests it for the text "OBTEREL", so
        ' group names must keep that distinction.
        Dim groupName = "DCMA 14-Point"

        ' UniqueIDs 1 to 54 continue across the groups. The last argument is the exclusion code;
        ' OBTEREL checks pass none and keep the default.
        groupChecks.Add(New InspectCheckData(groupName, 1, "1.  Missing Logic", AddressOf Model.Check_DCMA_MissingLogic, "{1}"))
        groupChecks.Add(New InspectCheckData(groupName, 2, "2.  Leads", AddressOf Model.Check_DCMA_Leads, "{2}"))
        groupChecks.Add(New InspectCheckData(groupName, 3, "3.  Lags", AddressOf Model.Check_DCMA_Lags, "{3}"))
        groupChecks.Add(New InspectCheckData(groupName, 4, "4.  FS Relationship Types", AddressOf Model.Check_DCMA_FSRels, "{4}"))
        groupChecks.Add(New InspectCheckData(groupName, 5, "5.  Hard Constraints", AddressOf Model.Check_DCMA_HardConstraints, "{5}"))
        groupChecks.Add(New InspectCheckData(groupName, 6, "6.  High Float", AddressOf Model.Check_DCMA_HighFloat, "{6}"))
        groupChecks.Add(New InspectCheckData(groupName, 7, "7.  Negative Float", AddressOf Model.Check_DCMA_NegFloat, "{7}"))
        groupChecks.Add(New InspectCheckData(groupName, 8, "8.  High Duration", AddressOf Model.Check_DCMA_HighDurs, "{8}"))
        groupChecks.Add(New InspectCheckData(groupName, 9, "9.  Invalid Dates", AddressOf Model.Check_DCMA_InvalidDates, "{9}"))
        groupChecks.Add(New InspectCheckData(groupName, 10, "10. Missing Resources", AddressOf Model.Check_DCMA_MissingRsc, "{10}"))
        groupChecks.Add(New InspectCheckData(groupName, 11, "11. Missed Tasks", AddressOf Model.Check_DCMA_MissedTasks, "{11}"))
        groupChecks.Add(New InspectCheckData(groupName, 12, "12. Critical Path Test", AddressOf Model.Check_DCMA_CritPath, "{12}"))
        groupChecks.Add(New InspectCheckData(groupName, 13, "13. Critical Path Length Index", AddressOf Model.Check_DCMA_CPLI, "{13}"))
        groupChecks.Add(New InspectCheckData(groupName, 14, "14. Baseline Execution Index", AddressOf Model.Check_DCMA_BEI, "{14}"))

        ' Not reset between groups. DCMA gets tags B through O, DECM gets P through AB, and
        ' OBTEREL gets AC through BC.
        Dim tagNumber As Integer = 1
        For Each check In groupChecks

            check.Tag = ColumnLetter(tagNumber)
            tagNumber += 1

        Next

        ' The DCMA entry and the All entry reference the same check objects; nothing is copied.
        CheckGroups.Add(InspectScheduleView_DCMA, groupChecks)

        For Each check In groupChecks

            CheckGroups(InspectScheduleView_All).Add(check)

        Next

        groupChecks = New ObservableCollection(Of InspectCheckData)

        groupName = "DCMA EVMS Compliance Metrics (DECM)"

        groupChecks.Add(New InspectCheckData(groupName, 15, "(06A204b) Dangling Starts Or Finishes", AddressOf Model.Check_DECM_Dangling, "{06A204b}"))
        groupChecks.Add(New InspectCheckData(groupName, 16, "(06A205a) Use Of Lags", AddressOf Model.Check_DECM_Lags, "{06A205a}"))
        groupChecks.Add(New InspectCheckData(groupName, 17, "(06A208a) Summary With Logic", AddressOf Model.Check_DECM_SummLog, "{06A208a}"))
        groupChecks.Add(New InspectCheckData(groupName, 18, "(06A209a) Use Of Hard Constraints", AddressOf Model.Check_DECM_HardConst, "{06A209a}"))
        groupChecks.Add(New InspectCheckData(groupName, 19, "(06A210a) LOE Tasks With Non-LOE Successor", AddressOf Model.Check_DECM_LOESucc, "{06A210a}"))
        groupChecks.Add(New InspectCheckData(groupName, 20, "(06A212a) Out Of Sequence", AddressOf Model.Check_DECM_OOS, "{06A212a}"))
        groupChecks.Add(New InspectCheckData(groupName, 21, "(06A501a) Missing Baseline Start Or Finish Dates", AddressOf Model.Check_DECM_MissBslDates, "{06A501a}"))
        groupChecks.Add(New InspectCheckData(groupName, 22, "(06A504a) Prior Month Actual Start Change", AddressOf Model.Check_DECM_PriorAS, "{06A504a}"))
        groupChecks.Add(New InspectCheckData(groupName, 23, "(06A504b) Prior Month Actual Finish Change", AddressOf Model.Check_DECM_PriorAF, "{06A504b}"))
        groupChecks.Add(New InspectCheckData(groupName, 24, "(06A506a) Invalid Actual Start And Finish", AddressOf Model.Check_DECM_InvalASAF, "{06A506a}"))
        groupChecks.Add(New InspectCheckData(groupName, 25, "(06A506b) Invalid Forecast Start And Finish", AddressOf Model.Check_DECM_InvalSF, "{06A506b}"))
        groupChecks.Add(New InspectCheckData(groupName, 26, "(06A506c) Forecast Dates Riding the Status Date", AddressOf Model.Check_DECM_RideSD, "{06A506c}"))
        groupChecks.Add(New InspectCheckData(groupName, 27, "(10A303a) Do All PPs Have Duration?", AddressOf Model.Check_DECM_ZeroDurPP, "{10A303a}"))

        For Each check In groupChecks

            check.Tag = ColumnLetter(tagNumber)
            tagNumber += 1

        Next

        CheckGroups.Add(InspectScheduleView_DECM, groupChecks)

        For Each check In groupChecks

            CheckGroups(InspectScheduleView_All).Add(check)

        Next

        groupChecks = New ObservableCollection(Of InspectCheckData)

        ' ResetDefaults and the InspectCheckData constructor look for "OBTEREL" in this name to
        ' skip the Excluded, Percent and Goal fields. Renaming the group would change that
        ' behaviour.
        groupName = "OBTEREL Checks"

        groupChecks.Add(New InspectCheckData(groupName, 28, "1. Out Of Sequence Tasks", AddressOf Model.Check_OBTEREL_OutOfSeq))
        groupChecks.Add(New InspectCheckData(groupName, 29, "2. Tasks Needing Status", AddressOf Model.Check_OBTEREL_NeedStat))
        groupChecks.Add(New InspectCheckData(groupName, 30, "3. Invalid CAM % Complete", AddressOf Model.Check_OBTEREL_InvalidCAMPC))
        groupChecks.Add(New InspectCheckData(groupName, 31, "4. Invalid Baseline Data", AddressOf Model.Check_OBTEREL_InvalidBSLData))
        groupChecks.Add(New InspectCheckData(groupName, 32, "5. Baseline Summary Alignment", AddressOf Model.Check_OBTEREL_BSLSummAlign))
        groupChecks.Add(New InspectCheckData(groupName, 33, "6. Split Tasks", AddressOf Model.Check_OBTEREL_SplitTasks))
        groupChecks.Add(New InspectCheckData(groupName, 34, "7. Effort Driven", AddressOf Model.Check_OBTEREL_EffortDriven))
        groupChecks.Add(New InspectCheckData(groupName, 35, "8. Unknown EVT", AddressOf Model.Check_OBTEREL_UnknownEVT))
        groupChecks.Add(New InspectCheckData(groupName, 36, "9. Constraint On Completed Tasks", AddressOf Model.Check_OBTEREL_ConstraintCompl))
        groupChecks.Add(New InspectCheckData(groupName, 37, "10. Constraint On Summary Tasks", AddressOf Model.Check_OBTEREL_ConstraintSumm))
        groupChecks.Add(New InspectCheckData(groupName, 38, "11. Consecutive Constraints", AddressOf Model.Check_OBTEREL_ConsecConst))
        groupChecks.Add(New InspectCheckData(groupName, 39, "12. SNET within 1WK of Pred Finish", AddressOf Model.Check_OBTEREL_SNET1WK))
        groupChecks.Add(New InspectCheckData(groupName, 40, "13. SNET Not Pushing", AddressOf Model.Check_OBTEREL_SNETPush))
        groupChecks.Add(New InspectCheckData(groupName, 41, "14. ? Durations", AddressOf Model.Check_OBTEREL_QDurs))
        groupChecks.Add(New InspectCheckData(groupName, 42, "15. Non-Fixed Duration Types", AddressOf Model.Check_OBTEREL_NonFixDurs))
        groupChecks.Add(New InspectCheckData(groupName, 43, "16. Elapsed Durations", AddressOf Model.Check_OBTEREL_ElapsedDurs))
        groupChecks.Add(New InspectCheckData(groupName, 44, "17. Non-Day Duration Types", AddressOf Model.Check_OBTEREL_NonDayDurs))
        groupChecks.Add(New InspectCheckData(groupName, 45, "18. Fractional Durations", AddressOf Model.Check_OBTEREL_FractionDurs))
        groupChecks.Add(New InspectCheckData(groupName, 46, "19. Resources Assigned In Project", AddressOf Model.Check_OBTEREL_RscAssigned))
        groupChecks.Add(New InspectCheckData(groupName, 47, "20. Inactive Tasks", AddressOf Model.Check_OBTEREL_InactiveTasks))
        groupChecks.Add(New InspectCheckData(groupName, 48, "21. Manually Scheduled Tasks", AddressOf Model.Check_OBTEREL_ManSched))
        groupChecks.Add(New InspectCheckData(groupName, 49, "22. Multiple Calendars", AddressOf Model.Check_OBTEREL_MultiCals))
        groupChecks.Add(New InspectCheckData(groupName, 50, "23. Inconsistent %C Progress", AddressOf Model.Check_OBTEREL_InconsistentProgress))
        groupChecks.Add(New InspectCheckData(groupName, 51, "24. Planning Package with Actual Start", AddressOf Model.Check_OBTEREL_PPwithAS))
        groupChecks.Add(New InspectCheckData(groupName, 52, "25. Empty Tasks", AddressOf Model.Check_OBTEREL_EmptyTasks))
        groupChecks.Add(New InspectCheckData(groupName, 53, "26. Duplicate Task Names", AddressOf Model.Check_OBTEREL_DuplicateTaskNames))
        groupChecks.Add(New InspectCheckData(groupName, 54, "27. Multi-Level EVTs Assigned", AddressOf Model.Check_OBTEREL_MultiLevelEVT))

        For Each check In groupChecks

            check.Tag = ColumnLetter(tagNumber)
            tagNumber += 1

        Next

        CheckGroups.Add(InspectScheduleView_OBTEREL, groupChecks)

        For Each check In groupChecks

            CheckGroups(InspectScheduleView_All).Add(check)

        Next

    End Sub

    ''' <summary>
    ''' Swaps the bound collection, then clears IsAllSelected. Through its setter this deselects
    ''' every check in the new group. Because checks are shared with the All group, switching views
    ''' also clears selections made in the other view.
    ''' </summary>
    Private Sub SetChecksItemsSource(index As ViewManagerViews)
        Checks = CheckGroups(index)
        IsAllSelected = False
    End Sub

    ''' <summary>
    ''' Cancels the source created by the latest run or export. A cancel before any run marks only
    ''' the constructor's source, and the next run replaces it anyway.
    ''' </summary>
    Private Sub CancelRun()
        _cancelTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Ignored when there is no check, while a run is active, or when Count is "0" or "-". "-" is
    ''' the value left by the constructor and by ResetDefaults, so checks that have not run are
    ''' skipped.
    ''' </summary>
    Private Sub FilterForCheck(check As InspectCheckData)
        If check Is Nothing OrElse IsRunning OrElse (check.Count = "0" Or check.Count = "-") Then Return

        If InEditMode(ProjectApp) Then
            Message.ShowMessage(New ShowMessageBoxArgs("Please exit Task Edit mode before filtering for a check result.",
                                                       "Inspect Schedule",
                                                       Forms.MessageBoxButtons.OK,
                                                       Forms.MessageBoxIcon.Exclamation),
                                ViewWindow)
            Return
        End If

        ' The model receives the check's Tag, such as "B" for UniqueID 1, and not the check
        ' object.
        Model.ViewCheckResult(check.Tag)

    End Sub

    Private Sub Close()
        ViewWindow.Close()
    End Sub

    ''' <summary>
    ''' ProgressMaximum is set to total, so ProgressValue works out to current itself. For example,
    ''' 3 of 10 gives 3/10*10 = 3. The division is floating point, and the result is converted to
    ''' Integer.
    ''' </summary>
    Public Sub UpdateProgress(current As Integer, total As Integer, status As String)

        ' With no window or dispatcher, the values are set directly, and a total of 0 gives a
        ' value of 0.
        If ViewWindow?.Dispatcher Is Nothing Then
            ProgressMaximum = total
            If ProgressMaximum = 0 Then
                ProgressValue = 0
            Else
                ProgressValue = current / total * ProgressMaximum
            End If
            StatusText = status
        Else
            ' Invoke is synchronous at Background priority, so a worker-thread caller waits until
            ' the UI thread has applied the values. This branch has no zero check, so callers pass
            ' a positive total, as the IsRunning setter does with 1.
            ViewWindow.Dispatcher.Invoke(
                System.Windows.Threading.DispatcherPriority.Background,
                New Action(Sub()
                               ProgressMaximum = total
                               ProgressValue = current / total * ProgressMaximum
                               StatusText = status
                           End Sub)
        )
        End If

    End Sub

    ''' <summary>
    ''' One check row. Display fields are strings bound to the grid, CheckLogic is the model routine
    ''' that computes the result, and the routine writes its results back onto this same object.
    ''' Tag, CheckLogic, Denom, UniqueID, ExcludeCode and CustomColumns raise no change
    ''' notification, so the view does not refresh if they change after binding.
    ''' </summary>
    Public Class InspectCheckData
        Inherits ObservableObject

        Private _groupName As String
        Private _selected As Boolean
        Private _name As String
        Private _count As String
        Private _denom As Long
        Private _score As Boolean?
        Private _altCountScore As Boolean?
        Private _excluded As String
        Private _percent As String
        Private _goal As String
        Private _tag As String
        Private _tooltip As String
        Private _checkLogic As Action(Of InspectCheckData)

        Private _UniqueID As Long
        Private _ExcludeCode As String
        Private _CustomColumns As List(Of ProjFieldData)

        ''' <summary>
        ''' Called on every check in the current group before a run. Clearing both scores makes
        ''' CheckHasRun False. Denom and CustomColumns keep their values.
        ''' </summary>
        Public Sub ResetDefaults()
            Score = Nothing
            AltCountScore = Nothing
            Count = "-"
            Tooltip = ""

            ' OBTEREL checks have no Excluded, Percent or Goal values, so those are not reset.
            If GroupName.IndexOf("OBTEREL") = -1 Then
                Excluded = "-"
                Percent = "-%"
                Goal = "-"
            End If

        End Sub

        Public Property UniqueID As Long
            Get
                Return _UniqueID
            End Get
            Set(value As Long)
                _UniqueID = value
            End Set
        End Property

        ''' <summary>
        ''' For OBTEREL checks, Excluded, Percent and Goal stay Nothing. Other groups start with the
        ''' placeholder "-" and "-%".
        ''' </summary>
        Sub New(groupName As String, uniqueID As Long, name As String, checkLogic As Action(Of InspectCheckData), Optional excludedCode As String = "")

            Me.Name = name
            Me.CheckLogic = checkLogic
            Me.GroupName = groupName
            Me.Tag = Tag
            Score = Nothing
            Count = "-"
            Me.ExcludeCode = excludedCode
            Me.UniqueID = uniqueID

            ' For OBTEREL checks, Excluded, Percent and Goal are never set here.
            If groupName.IndexOf("OBTEREL") = -1 Then
                Excluded = "-"
                Percent = "-%"
                Goal = "-"
            End If

        End Sub

        Public Property Tooltip As String
            Get
                Return _tooltip
            End Get
            Set(value As String)
                _tooltip = value
                OnPropertyChanged("Tooltip")
            End Set
        End Property

        Public Property GroupName As String
            Get
                Return _groupName
            End Get
            Set(value As String)
                _groupName = value
                OnPropertyChanged("GroupName")
            End Set
        End Property

        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                _selected = value
                OnPropertyChanged("Selected")
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Property Count As String
            Get
                Return _count
            End Get
            Set(value As String)
                _count = value
                OnPropertyChanged("Count")
            End Set
        End Property

        Public Property Percent As String
            Get
                Return _percent
            End Get
            Set(value As String)
                _percent = value
                OnPropertyChanged("Percent")
            End Set
        End Property

        Public Property Goal As String
            Get
                Return _goal
            End Get
            Set(value As String)
                _goal = value
                OnPropertyChanged("Goal")
            End Set
        End Property

        Public Property Excluded As String
            Get
                Return _excluded
            End Get
            Set(value As String)
                _excluded = value
                OnPropertyChanged("Excluded")
            End Set
        End Property

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                _tag = value
            End Set
        End Property

        Public Property CheckLogic As Action(Of InspectCheckData)
            Get
                Return _checkLogic
            End Get
            Set(value As Action(Of InspectCheckData))
                _checkLogic = value
            End Set
        End Property

        Public Property Denom As Long
            Get
                Return _denom
            End Get
            Set(value As Long)
                _denom = value
            End Set
        End Property

        Public Property Score As Boolean?
            Get
                Return _score
            End Get
            Set(value As Boolean?)
                _score = value
                OnPropertyChanged("Score")
            End Set
        End Property

        Public Property AltCountScore As Boolean?
            Get
                Return _altCountScore
            End Get
            Set(value As Boolean?)
                _altCountScore = value
                OnPropertyChanged("AltCountScore")
            End Set
        End Property

        Public Property ExcludeCode As String
            Get
                Return _ExcludeCode
            End Get
            Set(value As String)
                _ExcludeCode = value
            End Set
        End Property

        Public Property CustomColumns As List(Of ProjFieldData)
            Get
                Return _CustomColumns
            End Get
            Set(value As List(Of ProjFieldData))
                _CustomColumns = value
            End Set
        End Property

        ''' <summary>
        ''' True once the check logic has set either Score or AltCountScore. ResetDefaults makes it
        ''' False again.
        ''' </summary>
        Public ReadOnly Property CheckHasRun As Boolean
            Get
                Return Score.HasValue OrElse AltCountScore.HasValue
            End Get
        End Property

        ''' <summary>
        ''' Passes itself to the logic, so the results land on this instance. With no logic, this
        ''' does nothing.
        ''' </summary>
        Public Sub RunCheck()

            If CheckLogic IsNot Nothing Then

                CheckLogic.Invoke(Me)

            End If

        End Sub

        ''' <summary>
        ''' A True AltCountScore gives PASS. Otherwise, Score True gives PASS and Score False gives
        ''' FAIL. A Count that is not numeric, such as "-", is reported as 0. Total comes from
        ''' Denom.
        ''' </summary>
        Public Function GetSummaryData() As CheckSummaryData

            Dim data As New CheckSummaryData With {
                .Name = Name,
                .Result = If(AltCountScore = True, "PASS", If(Score, "PASS", "FAIL")),
                .Count = If(IsNumeric(Count), Count, 0),
                .Total = Denom,
                .Percentage = Percent,
                .Goal = Goal
            }

            Return data

        End Function

    End Class

    ''' <summary>
    ''' Async Sub started from RunCommand. It checks for Project edit mode first, then the IsRunning
    ''' flag, so a second click during a run does nothing. Only the current group's checks are reset
    ''' and handed to the model. The window is forced topmost for the run, and the earlier setting
    ''' is restored in Finally, even when the run throws or is cancelled.
    ''' </summary>
    Private Async Sub RunChecks()

        If InEditMode(ProjectApp) Then
            Message.ShowMessage(New ShowMessageBoxArgs("Please exit Edit Mode (focused edits in Project) before running the Inspect Schedule.",
                                                       "Inspect Schedule",
                                                       Forms.MessageBoxButtons.OK,
                                                       Forms.MessageBoxIcon.Exclamation),
                                ViewWindow)
            Return
        End If

        If IsRunning Then Return
        IsRunning = True

        For Each check In Checks
            check.ResetDefaults()
        Next

        Model.Settings = SettingsProfile

        Model.Checks = Checks
        Model.UseExclusions = UseExclusions
        Dim currentTopMost = WindowTopmost
        WindowTopmost = True

        ' A fresh source per run, so a cancel from an earlier run does not carry over.
        _cancelTokenSource = New CancellationTokenSource

        Try

            ' Model.RunChecks runs on a thread-pool thread. UpdateProgress uses the window's
            ' dispatcher, so it can be called from that thread.
            Await Task.Run(Sub() Model.RunChecks(_cancelTokenSource.Token))

        Finally

            IsRunning = False
            WindowTopmost = currentTopMost

        End Try

    End Sub

    ''' <summary>
    ''' Same guards, model setup and topmost handling as RunChecks. It does not call ResetDefaults,
    ''' so the checks reach the model with whatever values they currently hold.
    ''' </summary>
    Private Async Sub RunExport()

        If InEditMode(ProjectApp) Then
            Message.ShowMessage(New ShowMessageBoxArgs("Please exit Edit Mode (focused edits in Project) before exporting the Inspect Schedule results.",
                                                       "Inspect Schedule",
                                                       Forms.MessageBoxButtons.OK,
                                                       Forms.MessageBoxIcon.Exclamation),
                                ViewWindow)
            Return
        End If

        If IsRunning Then Return

        Dim currentTopMost As Boolean = WindowTopmost
        IsRunning = True

        Model.Settings = SettingsProfile
        Model.Checks = Checks
        Model.UseExclusions = UseExclusions
        _cancelTokenSource = New CancellationTokenSource
        WindowTopmost = True

        Try

            ' The token is read from the field when the task starts, after the new source has been
            ' assigned above.
            Await Task.Run(Sub() Model.RunExport(_cancelTokenSource.Token))

        Finally

            IsRunning = False
            WindowTopmost = currentTopMost

        End Try

    End Sub

End Class
End Namespace
