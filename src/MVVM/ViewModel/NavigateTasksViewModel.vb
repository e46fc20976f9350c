Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View

Namespace MVVM.ViewModel

Partial Public Class NavigateTasksViewModel
    Inherits ObservableObject

    Private _objProject As Microsoft.Office.Interop.MSProject.Application = AddinModule.CurrentInstance.HostApplication
    Private _title As String = "Navigate Tasks"
    ''' <summary>
    ''' Indexed directly by the task's ConstraintType, so the order must stay the PjConstraint
    ''' numbering from 0 (pjASAP) to 7 (pjFNLT). Inserting or reordering an entry would mislabel
    ''' every constraint.
    ''' </summary>
    Private _contraintTypes As Object() = {"ASAP", "ALAP", "MSO", "MFO", "SNET", "SNLT", "FNET", "FNLT"}
    ''' <summary>
    ''' Indexed directly by TaskDependency.Type, so the order must follow PjTaskLinkType: 0
    ''' finish-to-finish, 1 finish-to-start, 2 start-to-finish, 3 start-to-start.
    ''' </summary>
    Private _linkTypes As Object() = {"FF", "FS", "SF", "SS"}
    ''' <summary>
    ''' A dependency's LagType is tested for membership in this set to mark the lag as elapsed. Any
    ''' LagType value absent here takes the working-calendar branch in GetDependencyDataCollection.
    ''' </summary>
    Private _elapsedLagTypes As Integer() = {8, 6, 4, 12, 10, 40, 38, 36, 44, 42}
    Private _colWidthPadding As Byte = 4 'The extra width added to the measured text width
    ' (used to resize DataGrid columns) to ensure the text isn't truncated.
    Private WithEvents _viewWindow As NavigateTasksView
    Private _navigationPosition As Integer
    Private _navigationHistory As List(Of Long)
    Private _predecessorData As ObservableCollection(Of NavigateTaskData)
    Private _successorData As ObservableCollection(Of NavigateTaskData)
    Private _currentData As ObservableCollection(Of NavigateTaskData)
    Private _allData As List(Of NavigateTaskData)
    Private _uidInput As String
    Private _idInput As String
    Private _selectingFromNavButton As Boolean = False
    Private _windowTopmost As Boolean
    Private _sortStatePreds As SortState
    Private _sortStateSuccs As SortState
    Private _currentProfileName As String 'The name of the current settings profile being used by the add-in.
    'IMPORTANT!!! Must add handler variables in order to prevent them being garbage collected due to our use
    ' of AddressOf handlers. Does not apply to events raised from Add-in Express components.
    Private _projectAppEvents As ADXProjectAppEvents
    Private _calculateHandler As New ADXHostActiveObject_EventHandler(AddressOf OnProjectCalculate)
    Private _selectionChangeHandler As New ADXProjectWindowSelectionChange_EventHandler(AddressOf OnProjectWindowSelectionChange)
    Private _viewClosingHandler As New CancelEventHandler(AddressOf RemoveHandlers)
    ''' <summary>
    ''' Rereads the profile name from the add-in whenever the profiles ribbon dropdown fires.
    ''' </summary>
    Private _settingsRibbonOnActionHandler As New ADXRibbonOnActionSelected_EventHandler(Sub() Me.CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName)
    ''' <summary>
    ''' Despite its name, this is attached to LayoutUpdated of both grids, so SaveSortStates runs on
    ''' each layout pass.
    ''' </summary>
    Private _sortingHandler As New EventHandler(AddressOf SaveSortStates)
    Private _userSizedColumns As Boolean = False
    Private _suppressWidthEvents As Boolean = False
    Private _SettingsProfile As SettingsViewModel.SettingsProfile
    Private _navigateHistoryCommand As RelayCommand
    Private _selectTaskCommand As RelayCommand
    Private _closeCommand As RelayCommand

    Private Enum DependencyDirection
        Predecessor
        Successor
    End Enum

    Public Property SettingsProfile As SettingsViewModel.SettingsProfile
        Get
            Return _SettingsProfile
        End Get
        Set(ByVal value As SettingsViewModel.SettingsProfile)
            _SettingsProfile = value
        End Set
    End Property

    Public Property SortStatePreds() As SortState
        Get
            If _sortStatePreds Is Nothing Then
                _sortStatePreds = New SortState()
            End If
            Return _sortStatePreds
        End Get
        Set(ByVal value As SortState)
            _sortStatePreds = value
        End Set
    End Property

    Public Property SortStateSuccs() As SortState
        Get
            If _sortStateSuccs Is Nothing Then
                _sortStateSuccs = New SortState()
            End If
            Return _sortStateSuccs
        End Get
        Set(ByVal value As SortState)
            _sortStateSuccs = value
        End Set
    End Property

    Public Property WindowTopmost As Boolean
        Get
            Return _windowTopmost
        End Get
        Set(ByVal value As Boolean)
            _windowTopmost = value
            OnPropertyChanged("WindowTopmost")
        End Set
    End Property

    Public Property CurrentProfileName As String
        Get
            Return _currentProfileName
        End Get
        Set(ByVal value As String)
            _currentProfileName = value
            OnPropertyChanged("CurrentProfileName")

            'Also set the current profile to all properties which might change when it does.
            SettingsProfile = Common.GetSettingsProfile()

            'NOTE: WindowTopmost property depends on the CurrentProfileName property. Ensure it's set after. 
            If _SettingsProfile IsNot Nothing Then Me.WindowTopmost = _SettingsProfile.ShowWindowsOnTop

        End Set
    End Property

    Public Property ViewWindow() As NavigateTasksView
        Get
            Return _viewWindow
        End Get
        Set(value As NavigateTasksView)
            _viewWindow = value
        End Set
    End Property

    Public ReadOnly Property BackButtonEnabled As Boolean
        Get
            ' Back needs an earlier entry and Forward needs a later one.
            Return NavigationHistory IsNot Nothing AndAlso NavigationPosition > 0
        End Get
    End Property

    Public ReadOnly Property ForwardButtonEnabled As Boolean
        Get
            Return NavigationHistory IsNot Nothing AndAlso NavigationPosition < (NavigationHistory.Count - 1)
        End Get
    End Property

    Public Property NavigationPosition As Integer
        Get
            Return _navigationPosition
        End Get
        Set(ByVal value As Integer)
            ' Raises both enabled states so the buttons follow every position change.
            _navigationPosition = value
            OnPropertyChanged("NavigationPosition")
            OnPropertyChanged("BackButtonEnabled")
            OnPropertyChanged("ForwardButtonEnabled")
        End Set
    End Property

    Public Property UidInput() As String
        Get
            Return _uidInput
        End Get
        Set(value As String)
            _uidInput = value
            OnPropertyChanged("UidInput")
        End Set
    End Property

    Public Property IdInput() As String
        Get
            Return _idInput
        End Get
        Set(value As String)
            _idInput = value
            OnPropertyChanged("IdInput")
        End Set
    End Property

    Public Property NavigationHistory() As List(Of Long)
        Get
            If _navigationHistory Is Nothing Then
                _navigationHistory = New List(Of Long)
            End If
            Return _navigationHistory
        End Get
        Set(ByVal value As List(Of Long))
            _navigationHistory = value
            OnPropertyChanged("NavigationHistory")
        End Set
    End Property

    Public Property NavigateHistoryCommand As RelayCommand
        Get
            Return _navigateHistoryCommand
        End Get
        Set(ByVal value As RelayCommand)
            _navigateHistoryCommand = value
            OnPropertyChanged("NavigateHistoryCommand")
        End Set
    End Property

    Public Property SelectTaskCommand As RelayCommand
        Get
            Return _selectTaskCommand
        End Get
        Set(ByVal value As RelayCommand)
            _selectTaskCommand = value
            OnPropertyChanged("SelectTaskCommand")
        End Set
    End Property

    Public Property CloseCommand As RelayCommand
        Get
            Return _closeCommand
        End Get
        Set(ByVal value As RelayCommand)
            _closeCommand = value
            OnPropertyChanged("CloseCommand")
        End Set
    End Property

    Public Property PredecessorData() As ObservableCollection(Of NavigateTaskData)
        Get
            If _predecessorData Is Nothing Then
                _predecessorData = New ObservableCollection(Of NavigateTaskData)
            End If
            Return _predecessorData
        End Get
        Set(ByVal value As ObservableCollection(Of NavigateTaskData))
            _predecessorData = value
            OnPropertyChanged("PredecessorData")
        End Set
    End Property

    Public Property CurrentData As ObservableCollection(Of NavigateTaskData)
        Get
            If _currentData Is Nothing Then
                _currentData = New ObservableCollection(Of NavigateTaskData)
            End If
            Return _currentData
        End Get
        Set(ByVal value As ObservableCollection(Of NavigateTaskData))
            _currentData = value
            OnPropertyChanged("CurrentData")
        End Set
    End Property

    Public Property SuccessorData() As ObservableCollection(Of NavigateTaskData)
        Get
            If _successorData Is Nothing Then
                _successorData = New ObservableCollection(Of NavigateTaskData)
            End If
            Return _successorData
        End Get
        Set(ByVal value As ObservableCollection(Of NavigateTaskData))
            _successorData = value
            OnPropertyChanged("SuccessorData")
        End Set
    End Property

    Public Property AllData() As List(Of NavigateTaskData)
        Get
            If _allData Is Nothing Then
                _allData = New List(Of NavigateTaskData)
            End If
            Return _allData
        End Get
        Set(ByVal value As List(Of NavigateTaskData))
            _allData = value
            OnPropertyChanged("AllData")
        End Set
    End Property

    ''' <summary>
    ''' ViewWindow must be set before AddHandlers, which subscribes to its Closing event and to its
    ''' grids' LayoutUpdated events.
    ''' </summary>
    Sub New(ByVal viewWindow As NavigateTasksView)
        _projectAppEvents = AddinModule.CurrentInstance.adxProjectEvents

        'Initialize default data members.
        Me.ViewWindow = viewWindow

        ' Setting this also loads the settings profile and WindowTopmost.
        Me.CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName

        'Add event handlers.
        AddHandlers()

        'Initialize button commands.
        Me.NavigateHistoryCommand = New RelayCommand(AddressOf NavigateHistory)
        Me.SelectTaskCommand = New RelayCommand(AddressOf SelectTask)
        Me.CloseCommand = New RelayCommand(AddressOf Close)

        'Initialize text boxes.
        Me.IdInput = ""
        Me.UidInput = ""

        'Populate the data grids with current data of current task.
        OnProjectWindowSelectionChange()

    End Sub

    Private Sub Close()
        Me.ViewWindow.Close()
    End Sub

    ''' <summary>
    ''' Every subscription here must have a matching RemoveHandler in RemoveHandlers using the same
    ''' field.
    ''' </summary>
    Private Sub AddHandlers()
        'Add handlers..
        AddHandler _viewWindow.Closing, _viewClosingHandler
        AddHandler _projectAppEvents.ProjectCalculate, _calculateHandler
        AddHandler _projectAppEvents.WindowSelectionChange, _selectionChangeHandler
        AddHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        AddHandler Me.ViewWindow.dgvPred.LayoutUpdated, _sortingHandler
        AddHandler Me.ViewWindow.dgvSucc.LayoutUpdated, _sortingHandler

    End Sub

    ''' <summary>
    ''' Hooked to the view's Closing event. Removal uses the same delegate instances held in fields,
    ''' so those fields are nulled only afterwards.
    ''' </summary>
    Private Sub RemoveHandlers()
        'Remove handlers..
        RemoveHandler _projectAppEvents.ProjectCalculate, _calculateHandler
        RemoveHandler _projectAppEvents.WindowSelectionChange, _selectionChangeHandler
        RemoveHandler _viewWindow.Closing, _viewClosingHandler
        RemoveHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        RemoveHandler Me.ViewWindow.dgvPred.LayoutUpdated, _sortingHandler
        RemoveHandler Me.ViewWindow.dgvSucc.LayoutUpdated, _sortingHandler

        _calculateHandler = Nothing
        _selectionChangeHandler = Nothing
        _viewClosingHandler = Nothing
        _settingsRibbonOnActionHandler = Nothing
    End Sub

    ''' <summary>
    ''' The grid and state lists are paired by index: predecessors with SortStatePreds, successors
    ''' with SortStateSuccs.
    ''' </summary>
    Private Sub ApplySortStates()
        'if width changed by user, apply actions to our sort state, telling it to update our list of column widths
        Dim lGrids As List(Of DataGrid) = New List(Of DataGrid) From {Me.ViewWindow.dgvPred, Me.ViewWindow.dgvSucc}
        Dim lStates As List(Of SortState) = New List(Of SortState) From {Me.SortStatePreds, Me.SortStateSuccs}

        For i = 0 To lGrids.Count - 1
            lStates(i).ApplyState(lGrids(i))
        Next

        'Sync our current-task card to the predecessor column widths.
        SyncCurrentStaticRowWidths()
    End Sub

    ''' <summary>
    ''' Runs on every LayoutUpdated of both grids. Widths are compared before SaveState stores the
    ''' new ones, so the order matters. Example: with 80 DIPs stored, an actual width of 80.4 is
    ''' ignored, while 81 marks the columns user-sized.
    ''' </summary>
    Private Sub SaveSortStates()
        'When predecessor columns change width by the user, switch to user-defined column widths.
        If Not _suppressWidthEvents Then
            Dim toleranceDIPs As Double = 0.5 ' Only trigger if change is > 0.5 DIPs
            If Me.SortStatePreds IsNot Nothing AndAlso Me.SortStatePreds.ColumnWidths IsNot Nothing Then
                Dim sizeChanged As Boolean = False
                Dim storedWidths = Me.SortStatePreds.ColumnWidths
                ' Check if column count changed OR any column width changed beyond tolerance
                If Me.ViewWindow.dgvPred.Columns.Count = storedWidths.Count Then
                    For i = 0 To storedWidths.Count - 1
                        If Math.Abs(Me.ViewWindow.dgvPred.Columns(i).ActualWidth - storedWidths(i)) > toleranceDIPs Then
                            sizeChanged = True
                            Exit For
                        End If
                    Next
                Else
                    sizeChanged = True ' Column count changed
                End If

                If sizeChanged Then
                    ' Nothing here resets this, so once a resize is detected, auto-sizing stays
                    ' off for this window.
                    _userSizedColumns = True
                End If
            End If
        End If

        'if width changed by user, apply actions to our sort state, telling it to update our list of column widths
        Dim lGrids As List(Of DataGrid) = New List(Of DataGrid) From {Me.ViewWindow.dgvPred, Me.ViewWindow.dgvSucc}
        Dim lStates As List(Of SortState) = New List(Of SortState) From {Me.SortStatePreds, Me.SortStateSuccs}

        For i = 0 To lGrids.Count - 1
            lStates(i).SaveState(lGrids(i))
        Next

        'Sync our current-task card to the predecessor column widths.
        SyncCurrentStaticRowWidths()
    End Sub

    ''' <summary>
    ''' The position is not range-checked here. Only the BackButtonEnabled and ForwardButtonEnabled
    ''' states keep it within the history.
    ''' </summary>
    Private Sub NavigateHistory(direction As NavigateTasksDirection)
        Select Case direction
            Case NavigateTasksDirection.Backward
                Me.NavigationPosition -= 1
            Case NavigateTasksDirection.Forward
                Me.NavigationPosition += 1
        End Select

        ' Must be set before selecting. UpdateNavigationHistory resets it on the next load and
        ' skips the history change; a failed selection causes no load, so it is reset here.
        _selectingFromNavButton = True
        If Not Common.SelectTaskUID(Me.NavigationHistory(Me.NavigationPosition), _title, ViewWindow) Then
            _selectingFromNavButton = False
        End If
    End Sub

    ''' <summary>
    ''' Unlike a selection change, this leaves the cursor alone.
    ''' </summary>
    Private Sub OnProjectCalculate()
        'Project has been calculated, there might be new data. Check if there's a selected a task, if so re-load it.
        'and ensure we're in an environment that is suitable for this macro. If we are,
        'then continue on with the task. Otherwise, quit.
        Dim activeTask As Task = Nothing
        If IsValidEnvironment(activeTask) Then
            LoadTaskData(activeTask)
        Else
            ClearTaskData()
        End If
    End Sub

    ''' <summary>
    ''' Also called from the constructor, to fill the grids for the task selected when the window
    ''' opens.
    ''' </summary>
    Public Sub OnProjectWindowSelectionChange()
        'Initialize a new task variable to the active task, as it may be used in subsequent subroutine.
        Dim activeTask As Task = Nothing

        'Give user feedback that something's is happening...
        If IsValidEnvironment(activeTask) Then
            'Set the window's cursor to AppStarting.
            Me.ViewWindow.Cursor = Cursors.AppStarting

            LoadTaskData(activeTask)
        Else
            'The environment is invalid, so clear all task data.
            ClearTaskData()
        End If
        'Set the cursor back.
        Me.ViewWindow.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Order matters. The history is updated before the grids clear, all three collections are
    ''' filled before SetColumnWidths measures them, and sort states are reapplied last so they act
    ''' on the sized columns.
    ''' </summary>
    Private Sub LoadTaskData(taskToLoad As Task)


        'Update our history
        UpdateNavigationHistory(taskToLoad.UniqueID)

        ''Clear the current data before loading new data.
        ClearTaskData()

        'Get the new data for the selected task.
        Dim newData As NavigateTaskData = GetNewTaskData(taskToLoad)
        ' PredecessorData and SuccessorData are replaced with new collections, while CurrentData
        ' is refilled in place.
        Me.PredecessorData = GetDependencyDataCollection(DependencyDirection.Predecessor, taskToLoad)
        Me.CurrentData.Add(newData)
        Me.SuccessorData = GetDependencyDataCollection(DependencyDirection.Successor, taskToLoad)
        'Size columns to fit data.
        SetColumnWidths()

        'Re-apply user sort states.
        ApplySortStates()

    End Sub

    ''' <summary>
    ''' Concatenates in predecessor, current, successor order; SetColumnWidths measures from this
    ''' list.
    ''' </summary>
    Private Sub RefreshAllData()
        'Fills the all-data collection with data from the other 3 collections.
        Dim lAllData As New List(Of NavigateTaskData)

        ' Most other functions iterate over the 3 collections
        Dim collections As ObservableCollection(Of NavigateTaskData)() = {
                Me.PredecessorData,
                Me.CurrentData,
                Me.SuccessorData
            }

        ' Loop through the collections holding the NavigateTaskData objects
        For i As Integer = 0 To collections.Count - 1
            ' Loop through each NavigateTaskData object in the current collection
            For Each lNTD In collections(i)
                lAllData.Add(lNTD)
            Next
        Next

        Me.AllData = lAllData

    End Sub

    Private Sub ClearTaskData()
        'Clear all tasks in our data collections.
        Me.PredecessorData.Clear()
        Me.SuccessorData.Clear()
        Me.CurrentData.Clear()
        Me.AllData.Clear()
    End Sub

    ''' <summary>
    ''' Example: with history [10, 20, 30] at position 0, selecting 40 drops 20 and 30, then appends
    ''' 40 and moves to position 1. The list never holds a UID twice, and reselecting one already
    ''' present leaves the position unchanged.
    ''' </summary>
    Private Sub UpdateNavigationHistory(uid As Long)
        ' NavigateHistory sets this just before it selects. It is consumed here once, so the load
        ' that follows does not truncate forward history.
        If _selectingFromNavButton Then
            'No need to update navigation history since it's assumed to already be in the history
            _selectingFromNavButton = False
            Return
        End If

        'A reload of the task at the current position keeps the history as it is.
        If NavigationPosition < NavigationHistory.Count AndAlso NavigationHistory(NavigationPosition) = uid Then Return

        'Remove any "forward" history if new task selected.
        If (NavigationHistory.Count - 1 > NavigationPosition) Then
            For i As Integer = NavigationHistory.Count - 1 To NavigationPosition + 1 Step -1
                NavigationHistory.RemoveAt(i)
            Next
        End If

        If Not NavigationHistory.Contains(uid) Then
            'Add current tasks's UID to end of navigation history
            'only if it's not already in the history.
            NavigationHistory.Add(uid)
            'Update navigation position
            NavigationPosition = NavigationHistory.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Finds the widest cell per column across all predecessor, current and successor rows. Text is
    ''' measured at the grid font size plus one and never falls below the column MinWidth. Example:
    ''' measured 52, MinWidth 40 and padding 4 give 56.
    ''' </summary>
    Private Sub SetColumnWidths()
        If _userSizedColumns Then
            'The user has dragged a column to resize it;
            '  we're using our set user-defined widths now.
            SyncCurrentStaticRowWidths()
            Exit Sub
        End If

        'No user column width, so we will attempt to auto size the columns based on the content.
        Dim availableWidth As Double
        Dim neededWidth As Double
        Dim columnWidths As New List(Of Double)

        'The font size used by the grids.
        Dim itemFontSize As Double = Me.ViewWindow.dgvPred.FontSize

        ' AllData must be rebuilt from the freshly loaded collections before measuring.
        RefreshAllData()
        'Iterate over all data rows.
        For Each taskItem In Me.AllData
            Dim colStringIndex As Integer = 0
            'Measure each of the item's strings from all their columns
            For Each itemString As String In taskItem.GetAllColumnDisplayValues
                'Measure the current string (cell), comparing its width with the
                ' width of the previous largest cell string lengths width in this column.
                '  If the current one is wider, then replace the previous value.
                availableWidth = ViewWindow.dgvPred.Columns(colStringIndex).MinWidth
                neededWidth = Common.MeasureTextWidth(ViewWindow, itemString, itemFontSize + 1)
                If colStringIndex > columnWidths.Count - 1 Then
                    'There's no width for this column so add it
                    columnWidths.Add(Math.Max(neededWidth, availableWidth) + _colWidthPadding)
                Else
                    'Replace the value already in this column if it's greater than the one
                    'previously there.
                    columnWidths(colStringIndex) = Math.Max(Math.Max(neededWidth, availableWidth) + _colWidthPadding,
                            columnWidths(colStringIndex))
                End If
                colStringIndex += 1
            Next
        Next


        ' Reset in Finally so that an exception while applying widths cannot leave resize
        ' detection switched off.
        _suppressWidthEvents = True
        Try

            'Apply sizes
            For k As Integer = 0 To ViewWindow.dgvPred.Columns.Count - 1
                ' only adjust columns that aren't star-sized
                If Not ViewWindow.dgvPred.Columns(k).Width.IsStar Then
                    ' There is no count check here. Every non-star dgvPred column index must be
                    ' below columnWidths.Count.
                    ViewWindow.dgvPred.Columns(k).Width = columnWidths(k)
                End If
            Next

            ' The successor grid reuses the predecessor widths by index, so both grids must keep
            ' the same column order.
            For k As Integer = 0 To ViewWindow.dgvSucc.Columns.Count - 1
                If Not ViewWindow.dgvSucc.Columns(k).Width.IsStar AndAlso k < columnWidths.Count Then
                    ViewWindow.dgvSucc.Columns(k).Width = columnWidths(k)
                End If
            Next
        Finally
            _suppressWidthEvents = False
        End Try

        'Finally, sync with fixed row
        SyncCurrentStaticRowWidths()
    End Sub

    ''' <summary>
    ''' Copies the predecessor ActualWidths onto grdCurr so the current-task row lines up with the
    ''' grid. Does nothing if grdCurr is not found.
    ''' </summary>
    Private Sub SyncCurrentStaticRowWidths()
        'Get the Predecessor grid and the fixed Grid if present
        Dim dgvPred As DataGrid = Me.ViewWindow.dgvPred
        Dim fixedRow As Grid = TryCast(Me.ViewWindow.FindName("grdCurr"), Grid)

        If dgvPred Is Nothing OrElse fixedRow Is Nothing Then Exit Sub
        'Sync first 10 columns (only) to prevent mixing in Successor or Current DataGrid
        For i As Integer = 0 To Math.Min(10 - 1, dgvPred.Columns.Count - 1)
            Dim width As Double = dgvPred.Columns(i).ActualWidth
            If fixedRow.ColumnDefinitions.Count > i Then
                fixedRow.ColumnDefinitions(i).Width = New GridLength(width)
            End If
        Next
    End Sub

    Private Sub OnScrollChanged()
        ' Also sync on scrolls, when layout may change due to scrollbar
        SyncCurrentStaticRowWidths()
    End Sub

    Private Function GetNewTaskData(fromTask As Task) As NavigateTaskData
        Dim taskData As New NavigateTaskData

        'Assign values to taskData.UID & taskItem.ID
        taskData.Uid = fromTask.UniqueID
        taskData.Id = fromTask.ID

        'Assign values to data object's str-typed properties.
        taskData.Name = fromTask.Name
        'Start. Data property & text property.
        taskData.Start = CDate(fromTask.Start)
        taskData.StartText = _objProject.DateFormat(taskData.Start, _objProject.DefaultDateFormat)
        'Finish. Data property & text property.
        taskData.Finish = CDate(fromTask.Finish)
        taskData.FinishText = _objProject.DateFormat(taskData.Finish, _objProject.DefaultDateFormat)
        'Duration. Data property & text property.
        taskData.Duration = CLng(fromTask.Duration)
        taskData.DurationText = Common.FormatDuration(taskData.Duration, fromTask.Parent)
        'Total slack. Data property & text property.
        taskData.TotalSlack = CLng(fromTask.TotalSlack)
        taskData.TotalSlackText = Common.FormatDuration(taskData.TotalSlack, fromTask.Parent)

        'Percent complete.
        taskData.PercentComplete = CSng(fromTask.PercentComplete)

        'Constraint Type.
        taskData.ConstraintType = CStr(_contraintTypes(fromTask.ConstraintType))

        'Constraint date. Data property & text property.
        'Assign constraint date before text property if there is a constraint date.
        If IsDate(fromTask.ConstraintDate) Then
            ' Without a constraint date, ConstraintDate keeps its default and ConstraintDateText
            ' stays Nothing.
            taskData.ConstraintDate = CDate(fromTask.ConstraintDate)
            taskData.ConstraintDateText = _objProject.DateFormat(fromTask.ConstraintDate, _objProject.DefaultDateFormat)
        End If

        Return taskData
    End Function

    ''' <summary>
    ''' Builds one row per link in which fromTask is at the expected end. In both directions depTask
    ''' is the driving task and compareTask the driven one, so the date arithmetic below is shared.
    ''' linkTask is the other task, and its fields fill the row.
    ''' </summary>
    Private Function GetDependencyDataCollection(type As DependencyDirection, fromTask As Task) As ObservableCollection(Of NavigateTaskData)

        Dim collection As New ObservableCollection(Of NavigateTaskData)
        Dim depTaskData As NavigateTaskData
        Dim linkTask As Task
        Dim depTask As Task
        Dim compareTask As Task
        Dim taskCal As String
        Dim parentProject As Project = fromTask.Parent

        ' TaskDependencies holds links in both directions, which is why each case filters on the
        ' opposite end.
        For Each dep As TaskDependency In fromTask.TaskDependencies
            Select Case type
                Case DependencyDirection.Predecessor
                    If dep.To.ID <> fromTask.ID Then
                        GoTo NextDependency
                    End If
                    linkTask = dep.From
                    depTask = dep.From
                    compareTask = fromTask
                Case DependencyDirection.Successor
                    If dep.From.ID <> fromTask.ID Then
                        GoTo NextDependency
                    End If
                    linkTask = dep.To
                    depTask = fromTask
                    compareTask = dep.To
                Case Else
                    ' Unreachable for the two defined directions.
                    Return Nothing
            End Select

            ' Set the values of the linked task in the data object
            depTaskData = GetNewTaskData(linkTask)

            'Hold dependency's lag.
            Dim vLag As Double = dep.Lag

            'We use the link type for the sibling task.
            depTaskData.LinkType = CStr(_linkTypes(dep.Type))

            ' Check if the lag duration uses elapsed units. We use this in our
            ' calculation of the dependency type. The way that MS Project handles its
            ' calculation of dependency dates when elapsed units are used.
            'The an elapsed lag contributes to the elapsed duration of the task.
            'and, is equal to its duration.
            depTaskData.HasElapsedLag = _elapsedLagTypes.Contains(dep.LagType)

            ' Assign lag in minutes (long)
            depTaskData.Lag = CLng(vLag)

            'Assign lag text.
            'Get dependency's lag text for lag property.
            depTaskData.LagText = Common.FormatDuration(CLng(vLag), parentProject)

            'Determine the date value of the lagged link.
            Dim vDate As Date

            ' Add more based on the link type and calculate values for the
            ' properties gap and outOfSequence for our navigate task object.
            ' Elapsed lags are added as clock minutes; other lags go through the task calendar.
            Select Case dep.Type
                ' Finish-to-finish: the driving finish plus lag is compared with the driven
                ' finish. The four cases differ only in which two dates they use.
                Case PjTaskLinkType.pjFinishToFinish
                    ' Any nonzero lag, positive or negative, is true here. A lag of 0 takes the
                    ' Else branch and uses the driving date unchanged.
                    If vLag Then
                        If depTaskData.HasElapsedLag Then
                            'Elapsed lag is clock time: 1440 minutes = 1 calendar day.
                            vDate = DateAdd(DateInterval.Minute, vLag, depTask.Finish)

                        Else
                            'Use non elapsed or calendar time, base on HPD for the
                            'Project or work week for the project, depending
                            'on the Hour Per Day setting of the application.
                            taskCal = depTask.Calendar
                            ' A task with no calendar of its own reports "None". The project
                            ' calendar is used instead so BaseCalendars gets a real name.
                            If taskCal = "None" Then
                                taskCal = parentProject.Calendar.Name
                            End If

                            ' Positive lags move forward through working time of that calendar.
                            ' Negative lags go through DateSubtract with the absolute value rather
                            ' than passing a negative amount.
                            vDate = If(vLag > 0, _objProject.DateAdd(CDate(depTask.Finish), vLag, parentProject.BaseCalendars(taskCal)),
                                                _objProject.DateSubtract(CDate(depTask.Finish), Math.Abs(vLag), parentProject.BaseCalendars(taskCal)))
                        End If
                    Else
                        'vLag = 0
                        vDate = depTask.Finish
                    End If
                    ' Gap is the DateDifference from the lagged date to the driven task's date, in
                    ' minutes. OutOfSequence is set when the lagged date falls after that date.
                    depTaskData.Gap = _objProject.DateDifference(vDate, compareTask.Finish)
                    depTaskData.OutOfSequence = vDate > compareTask.Finish

                ' Finish-to-start: the driving finish plus lag is compared with the driven start.
                Case PjTaskLinkType.pjFinishToStart
                    If vLag Then
                        If depTaskData.HasElapsedLag Then
                            vDate = DateAdd(DateInterval.Minute, vLag, depTask.Finish)
                        Else
                            taskCal = depTask.Calendar
                            If taskCal = "None" Then
                                taskCal = parentProject.Calendar.Name
                            End If

                            vDate = If(vLag > 0, _objProject.DateAdd(CDate(depTask.Finish), vLag, parentProject.BaseCalendars(taskCal)),
                                                _objProject.DateSubtract(CDate(depTask.Finish), Math.Abs(vLag), parentProject.BaseCalendars(taskCal)))
                        End If
                    Else
                        'Lag = 0
                        vDate = depTask.Finish
                    End If
                    depTaskData.Gap = _objProject.DateDifference(vDate, compareTask.Start)
                    depTaskData.OutOfSequence = vDate > compareTask.Start

                ' Start-to-finish: the driving start plus lag is compared with the driven finish.
                Case PjTaskLinkType.pjStartToFinish
                    If vLag Then
                        If depTaskData.HasElapsedLag Then
                            ' "n" is the same minute interval as DateInterval.Minute in the other
                            ' branches.
                            vDate = DateAdd("n", vLag, depTask.Start)
                        Else
                            taskCal = depTask.Calendar
                            If taskCal = "None" Then
                                taskCal = parentProject.Calendar.Name
                            End If

                            vDate = If(vLag > 0, _objProject.DateAdd(CDate(depTask.Start), vLag, parentProject.BaseCalendars(taskCal)),
                                _objProject.DateSubtract(CDate(depTask.Start), Math.Abs(vLag), parentProject.BaseCalendars(taskCal)))
                        End If
                    Else
                        'vLag = 0
                        vDate = depTask.Start
                    End If
                    depTaskData.Gap = _objProject.DateDifference(vDate, compareTask.Finish)
                    depTaskData.OutOfSequence = vDate > compareTask.Finish

                ' Start-to-start: the driving start plus lag is compared with the driven start.
                Case PjTaskLinkType.pjStartToStart
                    If vLag Then
                        If depTaskData.HasElapsedLag Then
                            vDate = DateAdd(DateInterval.Minute, vLag, depTask.Start)
                        Else
                            taskCal = depTask.Calendar
                            If taskCal = "None" Then
                                taskCal = parentProject.Calendar.Name
                            End If
                            vDate = If(vLag > 0, _objProject.DateAdd(CDate(depTask.Start), vLag, parentProject.BaseCalendars(taskCal)),
                                                _objProject.DateSubtract(CDate(depTask.Start), Math.Abs(vLag), parentProject.BaseCalendars(taskCal)))
                        End If
                    Else
                        'Lag = 0
                        vDate = depTask.Start
                    End If
                    depTaskData.Gap = _objProject.DateDifference(vDate, compareTask.Start)
                    depTaskData.OutOfSequence = vDate > compareTask.Start

            End Select

            depTaskData.GapText = Common.FormatDuration(depTaskData.Gap, parentProject)
            collection.Add(depTaskData)
' Reached by GoTo for links that belong to the other direction; they add no row.
NextDependency:
        Next
        Return collection

    End Function

    ''' <summary>
    ''' Fills activeTask only on success. Having no window or pane does not fail the check; only a
    ''' known screen other than the task sheet or Gantt does.
    ''' </summary>
    Private Function IsValidEnvironment(ByRef activeTask As Task) As Boolean
        'First, check there's a valid picture type and say a gantt chart is the active view
        '  since this form is only meant for that. Plus, add in that we don't want the form
        ' being used for resource sheets as there's no reason to have a FCC form for
        ' resources.
        If _objProject Is Nothing Then Return False
        'Veryify that a ViewPane is open (there's a tab selected)
        Dim activeScreen As PjViewScreen? = _objProject.ActiveWindow?.ActivePane?.View().Screen
        If activeScreen IsNot Nothing Then
            If activeScreen <> PjViewScreen.pjTaskSheet And
                    activeScreen <> PjViewScreen.pjGantt Then
                Return False
            End If
        End If

        'Can we safely get the active cell? Or can this fail?..
        Dim xActiveCell As Cell = _objProject.ActiveCell
        If xActiveCell Is Nothing Then Return False
        'We have an active cell. Next, is there an active task?
        'There's a selected task, but catch if we get an error.

        Try
            ' Reading Task from the active cell can throw. That counts as no task rather than as
            ' an error.
            activeTask = xActiveCell.Task
        Catch ex As Exception
            Return False
        End Try

        If activeTask Is Nothing Then Return False

        'Things are clear for success.
        Return True
    End Function

    ''' <summary>
    ''' Source order: a positive hyperlinkUid wins, then the ID box but only while the UID box is
    ''' empty, then the UID box.
    ''' </summary>
    Private Sub SelectTask(hyperlinkUid As Long)

        Dim idSelect As Boolean = IdInput.Length > 0 AndAlso UidInput.Length = 0

        ' Get our Uid to select:
        '   1. a valid Uid from a hyperlink click
        '   2. a valid id we obtain from the IdInput if UidInput is empty, else
        '   3. a valid uid we obtain from the UidInput.
        Dim uid As Long
        If hyperlinkUid > 0 Then
            uid = hyperlinkUid
        ElseIf idSelect Then
            Dim idInputToLong As Long
            If Not Long.TryParse(IdInput, idInputToLong) Then
                'Not a valid id. Display message.
                Message.ShowMessage(New ShowMessageBoxArgs("The entered ID must be numeric.",
                            _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
                Exit Sub 'Nothing more we can do at this time.
            End If
            'We have a valid ID. Try to get its UID.
            Try
                ' A failed lookup falls through with uid -1 instead of stopping here.
                uid = _objProject.ActiveProject.Tasks(idInputToLong).UniqueID
            Catch ex As Exception
                uid = -1
            End Try
        Else
            If Not Long.TryParse(UidInput, uid) Then
                'Not a valid uid. Display message.
                Message.ShowMessage(New ShowMessageBoxArgs("The entered UID must be numeric.",
                            _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
                Exit Sub 'Nothing more we can do at this time.
            End If
        End If

        'Select the task, get the success/fail back.
        If Not Common.SelectTaskUID(uid, _title, ViewWindow) Then
            'We were not successful so set focus back to the last
            'text box in our disabled form.
            If hyperlinkUid >= 0 Then Exit Sub
            'No hyperlink was clicked.
            'Depending on the type of ui.id input, set the cursor back to that, so we can easily
            'try another uid.
            If idSelect Then
                ViewWindow.txtId.Focus()
            Else
                ViewWindow.txtUid.Focus()
            End If
        ElseIf hyperlinkUid < 0 Then
            'The task was selected, so clear the text box that was used.
            If idSelect Then
                IdInput = ""
            Else
                UidInput = ""
            End If
        End If

    End Sub

    Public Class NavigateTaskData
        Inherits ObservableObject

        Private _uid As String
        Private _id As String
        Private _name As String
        Private _start As Date
        Private _startText As String
        Private _finish As Date
        Private _finishText As String
        Private _constraintType As String
        Private _constraintDate As Date
        Private _constraintDateText As String
        Private _linkType As String
        Private _lag As Long
        Private _lagText As String
        Private _gap As Long
        Private _gapText As String
        Private _totalSlack As Long
        Private _totalSlackText As String
        Private _duration As Long
        Private _durationText As String
        Private _percentComplete As Single
        Private _hasElapsedLag As Boolean
        Private _outOfSequence As Boolean
        Private _outOfSequenceImageSource As String

        ''' <summary>
        ''' A new dictionary is built on every access.
        ''' </summary>
        Private Shared ReadOnly Property SequenceFlagSource() As Dictionary(Of NavigateTasksImageSources, String)
            Get
                Return New Dictionary(Of NavigateTasksImageSources, String) From {
                    {NavigateTasksImageSources.InSequenceNone, Nothing},
                    {NavigateTasksImageSources.OutOfSequenceFlag, "pack://application:,,,/ScheduleAssistant;component/Resources/SeqFlag.png"}
                }
            End Get
        End Property

        ''' <summary>
        ''' The order must match the grid column order, because SetColumnWidths pairs entries with
        ''' columns by index. The trailing empty string keeps an entry for the last column, which
        ''' then gets MinWidth plus padding.
        ''' </summary>
        Public ReadOnly Property GetAllColumnDisplayValues As List(Of String)
            Get
                'Get all the string data from this object.
                Return New List(Of String) From {Me.Id, Me.Uid, Me.Name, Me.StartText, Me.FinishText,
                                        Me.DurationText, Me.TotalSlackText,
                                        Me.PercentComplete.ToString, Me.ConstraintType,
                                        Me.ConstraintDateText, Me.LinkType,
                                        Me.LagText, Me.GapText, ""}
            End Get
        End Property

        Public Property Uid() As Integer
            Get
                Return _uid
            End Get
            Set(value As Integer)
                _uid = value
                OnPropertyChanged("Uid")
            End Set
        End Property

        Public Property Id() As Integer
            Get
                Return _id
            End Get
            Set(value As Integer)
                _id = value
                OnPropertyChanged("Id")
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Property Start() As Date
            Get
                Return _start
            End Get
            Set(ByVal value As Date)
                _start = value
                OnPropertyChanged("Start")
            End Set
        End Property

        Public Property StartText() As String
            Get
                Return _startText
            End Get
            Set(value As String)
                _startText = value
                OnPropertyChanged("StartText")
            End Set
        End Property

        Public Property Finish() As Date
            Get
                Return _finish
            End Get
            Set(ByVal value As Date)
                _finish = value
                OnPropertyChanged("Finish")
            End Set
        End Property

        Public Property FinishText() As String
            Get
                Return _finishText
            End Get
            Set(value As String)
                _finishText = value
                OnPropertyChanged("FinishText")
            End Set
        End Property

        Public Property ConstraintType() As String
            Get
                Return _constraintType
            End Get
            Set(value As String)
                _constraintType = value
                OnPropertyChanged("ConstraintType")
            End Set
        End Property

        Public Property ConstraintDate() As Date
            Get
                Return _constraintDate
            End Get
            Set(ByVal value As Date)
                _constraintDate = value
                OnPropertyChanged("ConstraintDate")
            End Set
        End Property

        Public Property ConstraintDateText() As String
            Get
                Return _constraintDateText
            End Get
            Set(value As String)
                _constraintDateText = value
                OnPropertyChanged("ConstraintDateText")
            End Set
        End Property

        Public Property LinkType() As String
            Get
                Return _linkType
            End Get
            Set(value As String)
                _linkType = value
                OnPropertyChanged("LinkType")
            End Set
        End Property

        Public Property Lag() As Long
            Get
                Return _lag
            End Get
            Set(value As Long)
                _lag = value
                OnPropertyChanged("Lag")
            End Set
        End Property

        Public Property LagText() As String
            Get
                Return _lagText
            End Get
            Set(value As String)
                _lagText = value
                OnPropertyChanged("LagText")
            End Set
        End Property

        Public Property Gap() As Long
            Get
                Return _gap
            End Get
            Set(value As Long)
                _gap = value
                OnPropertyChanged("Gap")
            End Set
        End Property

        Public Property GapText() As String
            Get
                Return _gapText
            End Get
            Set(value As String)
                _gapText = value
                OnPropertyChanged("GapText")
            End Set
        End Property

        Public Property TotalSlack() As Long
            Get
                Return _totalSlack
            End Get
            Set(value As Long)
                _totalSlack = value
                OnPropertyChanged("TotalSlack")
            End Set
        End Property

        Public Property TotalSlackText() As String
            Get
                Return _totalSlackText
            End Get
            Set(value As String)
                _totalSlackText = value
                OnPropertyChanged("TotalSlackText")
            End Set
        End Property

        Public Property Duration() As Long
            Get
                Return _duration
            End Get
            Set(value As Long)
                _duration = value
                OnPropertyChanged("Duration")
            End Set
        End Property

        Public Property DurationText() As String
            Get
                Return _durationText
            End Get
            Set(value As String)
                _durationText = value
                OnPropertyChanged("DurationText")
            End Set
        End Property

        Public Property PercentComplete() As Single
            Get
                Return _percentComplete
            End Get
            Set(value As Single)
                _percentComplete = value
                OnPropertyChanged("PercentComplete")
            End Set
        End Property

        Public Property HasElapsedLag() As Boolean
            Get
                Return _hasElapsedLag
            End Get
            Set(ByVal value As Boolean)
                _hasElapsedLag = value
                OnPropertyChanged("HasElapsedLag")
            End Set
        End Property

        Public Property OutOfSequence() As Boolean
            Get
                Return _outOfSequence
            End Get
            Set(ByVal value As Boolean)
                'Set the OutOfSequenceImageSource image source for the Data grid column.
                _outOfSequence = value
                ' Math.Abs(CInt(True)) is 1 and False gives 0, so the lookup relies on
                ' InSequenceNone being 0 and OutOfSequenceFlag being 1.
                Me.OutOfSequenceImageSource = SequenceFlagSource(Math.Abs(CInt(value)))
                OnPropertyChanged("OutOfSequence")
            End Set
        End Property

        Public Property OutOfSequenceImageSource() As String
            Get
                Return _outOfSequenceImageSource
            End Get
            Set(ByVal value As String)
                'Set the OutOfSequenceImageSource image source for the Data grid column.
                _outOfSequenceImageSource = value
                OnPropertyChanged("OutOfSequenceImageSource")
            End Set
        End Property

    End Class

End Class

End Namespace
