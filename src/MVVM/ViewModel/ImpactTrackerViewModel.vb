Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.MSProject
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports Office = Microsoft.Office.Core
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM

Namespace MVVM.ViewModel
    Public Class ImpactTrackerViewModel
        Inherits ObservableObject

        ''' <summary>
        ''' Builds the per-profile settings folder by joining the add-in's app-data base path with
        ''' the current profile name, so each profile keeps its own tracked-task list.
        ''' </summary>
        Private ReadOnly Property SettingsFilePath As String
            Get
                Return IO.Path.Combine(Common.AppDataBasePath, CurrentProfileName)
            End Get
        End Property
        Private ReadOnly Property SettingsFileName As String
            Get
                Return "4.xml"
            End Get
        End Property
        ''' <summary>
        ''' A new FileInfo is built on every access, so after CurrentProfileName changes, the next
        ''' read or save goes to the new profile's folder with no extra bookkeeping.
        ''' </summary>
        Private ReadOnly Property SettingsFile As IO.FileInfo
            Get
                Return New IO.FileInfo(IO.Path.Combine(SettingsFilePath, SettingsFileName))
            End Get
        End Property

        Private _title As String = "Task Impact Watcher"
        ''' <summary>
        ''' Seeded from the add-in's active profile when the instance is created; the constructor
        ''' assigns it again through the property setter, and only that assignment loads the
        ''' settings.
        ''' </summary>
        Private _currentProfileName As String = AddinModule.CurrentInstance.CurrentProfileName

        ''' <summary>
        ''' Polled every second from the constructor; its Elapsed handler only mirrors the host's
        ''' calculation mode into IsProjectCalcOff.
        ''' </summary>
        Private WithEvents _calculationCheckTimer As Timers.Timer

        Private _viewWindow As View.ImpactTrackerView
        ''' <summary>
        ''' Cached host application used for date formatting and date differences;
        ''' ValidateEnvironment reassigns it from the add-in on every update or reset.
        ''' </summary>
        Private _objProject As MSProject.Application
        Private _projectAppEvents As ADXProjectAppEvents

        ''' <summary>
        ''' Handlers are kept in fields so RemoveHandlersAndCleanup can pass the same delegate
        ''' instances to RemoveHandler; a freshly built delegate would not detach the one that was
        ''' attached.
        ''' </summary>
        Private _viewClosingHandler As New CancelEventHandler(AddressOf RemoveHandlersAndCleanup)
        Private _projectCalculateHandler As New ADXHostActiveObject_EventHandler(AddressOf OnProjectCalculate)
        ''' <summary>
        ''' Undo and redo reuse OnProjectCalculate, so undoing an edit recomputes impacts just as a
        ''' recalculation does.
        ''' </summary>
        Private _projectUndoRedoHandler As New ADXProjectOnUndoOrRedo_EventHandler(AddressOf OnProjectCalculate)
        ''' <summary>
        ''' Picking a profile in the ribbon dropdown routes through the CurrentProfileName setter,
        ''' which reloads that profile's saved list and window settings.
        ''' </summary>
        Private _settingsRibbonOnActionHandler As New ADXRibbonOnActionSelected_EventHandler(Sub()
                                                                                                 'Set new profile name
                                                                                                 CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
                                                                                             End Sub)

        ''' <summary>
        ''' Holds the settings last read or written; SaveTaskImpactSettings points its
        ''' TaskImpactList at the live collection before each save.
        ''' </summary>
        Private _settings As TaskImpactSettings
        Private _settingsProfileFile As IO.FileInfo

#Region "Input Binding Variables"
        Private _uidInput As String
        Private _isAllSelected As Boolean
        Private _isAnyItemSelected As Boolean
        Private _isProjectCalcOff As Boolean
        ''' <summary>
        ''' Set to False while SetIsAllSelected writes IsAllSelected, so deriving the header
        ''' checkbox state from the rows does not push that state back onto every row.
        ''' </summary>
        Private _allowIsAllToggle As Boolean
        Private _windowTopmost As Boolean
#End Region

#Region "Data Collection Variables"
        Private _selectedData As TaskImpactData
        Private _taskImpactList As ObservableCollection(Of TaskImpactData)
        Private _SettingsProfile As SettingsViewModel.SettingsProfile
#End Region

#Region "Commands"
        Private _addCommand As RelayCommand
        Private _removeCommand As RelayCommand
        Private _refreshCommand As RelayCommand
        Private _resetCommand As RelayCommand
#End Region

#Region "Public Properties"

        Public Property SettingsProfile As SettingsViewModel.SettingsProfile
            Get
                Return _SettingsProfile
            End Get
            Set(value As SettingsViewModel.SettingsProfile)
                _SettingsProfile = value
            End Set
        End Property

        Public Property WindowTopmost As Boolean
            Get
                Return _windowTopmost
            End Get
            Set(value As Boolean)
                _windowTopmost = value
                OnPropertyChanged(NameOf(WindowTopmost))
            End Set
        End Property

        Public Property IsAnyItemSelected As Boolean
            Get
                Return _isAnyItemSelected
            End Get
            Set(value As Boolean)
                _isAnyItemSelected = value
                OnPropertyChanged(NameOf(IsAnyItemSelected))
            End Set
        End Property

        Public Property IsProjectCalcOff As Boolean
            Get
                Return _isProjectCalcOff
            End Get
            Set(value As Boolean)
                _isProjectCalcOff = value
                OnPropertyChanged(NameOf(IsProjectCalcOff))
            End Set
        End Property

        Public Property CurrentProfileName As String
            Get
                Return _currentProfileName
            End Get
            Set(value As String)
                ' Each assignment, including the one in the constructor, rebuilds the tracked list
                ' from the new profile's file and then refreshes the profile options and window
                ' topmost flag.
                _currentProfileName = value
                OnPropertyChanged(NameOf(CurrentProfileName))
                ' Must run after ViewWindow and the host application are set, because loading
                ' re-resolves each saved Unique ID against the active project and rebinds the
                ' view's grid.
                LoadSettings()
                SettingsProfile = Common.GetSettingsProfile()
                If SettingsProfile IsNot Nothing Then WindowTopmost = SettingsProfile.ShowWindowsOnTop
            End Set
        End Property

        Public Property UidInput As String
            Get
                Return _uidInput
            End Get
            Set(value As String)
                _uidInput = value
                OnPropertyChanged(NameOf(UidInput))
            End Set
        End Property

        Public Property IsAllSelected As Boolean
            Get
                Return _isAllSelected
            End Get
            Set(value As Boolean)
                _isAllSelected = value
                OnPropertyChanged(NameOf(IsAllSelected))

                ' A user click on the header checkbox arrives here with the flag True and is
                ' copied onto every row; internal recalculation arrives with it False and stops
                ' after notifying.
                If Not _allowIsAllToggle Then Exit Property
                ToggleAllSelection(value)
            End Set
        End Property

        Public Property AddCommand As RelayCommand
            Get
                Return _addCommand
            End Get
            Set(value As RelayCommand)
                _addCommand = value
                OnPropertyChanged(NameOf(AddCommand))
            End Set
        End Property

        Public Property RemoveCommand As RelayCommand
            Get
                Return _removeCommand
            End Get
            Set(value As RelayCommand)
                _removeCommand = value
                OnPropertyChanged(NameOf(RemoveCommand))
            End Set
        End Property

        Public Property RefreshCommand As RelayCommand
            Get
                Return _refreshCommand
            End Get
            Set(value As RelayCommand)
                _refreshCommand = value
                OnPropertyChanged(NameOf(RefreshCommand))
            End Set
        End Property

        Public Property ResetCommand As RelayCommand
            Get
                Return _resetCommand
            End Get
            Set(value As RelayCommand)
                _resetCommand = value
                OnPropertyChanged(NameOf(ResetCommand))
            End Set
        End Property

        Public Property SelectedData As TaskImpactData
            Get
                Return _selectedData
            End Get
            Set(value As TaskImpactData)
                _selectedData = value
                OnPropertyChanged(NameOf(SelectedData))
            End Set
        End Property

        Public Property TaskImpactList As ObservableCollection(Of TaskImpactData)
            Get
                Return _taskImpactList
            End Get
            Set(value As ObservableCollection(Of TaskImpactData))
                _taskImpactList = value
                OnPropertyChanged(NameOf(TaskImpactList))
            End Set
        End Property

        Public Property ViewWindow As View.ImpactTrackerView
            Get
                Return _viewWindow
            End Get
            Set(value As View.ImpactTrackerView)
                ' Closing is wired here as soon as the view is assigned; AddHandlers attaches the
                ' same handler field again during construction.
                _viewWindow = value

                'Add view specific events
                AddHandler _viewWindow.Closing, _viewClosingHandler
            End Set
        End Property

#End Region

#Region "Constructors and Class Methods"

        ''' <summary>
        ''' Reads the profile's file first and then rebuilds rows from its saved list; if reading
        ''' fails, whatever _settings held before is what gets loaded.
        ''' </summary>
        Private Sub LoadSettings()
            ReadTaskImpactSettings()
            LoadTaskImpactList(_settings?.TaskImpactList)
        End Sub

        ''' <summary>
        ''' With AutoReset on, this fires once per second for as long as the timer exists and sets
        ''' IsProjectCalcOff to True only when Project's calculation mode is manual.
        ''' </summary>
        Private Sub TimerTick(sender As Object, e As EventArgs) Handles _calculationCheckTimer.Elapsed
            IsProjectCalcOff = (_objProject.Calculation = PjCalculation.pjManual)
        End Sub

        ''' <summary>
        ''' Order matters here: the host must be cached and the view assigned before
        ''' CurrentProfileName is set, because loading resolves tasks through _objProject and
        ''' touches the view's grid and CheckAll box.
        ''' </summary>
        Public Sub New(view As View.ImpactTrackerView)
            'Cache projectView
            _objProject = AddinModule.CurrentInstance.HostApplication
            ViewWindow = view
            CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName

            'Initialize commands
            AddCommand = New RelayCommand(Sub(param As Object)
                                              ' A negative parameter makes AddUID read and
                                              ' duplicate-check the typed UidInput; a zero or
                                              ' positive one is used directly as a Unique ID
                                              ' without the duplicate check.
                                              AddUID(CLng(param))
                                          End Sub)
            RemoveCommand = New RelayCommand(Sub() RemoveUID())
            RefreshCommand = New RelayCommand(Sub() CalculateProject())
            ResetCommand = New RelayCommand(Sub() ResetImpacts())

            ' Enabled only after the initial load, so rows added during construction cannot
            ' trigger a select-all cascade through IsAllSelected.
            _allowIsAllToggle = True

            _projectAppEvents = AddinModule.CurrentInstance.adxProjectEvents

            ' Interval is in milliseconds, so 1000 polls the calculation mode once a second; Start
            ' begins the polling immediately.
            _calculationCheckTimer = New Timer()
            _calculationCheckTimer.Interval = 1000
            _calculationCheckTimer.AutoReset = True
            _calculationCheckTimer.Start()

            'Add event handlers
            AddHandlers()
        End Sub

        Private Sub CalculateProject()
            ' Project rejects recalculation while a cell is being edited, so the user is warned
            ' and nothing is calculated; a completed calculation then raises ProjectCalculate,
            ' which updates the impacts.
            If Common.InEditMode(AddinModule.CurrentInstance.HostApplication) Then
                Dim msgArgs As New ShowMessageBoxArgs(
                    "Please exit Edit Mode (focused edits in Project) before calculating the Project file.",
                    _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Warning)
                Message.ShowMessage(msgArgs, ViewWindow)
                Exit Sub
            End If

            AddinModule.CurrentInstance.HostApplication?.CalculateProject()
        End Sub

        Private Sub AddHandlers()
            AddHandler _projectAppEvents.ProjectCalculate, _projectCalculateHandler
            AddHandler _projectAppEvents.OnUndoOrRedo, _projectUndoRedoHandler
            AddHandler ViewWindow.Closing, _viewClosingHandler

            ' The ribbon profile dropdown is a shared add-in control, so this subscription has to
            ' be removed when the window closes.
            AddHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        End Sub

        ''' <summary>
        ''' Runs as the view's Closing handler; it detaches every subscription made in AddHandlers
        ''' and stops the poll timer so the closed window no longer reacts to host events.
        ''' </summary>
        Private Sub RemoveHandlersAndCleanup()
            RemoveHandler _projectAppEvents.ProjectCalculate, _projectCalculateHandler
            RemoveHandler _projectAppEvents.OnUndoOrRedo, _projectUndoRedoHandler
            RemoveHandler ViewWindow.Closing, _viewClosingHandler

            RemoveHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler

            ' Guards against a second run after the timer has already been stopped and cleared.
            If _calculationCheckTimer Is Nothing Then Exit Sub
            _calculationCheckTimer.Stop()
            _calculationCheckTimer = Nothing
        End Sub

        ''' <summary>
        ''' Each row's Selected setter recalculates the header and any-selected flags; the
        ''' _allowIsAllToggle guard inside SetIsAllSelected keeps that from recursing back into this
        ''' loop.
        ''' </summary>
        Private Sub ToggleAllSelection(isChecked As Boolean)
            ' Iterate through all items in the collection and set the IsSelected property
            For Each dp As TaskImpactData In TaskImpactList
                dp.Selected = isChecked
            Next
        End Sub

        ''' <summary>
        ''' Shared target for both the calculate and the undo/redo events, neither of which passes
        ''' data that the update needs.
        ''' </summary>
        Private Sub OnProjectCalculate()
            UpdateImpacts()
        End Sub

        ''' <summary>
        ''' Saved rows carry only their Unique ID, so each one is rebuilt through AddUID from the
        ''' live task; the baselines are therefore the task's dates at load time, not the dates at
        ''' the moment it was first tracked.
        ''' </summary>
        Private Sub LoadTaskImpactList(list As ObservableCollection(Of TaskImpactData))
            'reinitialize the list
            TaskImpactList = New ObservableCollection(Of TaskImpactData)

            'Go through saved settings and add any task identified there to the data list
            If list IsNot Nothing Then
                ' Goes through the non-negative path of AddUID, so unresolved IDs become
                ' placeholder rows instead of warnings and repeated IDs are not filtered out.
                For Each item As TaskImpactData In list
                    Me.AddUID(item.Uid)
                Next

                'Save settings
                SaveTaskImpactSettings()
            End If

            ' Clearing ItemsSource first makes the grid drop its old binding and attach to the
            ' newly created collection instance.
            ViewWindow.dgvImpacts.ItemsSource = Nothing
            ViewWindow.dgvImpacts.ItemsSource = TaskImpactList
        End Sub

        ''' <summary>
        ''' Re-baselines each selected row: its original and previous dates become the task's
        ''' current dates and both impacts return to zero.
        ''' </summary>
        Private Sub ResetImpacts()
            Dim objProj As Project = Nothing
            Dim tasks As Tasks = Nothing
            Dim task As Task = Nothing

            If Not ValidateEnvironment(objProj, tasks) Then Exit Sub

            ' Count is read once, which is valid because each pass removes one row and inserts one
            ' row, so the length never changes.
            For x = 0 To TaskImpactList.Count - 1
                Dim impactItem As TaskImpactData = TaskImpactList(x)
                If Not impactItem.Selected Then Continue For
                Try
                    ' Rows whose ID no longer resolves in the active project, such as
                    ' placeholders, are left untouched.
                    task = tasks.UniqueID(impactItem.Uid)
                Catch ex As Exception
                    'Skip if cant find
                    Continue For
                End Try

                ' The new row copies the header checkbox state; the next line then forces it
                ' selected and, with events enabled, refreshes the header and any-selected flags.
                Dim updatedItem As TaskImpactData = InitializeItemFromTask(task)
                updatedItem.Selected = True
                ' Remove followed by Insert at the same index keeps the row's position in the grid
                ' while replacing the object, so every bound column refreshes.
                TaskImpactList.Remove(impactItem)
                TaskImpactList.Insert(x, updatedItem)
            Next
        End Sub

        ''' <summary>
        ''' The default of -1 marks a manual add from the input box, which is parsed and checked for
        ''' duplicates; zero and positive values come from saved settings or the command parameter.
        ''' </summary>
        Private Sub AddUID(Optional paramUid As Long = -1)

            Dim task As MSProject.Task
            Dim objProj As Project = Nothing
            Dim newTaskImpactData As New TaskImpactData

            If paramUid < 0 Then
                task = GetAndValidateUID(UidInput, objProj, True)
            Else
                task = GetAndValidateUID(CStr(paramUid), objProj, False)
            End If

            ' For a manual add, a non-numeric entry, a duplicate and a missing task all return
            ' Nothing and produce this one warning; for example, typing "12" while 12 is already
            ' tracked shows it.
            If task Is Nothing And paramUid < 0 Then
                Dim msgArgs As New ShowMessageBoxArgs(
                    "Unique IDs must exist in the active project.",
                    _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Warning)
                Message.ShowMessage(msgArgs, ViewWindow)
                Exit Sub
            ElseIf task Is Nothing And paramUid >= 0 Then
                newTaskImpactData.Uid = CInt(paramUid)
                newTaskImpactData.ViewModel = Me
                newTaskImpactData.Name = "Could not be found in the active project."
                TaskImpactList.Add(newTaskImpactData)
                Exit Sub
            End If

            newTaskImpactData = InitializeItemFromTask(task)
            TaskImpactList.Add(newTaskImpactData)

            ' Only rows that resolve to a task reach this save. During a load, placeholders added
            ' after it are written by the save at the end of LoadTaskImpactList.
            SaveTaskImpactSettings()

            ' The input box is cleared only after a successful manual add, so a rejected entry
            ' stays visible to correct.
            If paramUid < 0 Then UidInput = ""
        End Sub

        ''' <summary>
        ''' Creates a row whose baseline is the task's current state: original, previous and current
        ''' dates are all equal and both impacts are zero.
        ''' </summary>
        Private Function InitializeItemFromTask(task As Task) As TaskImpactData
            ' Passing 0 yields a space, which GetImpactImage maps to the neutral image for a fresh
            ' row.
            Dim prepend As Char = GetPrependChar(0)
            Dim objProj As Project = task.Parent
            Dim impactData As New TaskImpactData

            ' ViewModel has to be set before Selected, because the Selected setter calls back into
            ' the view model.
            With impactData
                .ViewModel = Me
                ' Suppresses only the header-checkbox recalculation while the initial state is
                ' copied from CheckAll; SetIsAnySelected still runs.
                .IgnoreSelectedEvents = True
                .Selected = ViewWindow.CheckAll.IsChecked.Value
                .IgnoreSelectedEvents = False
                .ID = task.ID
                .Uid = task.UniqueID
                .Name = task.Name
                .Start = CDate(task.Start)
                .OriginalStart = CDate(task.Start)
                .PreviousEditStart = CDate(task.Start)
                ' Dates are formatted with the host's default date format so the grid matches how
                ' Project itself shows dates.
                .StartText = _objProject.DateFormat(.Start, _objProject.DefaultDateFormat)
                .Finish = CDate(task.Finish)
                .OriginalFinish = CDate(task.Finish)
                .PreviousEditFinish = CDate(task.Finish)
                .FinishText = _objProject.DateFormat(.Finish, _objProject.DefaultDateFormat)
                .TotalImpact = 0
                .LastEditImpact = 0
                .TotalImpactText = CStr(prepend) & Common.FormatDuration(.TotalImpact, objProj)
                .LastEditImpactText = CStr(prepend) & Common.FormatDuration(.LastEditImpact, objProj)
            End With

            Return impactData
        End Function

        ''' <summary>
        ''' Runs after each calculation, undo or redo; it recomputes every resolvable row against
        ''' its baselines and then resizes the columns to fit the new texts.
        ''' </summary>
        Private Sub UpdateImpacts()
            Dim objProj As Project = Nothing
            Dim tasks As Tasks = Nothing

            ' Returns early when the list is empty, which also keeps SetColumnWidths from running
            ' with no rows to measure.
            If Not ValidateEnvironment(objProj, tasks) Then Exit Sub

            Dim task As MSProject.Task
            Dim impact As Long
            Dim prepend As Char

            For Each dataItem In TaskImpactList
                Try
                    task = tasks.UniqueID(dataItem.Uid)
                Catch ex As Exception
                    'Skip if cant find
                    Continue For
                End Try

                With dataItem
                    .ViewModel = Me
                    .ID = task.ID
                    .Name = task.Name
                    .Start = CDate(task.Start)
                    .Finish = CDate(task.Finish)
                    .StartText = _objProject.DateFormat(.Start, _objProject.DefaultDateFormat)
                    .FinishText = _objProject.DateFormat(.Finish, _objProject.DefaultDateFormat)
                    'Impacts
                    impact = CLng(FlexProjectDateDiff(.OriginalFinish, .Finish))
                    prepend = GetPrependChar(impact)
                    .TotalImpact = impact
                    .TotalImpactText = CStr(prepend) & Common.FormatDuration(impact, objProj)
                    ' The extra spaces after "To:" line its date up under the "From:" date in the
                    ' tooltip.
                    .TotalImpactToolTip = $"From: {.OriginalFinish}{vbCrLf}To:     {.Finish}"

                    ' A change is judged against the dates seen at the previous update, not
                    ' against the original baseline.
                    .StartChanged = (.Start <> .PreviousEditStart)
                    If .StartChanged Then
                        ' Built before PreviousEditStart is overwritten, so the tooltip still
                        ' shows the value before this edit.
                        .StartTooltip = $"Original Start: {.OriginalStart}{vbCrLf}Previous Start: {.PreviousEditStart}"
                        .PreviousEditStart = .Start
                    End If

                    ' When the finish did not move, LastEditImpact and its text keep the values
                    ' from the last update in which it did.
                    .FinishChanged = (.Finish <> .PreviousEditFinish)
                    If .FinishChanged Then
                        'Impacts
                        impact = CLng(FlexProjectDateDiff(.PreviousEditFinish, .Finish))
                        prepend = GetPrependChar(impact)
                        .LastEditImpact = impact
                        .LastEditImpactText = CStr(prepend) & Common.FormatDuration(impact, objProj)
                        .LastEditImpactToolTip = $"From: {.PreviousEditFinish}{vbCrLf}To:     {.Finish}"

                        .FinishTooltip = $"Original Finish: {.OriginalFinish}{vbCrLf}Previous Finish: {.PreviousEditFinish}"
                        ' Advancing the previous finish afterwards makes the next update measure
                        ' only the edit that comes after it.
                        .PreviousEditFinish = .Finish
                    End If
                End With
            Next
            SetColumnWidths()
        End Sub

        ''' <summary>
        ''' Sizes each non-star column to the widest of its cell texts and its MinWidth; value k of
        ''' GetAllColumnDisplayValues is measured against grid column k+1, so column 0 is never
        ''' sized here.
        ''' </summary>
        Private Sub SetColumnWidths()
            ' Step 1: Calculate the max width for each column
            Dim columnMaxWidths As New List(Of Double)
            Dim currentWidth As Double
            Dim currentColumnIndex As Integer
            Dim grid As DataGrid = ViewWindow.dgvImpacts
            Dim fontSize As Double = ViewWindow.dgvImpacts.FontSize
            Dim minWidth As Double

            ' With seven display values per row, columnMaxWidths ends with seven entries, one for
            ' each of grid columns 1 through 7.
            For Each Item As TaskImpactData In TaskImpactList
                currentColumnIndex = 0
                For Each Value As String In Item.GetAllColumnDisplayValues

                    minWidth = grid.Columns(currentColumnIndex + 1).MinWidth
                    ' Measuring at one point above the grid's font size leaves a little room so
                    ' the text is not clipped at the cell edge.
                    currentWidth = Common.MeasureTextWidth(ViewWindow, Value, fontSize + 1)

                    ' The first row fills each slot; later rows keep the largest of their own
                    ' width, the running maximum and the column's MinWidth.
                    If currentColumnIndex > columnMaxWidths.Count - 1 Then
                        columnMaxWidths.Add(Math.Max(currentWidth, minWidth))
                    Else
                        columnMaxWidths(currentColumnIndex) = {currentWidth, columnMaxWidths(currentColumnIndex),
                            grid.Columns(currentColumnIndex + 1).MinWidth}.Max()
                    End If

                    currentColumnIndex += 1
                Next
            Next

            ' Step 2: Apply the calculated width to each column
            For i As Integer = 1 To grid.Columns.Count - 1
                ' Star-sized columns share the remaining space, so they are skipped and keep their
                ' proportional width.
                If grid.Columns(i).Width.IsStar Then Continue For
                grid.Columns(i).Width = New DataGridLength(columnMaxWidths(i - 1))
            Next
        End Sub

        ''' <summary>
        ''' The returned character becomes the first character of the impact text, and that first
        ''' character is what selects the row's image: "+" for increase and a space for none.
        ''' </summary>
        Private Function GetPrependChar(impactValue As Long) As Char
            If impactValue > 0 Then
                Return "+"c
            ElseIf impactValue = 0 Then
                Return " "c
            Else
                'Negative values already prepend themselves
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns a signed working-time difference; when no host application is cached, it reports
        ''' no change.
        ''' </summary>
        Private Function FlexProjectDateDiff(startDate As DateTime, finishDate As DateTime) As Object
            If _objProject Is Nothing Then Return 0

            ' DateDifference is called with the earlier date first and the result negated, so a
            ' finish that moves earlier gives a negative value.
            If finishDate < startDate Then
                Return _objProject.DateDifference(finishDate, startDate) * -1
            Else
                Return _objProject.DateDifference(startDate, finishDate)
            End If
        End Function

        ''' <summary>
        ''' Gate for UpdateImpacts and ResetImpacts: it fails when there are no rows, no host, no
        ''' active project or no task collection, and on success fills both ByRef outputs.
        ''' </summary>
        Private Function ValidateEnvironment(ByRef proj As Project, ByRef tasks As Tasks) As Boolean
            If TaskImpactList Is Nothing OrElse TaskImpactList.Count = 0 Then Return False

            ' Re-fetched on every call so updates follow whichever host instance the add-in
            ' currently exposes.
            _objProject = AddinModule.CurrentInstance.HostApplication
            If _objProject Is Nothing Then Return False

            proj = _objProject.ActiveProject
            If proj Is Nothing Then Return False

            tasks = proj.Tasks
            If tasks Is Nothing Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing for any reason the input cannot be used, so callers test one result;
        ''' ensureUnique rejects an ID that is already in the list.
        ''' </summary>
        Private Function GetAndValidateUID(input As String, ByRef activeProject As Project, ensureUnique As Boolean) As Task
            Dim uid As Long

            ' The active project is handed back through ByRef even when validation fails later,
            ' which lets callers see which project was checked.
            activeProject = _objProject?.ActiveProject

            If activeProject Is Nothing OrElse activeProject.Tasks Is Nothing Then
                Return Nothing
            ElseIf Not Long.TryParse(input, uid) Then
                Return Nothing
            ElseIf ensureUnique AndAlso
                TaskImpactList IsNot Nothing AndAlso TaskImpactList.Any(Function(t)
                                                                            Return t.Uid = uid
                                                                        End Function) Then
                ' Rejects duplicates only when asked, so reloading saved settings does not drop
                ' entries that repeat an ID.
                Return Nothing
            End If

            Dim task As Microsoft.Office.Interop.MSProject.Task

            Try
                ' A Unique ID that does not exist makes the lookup throw, which is turned into
                ' Nothing; a parsed value outside Integer range also fails in CInt inside this
                ' Try.
                task = activeProject.Tasks.UniqueID(CInt(uid))
            Catch ex As Exception
                Return Nothing
            End Try

            Return task
        End Function


        ''' <summary>
        ''' Removes every selected row, refreshes both selection flags and saves the shorter list;
        ''' any exception is logged instead of being shown as an unhandled error.
        ''' </summary>
        Private Sub RemoveUID()
            Try
                ' Walking backwards keeps the indexes of rows not yet visited valid after each
                ' RemoveAt.
                For x = TaskImpactList.Count - 1 To 0 Step -1
                    If TaskImpactList(x).Selected Then TaskImpactList.RemoveAt(x)
                Next
                SetIsAnySelected()
                SetIsAllSelected()

                'Save settings
                SaveTaskImpactSettings()
            Catch ex As Exception
                Dim errLog As New ErrorLogger(ViewWindow)
                errLog.LogException(ex, False)
            End Try
        End Sub

        ''' <summary>
        ''' The settings object receives the live collection, but only Uid is a DataMember, so only
        ''' the tracked IDs are written and baselines are rebuilt on the next load.
        ''' </summary>
        Private Sub SaveTaskImpactSettings()
            If _settings Is Nothing Then _settings = New TaskImpactSettings

            _settings.TaskImpactList = TaskImpactList

            'Attempt saving to file
            Try
                ' A failed save leaves the in-memory list as it is and only warns the user; the
                ' exception is not rethrown.
                _settings.Save(SettingsFile)
            Catch ex As Exception
                Dim msg As String = $"The {_title} utility was not able to save your settings. Your tracked task list may not reflect your latest changes."
                Message.ShowMessage(New ShowMessageBoxArgs(msg, _title,
                            Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Error), ViewWindow)
            End Try
        End Sub

        ''' <summary>
        ''' Ensures an instance exists so Read can be called on it, then replaces it with whatever
        ''' Read returns for the current profile's file.
        ''' </summary>
        Private Sub ReadTaskImpactSettings()
            If _settings Is Nothing Then _settings = New TaskImpactSettings

            Try
                ' If Read throws, the assignment never happens and _settings keeps its earlier
                ' contents.
                _settings = CType(_settings.Read(SettingsFile), TaskImpactSettings)
            Catch ex As Exception
                Dim msg As String = $"The {_title} utility was not able to load your previously saved settings. Your tracked task list may not load correctly."
                Message.ShowMessage(New ShowMessageBoxArgs(msg, _title,
                            Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Error), ViewWindow)
            End Try
        End Sub

        ''' <summary>
        ''' Public because each TaskImpactData calls it from its Selected setter; an empty or
        ''' missing list always reports nothing selected.
        ''' </summary>
        Public Sub SetIsAnySelected()
            If TaskImpactList Is Nothing OrElse TaskImpactList.Count = 0 Then
                IsAnyItemSelected = False
                Exit Sub
            End If

            ' Drives IsAnyItemSelected, which becomes True as soon as one row is ticked.
            IsAnyItemSelected = TaskImpactList.Any(Function(t) t.Selected)
        End Sub

        ''' <summary>
        ''' Recomputes the header checkbox from the rows without triggering ToggleAllSelection; the
        ''' flag is restored to True afterwards so later user clicks still apply to every row.
        ''' </summary>
        Private Sub SetIsAllSelected()
            _allowIsAllToggle = False
            ' "No row is unselected" is True for an empty list, so the header reads as all
            ' selected when nothing is tracked.
            IsAllSelected = Not TaskImpactList.Any(Function(t) t.Selected = False)
            _allowIsAllToggle = True
        End Sub

#End Region

#Region "Child Classes"

        ''' <summary>
        ''' One tracked task row. Of its fields, only Uid carries a DataMember and is serialized;
        ''' every other member is runtime state rebuilt from the live task.
        ''' </summary>
        <DataContract(Name:="TaskImpactData")>
        Public Class TaskImpactData
            Inherits ObservableObject

            ''' <summary>
            ''' A new dictionary is built on every access; the values are pack URIs for image
            ''' resources inside the add-in's assembly.
            ''' </summary>
            Private Shared ReadOnly Property ImageSources As Dictionary(Of ImpactTrackerImageSources, String)
                Get
                    Return New Dictionary(Of ImpactTrackerImageSources, String) From
                    {{ImpactTrackerImageSources.Increase, "pack://application:,,,/ScheduleAssistant;component/Resources/ImpactIncrease.png"},
                     {ImpactTrackerImageSources.Decrease, "pack://application:,,,/ScheduleAssistant;component/Resources/ImpactDecrease.png"},
                     {ImpactTrackerImageSources.None, "pack://application:,,,/ScheduleAssistant;component/Resources/ImpactNone.png"}}
                End Get
            End Property

            ''' <summary>
            ''' The order here must match grid columns 1 through 7, since SetColumnWidths pairs the
            ''' k-th value with column k+1.
            ''' </summary>
            <IgnoreDataMember>
            Public ReadOnly Property GetAllColumnDisplayValues As List(Of String)
                Get
                    Return New List(Of String) From
                    {Me.TotalImpactText, Me.LastEditImpactText, CStr(Me.Uid),
                        CStr(Me.ID), Me.Name, Me.StartText, Me.FinishText}
                End Get
            End Property

            ''' <summary>
            ''' Back-reference used by the Selected setter; it is set before any selection change
            ''' and excluded from serialization.
            ''' </summary>
            <IgnoreDataMember>
            Public Property ViewModel As ImpactTrackerViewModel
            <IgnoreDataMember>
            Public Property IgnoreSelectedEvents As Boolean

            Private _selected As Boolean
            ''' <summary>
            ''' Selected is not persisted, so reloaded rows start from the header checkbox state or
            ''' unselected.
            ''' </summary>
            <IgnoreDataMember>
            Public Property Selected As Boolean
                Get
                    Return _selected
                End Get
                Set(value As Boolean)
                    _selected = value
                    ' IgnoreSelectedEvents skips only the header recalculation; the any-selected
                    ' flag below is refreshed on every change.
                    If Not IgnoreSelectedEvents Then ViewModel.SetIsAllSelected()
                    ViewModel.SetIsAnySelected()
                    OnPropertyChanged(NameOf(Selected))
                End Set
            End Property

            Private _totalImpact As Long
            <IgnoreDataMember>
            Public Property TotalImpact As Long
                Get
                    Return _totalImpact
                End Get
                Set(value As Long)
                    _totalImpact = value
                    OnPropertyChanged(NameOf(TotalImpact))
                End Set
            End Property

            Private _totalImpactText As String
            <IgnoreDataMember>
            Public Property TotalImpactText As String
                Get
                    Return _totalImpactText
                End Get
                Set(value As String)
                    _totalImpactText = value
                    ' The image follows the first character of the text, so setting the text is
                    ' enough to update the icon.
                    TotalImpactImageSource = GetImpactImage(value)
                    OnPropertyChanged(NameOf(TotalImpactText))
                End Set
            End Property

            Private _totalImpactImageSource As String
            <IgnoreDataMember>
            Public Property TotalImpactImageSource As String
                Get
                    Return _totalImpactImageSource
                End Get
                Set(value As String)
                    _totalImpactImageSource = value
                    OnPropertyChanged(NameOf(TotalImpactImageSource))
                End Set
            End Property

            Private _totalImpactToolTip As String
            <IgnoreDataMember>
            Public Property TotalImpactToolTip As String
                Get
                    Return _totalImpactToolTip
                End Get
                Set(value As String)
                    _totalImpactToolTip = value
                    OnPropertyChanged(NameOf(TotalImpactToolTip))
                End Set
            End Property

            Private _lastEditImpact As Long
            <IgnoreDataMember>
            Public Property LastEditImpact As Long
                Get
                    Return _lastEditImpact
                End Get
                Set(value As Long)
                    _lastEditImpact = value
                    OnPropertyChanged(NameOf(LastEditImpact))
                End Set
            End Property

            Private _lastEditImpactText As String
            <IgnoreDataMember>
            Public Property LastEditImpactText As String
                Get
                    Return _lastEditImpactText
                End Get
                Set(value As String)
                    _lastEditImpactText = value
                    LastEditImpactImageSource = GetImpactImage(value)
                    OnPropertyChanged(NameOf(LastEditImpactText))
                End Set
            End Property

            Private _lastEditImpactImageSource As String
            <IgnoreDataMember>
            Public Property LastEditImpactImageSource As String
                Get
                    Return _lastEditImpactImageSource
                End Get
                Set(value As String)
                    _lastEditImpactImageSource = value
                    OnPropertyChanged(NameOf(LastEditImpactImageSource))
                End Set
            End Property

            Private _lastEditImpactToolTip As String
            <IgnoreDataMember>
            Public Property LastEditImpactToolTip As String
                Get
                    Return _lastEditImpactToolTip
                End Get
                Set(value As String)
                    _lastEditImpactToolTip = value
                    OnPropertyChanged(NameOf(LastEditImpactToolTip))
                End Set
            End Property

            ''' <summary>
            ''' Stored as a string but exposed as Integer; it is the only value written to the
            ''' settings file.
            ''' </summary>
            Private _uid As String
            <DataMember(Order:=1, Name:="Uid")>
            Public Property Uid As Integer
                Get
                    ' Converts the stored text back to an Integer on every read.
                    Return CInt(_uid)
                End Get
                Set(value As Integer)
                    _uid = CStr(value)
                    OnPropertyChanged(NameOf(Uid))
                End Set
            End Property

            Private _id As String
            <IgnoreDataMember>
            Public Property ID As Integer
                Get
                    Return CInt(_id)
                End Get
                Set(value As Integer)
                    _id = CStr(value)
                    OnPropertyChanged(NameOf(ID))
                End Set
            End Property

            Private _name As String
            <IgnoreDataMember>
            Public Property Name As String
                Get
                    Return _name
                End Get
                Set(value As String)
                    _name = value
                    OnPropertyChanged(NameOf(Name))
                End Set
            End Property

            Private _originalStart As DateTime
            <IgnoreDataMember>
            Public Property OriginalStart As DateTime
                Get
                    Return _originalStart
                End Get
                Set(value As DateTime)
                    _originalStart = value
                    OnPropertyChanged(NameOf(OriginalStart))
                End Set
            End Property

            Private _previousEditStart As DateTime
            <IgnoreDataMember>
            Public Property PreviousEditStart As DateTime
                Get
                    Return _previousEditStart
                End Get
                Set(value As DateTime)
                    _previousEditStart = value
                    OnPropertyChanged(NameOf(PreviousEditStart))
                End Set
            End Property

            Private _start As DateTime
            <IgnoreDataMember>
            Public Property Start As DateTime
                Get
                    Return _start
                End Get
                Set(value As DateTime)
                    _start = value
                    OnPropertyChanged(NameOf(Start))
                End Set
            End Property

            Private _startText As String
            <IgnoreDataMember>
            Public Property StartText As String
                Get
                    Return _startText
                End Get
                Set(value As String)
                    _startText = value
                    OnPropertyChanged(NameOf(StartText))
                End Set
            End Property

            Private _startChanged As Boolean
            <IgnoreDataMember>
            Public Property StartChanged As Boolean
                Get
                    Return _startChanged
                End Get
                Set(value As Boolean)
                    _startChanged = value
                    OnPropertyChanged(NameOf(StartChanged))
                End Set
            End Property

            Private _startTooltip As String
            <IgnoreDataMember>
            Public Property StartTooltip As String
                Get
                    Return _startTooltip
                End Get
                Set(value As String)
                    _startTooltip = value
                    OnPropertyChanged(NameOf(StartTooltip))
                End Set
            End Property

            Private _originalFinish As DateTime
            <IgnoreDataMember>
            Public Property OriginalFinish As DateTime
                Get
                    Return _originalFinish
                End Get
                Set(value As DateTime)
                    _originalFinish = value
                    OnPropertyChanged(NameOf(OriginalFinish))
                End Set
            End Property

            Private _previousEditFinish As DateTime
            <IgnoreDataMember>
            Public Property PreviousEditFinish As DateTime
                Get
                    Return _previousEditFinish
                End Get
                Set(value As DateTime)
                    _previousEditFinish = value
                    OnPropertyChanged(NameOf(PreviousEditFinish))
                End Set
            End Property

            Private _finish As DateTime
            <IgnoreDataMember>
            Public Property Finish As DateTime
                Get
                    Return _finish
                End Get
                Set(value As DateTime)
                    _finish = value
                    OnPropertyChanged(NameOf(Finish))
                End Set
            End Property

            Private _finishText As String
            <IgnoreDataMember>
            Public Property FinishText As String
                Get
                    Return _finishText
                End Get
                Set(value As String)
                    _finishText = value
                    OnPropertyChanged(NameOf(FinishText))
                End Set
            End Property

            Private _finishChanged As Boolean
            <IgnoreDataMember>
            Public Property FinishChanged As Boolean
                Get
                    Return _finishChanged
                End Get
                Set(value As Boolean)
                    _finishChanged = value
                    OnPropertyChanged(NameOf(FinishChanged))
                End Set
            End Property

            Private _finishTooltip As String
            <IgnoreDataMember>
            Public Property FinishTooltip As String
                Get
                    Return _finishTooltip
                End Get
                Set(value As String)
                    _finishTooltip = value
                    OnPropertyChanged(NameOf(FinishTooltip))
                End Set
            End Property


            ''' <summary>
            ''' Maps the first character of an impact text to an image URI; unrecognized characters
            ''' fall back to the neutral image.
            ''' </summary>
            Private Function GetImpactImage(value As String) As String
                Select Case value.Substring(0, 1)
                    Case "+"
                        Return ImageSources(ImpactTrackerImageSources.Increase)
                    ' The null character comes from GetPrependChar for negative impacts, so it
                    ' shares the decrease image with an explicit minus sign.
                    Case "-", vbNullChar
                        Return ImageSources(ImpactTrackerImageSources.Decrease)
                    Case " "
                        Return ImageSources(ImpactTrackerImageSources.None)
                    Case Else
                        Return ImageSources(ImpactTrackerImageSources.None)
                End Select
            End Function
        End Class

        ''' <summary>
        ''' Serialized container for one profile's tracked list; reading and writing the file go
        ''' through the Read and Save calls this class inherits from SettingsBase.
        ''' </summary>
        <DataContract(Name:="TaskImpactSettings")>
        Public Class TaskImpactSettings
            Inherits SettingsBase

            Private _TaskImpactList As ObservableCollection(Of TaskImpactData)
            ''' <summary>
            ''' Each element writes only its Uid, so the file effectively stores the list of tracked
            ''' Unique IDs in order.
            ''' </summary>
            <DataMember(Order:=1, Name:="TaskImpactList")>
            Public Property TaskImpactList As ObservableCollection(Of TaskImpactData)
                Get
                    Return _TaskImpactList
                End Get
                Set(value As ObservableCollection(Of TaskImpactData))
                    _TaskImpactList = value
                End Set
            End Property
        End Class
#End Region

    End Class
End Namespace
