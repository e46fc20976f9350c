' Backs a Microsoft Project window that tags tasks with exclusion codes stored in one text field
' chosen by the active settings profile. The constructor loads the profile, builds fixed groups of
' exclusion items and shows one group through Exclusions. Commands then add or strip the selected
' items' tags on the tasks selected in Project, count how many tasks carry them, or build and
' apply a Project filter for them. Each action reads the field id from SettingsProfile and returns
' early while PreventFormUsage is True. Counts are reset to "-" before any tag edit, and
' FilterForExclusion refuses rows showing "-".
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports XmlDataManagement

Namespace MVVM.ViewModel
Partial Public Class ExclusionMgmtViewModel : Inherits ObservableObject
    ''' <summary>
    ''' Name of the Project filter this window builds; each filter request recreates it with
    ''' overwrite on, so it holds only the latest criteria.
    ''' </summary>
    Private Const FILTERNAME As String = "Exclusion Management Filter"
    ''' <summary>
    ''' Object-typed title used as the caption of the warning shown when applying the filter fails.
    ''' </summary>
    Private _title As Object = "Exclusion Management"
    Private _projectApp As Microsoft.Office.Interop.MSProject.Application
    ''' <summary>
    ''' Maps each view key to its item collection; the All entry holds the same item objects as the
    ''' other groups, so a selection or count set in one group shows in All too.
    ''' </summary>
    Private _ExclusionGroups As Dictionary(Of ViewManagerViews, ObservableCollection(Of ExclusionMgmtItemData))
    ''' <summary>
    ''' The collection currently bound to the window; it is one of the ExclusionGroups values, not a
    ''' copy.
    ''' </summary>
    Private _Exclusions As ObservableCollection(Of ExclusionMgmtItemData)


    ''' <summary>
    ''' Cursor shown over the count column: Hand after counts are fetched, Arrow after they are
    ''' cleared.
    ''' </summary>
    Private _clickableColumnCursor As Input.Cursor
    Private _currentProfileName As String
    ''' <summary>
    ''' Mode flags for counting and filtering: Any treats each tag on its own, All looks for tasks
    ''' carrying every selected tag. The constructor and SetExclusionsItemsSource set both together.
    ''' </summary>
    Private _isGetAnySelected As Boolean
    Private _isGetAllSelected As Boolean
    Private _isAllSelected As Boolean
    Private _windowTopMost As Boolean
    ''' <summary>
    ''' Backs PreventFormUsage; True means the actions are blocked, whatever the field name
    ''' suggests.
    ''' </summary>
    Private _controlsEnabled As Boolean
    Private _addCommand As RelayCommand
    Private _removeCommand As RelayCommand
    Private _filterOnClickCommand As RelayCommand
    Private _getCommand As RelayCommand
    Private _setGroupCommand As RelayCommand
    Public Property ViewWindow As MVVM.View.ExclusionMgmtView
    Public Property ThisProject As Project
    Public Property SettingsProfile As SettingsViewModel.SettingsProfile
    ''' <summary>
    ''' Setting the name also reloads SettingsProfile from Common and copies its ShowWindowsOnTop
    ''' into WindowTopmost, so the constructor must set it before testing the profile.
    ''' </summary>
    Public Property CurrentProfileName As String
        Get
            Return _currentProfileName
        End Get
        Set(value As String)
            _currentProfileName = value
            OnPropertyChanged("CurrentProfileName")
            Me.SettingsProfile = Common.GetSettingsProfile()
            If Me.SettingsProfile IsNot Nothing Then
                Me.WindowTopmost = Me.SettingsProfile.ShowWindowsOnTop
            End If
        End Set
    End Property
    Public Property ExclusionGroups As Dictionary(Of ViewManagerViews, ObservableCollection(Of ExclusionMgmtItemData))
        Get
            Return _ExclusionGroups
        End Get
        Set(value As Dictionary(Of ViewManagerViews, ObservableCollection(Of ExclusionMgmtItemData)))
            _ExclusionGroups = value
            OnPropertyChanged("ExclusionGroups")
        End Set
    End Property

    Public Property AddCommand As RelayCommand
        Set(value As RelayCommand)
            _addCommand = value
            OnPropertyChanged("AddCommand")
        End Set
        Get
            Return _addCommand
        End Get
    End Property
    Public Property RemoveCommand As RelayCommand
        Set(value As RelayCommand)
            _removeCommand = value
            OnPropertyChanged("RemoveCommand")
        End Set
        Get
            Return _removeCommand
        End Get
    End Property
    Public Property FilterOnClickCommand As RelayCommand
        Set(ByVal value As RelayCommand)
            _filterOnClickCommand = value
            OnPropertyChanged("FilterOnClickCommand")
        End Set
        Get
            Return _filterOnClickCommand
        End Get
    End Property
    Public Property GetCommand As RelayCommand
        Set(value As RelayCommand)
            _getCommand = value
            OnPropertyChanged("GetCommand")
        End Set
        Get
            Return _getCommand
        End Get
    End Property
    Public Property SetGroupCommand As RelayCommand
        Set(value As RelayCommand)
            _setGroupCommand = value
            OnPropertyChanged("SetGroupCommand")
        End Set
        Get
            Return _setGroupCommand
        End Get
    End Property

    Public Property IsGetAnySelected As Boolean
        Get
            Return _isGetAnySelected
        End Get
        Set(value As Boolean)
            _isGetAnySelected = value
            OnPropertyChanged("IsGetAnySelected")
        End Set
    End Property
    Public Property IsGetAllSelected As Boolean
        Get
            Return _isGetAllSelected
        End Get
        Set(value As Boolean)
            _isGetAllSelected = value
            OnPropertyChanged("IsGetAllSelected")
        End Set
    End Property
    ''' <summary>
    ''' Setting this pushes the value onto every row of the current group only; rows in other groups
    ''' keep their state, except that shared items also change in All.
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
    Public Property WindowTopmost As Boolean
        Get
            Return _windowTopMost
        End Get
        Set(ByVal value As Boolean)
            _windowTopMost = value
            OnPropertyChanged("WindowTopmost")
        End Set
    End Property


    ''' <summary>
    ''' True when there is no profile or no positive exclusion field id; Get, Add, Remove and
    ''' filtering all test it first.
    ''' </summary>
    Public Property PreventFormUsage As Boolean
        Get
            Return _controlsEnabled
        End Get
        Set(ByVal value As Boolean)
            _controlsEnabled = value
            OnPropertyChanged("PreventFormUsage")
        End Set
    End Property

    Public Property Exclusions As ObservableCollection(Of ExclusionMgmtItemData)
        Get
            Return _Exclusions
        End Get
        Set(value As ObservableCollection(Of ExclusionMgmtItemData))
            _Exclusions = value
            OnPropertyChanged("Exclusions")
        End Set
    End Property


    ''' <summary>
    ''' One row of the window: Tag is the exact text written into and searched for in the exclusion
    ''' field, and Count is a string so it can hold "-" for not yet counted as well as a number.
    ''' </summary>
    Public Class ExclusionMgmtItemData : Inherits ObservableObject
        Private _name As String
        Private _selected As Boolean
        Private _count As String
        Private _groupName As String
        Private _tag As String

        Public Property Tag As String
            Set(value As String)
                _tag = value
                OnPropertyChanged("Tag")
            End Set
            Get
                Return _tag
            End Get
        End Property
        Public Property Name As String
            Set(value As String)
                _name = value
                OnPropertyChanged("Name")
            End Set
            Get
                Return _name
            End Get
        End Property
        Public Property Selected As Boolean
            Set(value As Boolean)
                _selected = value
                OnPropertyChanged("Selected")
            End Set
            Get
                Return _selected
            End Get
        End Property
        Public Property Count As String
            Set(value As String)
                _count = value
                OnPropertyChanged("Count")
            End Set
            Get
                Return _count
            End Get
        End Property
        Public Property GroupName As String
            Set(value As String)
                _groupName = value
                OnPropertyChanged("GroupName")
            End Set
            Get
                Return _groupName
            End Get
        End Property

        Public Sub New(groupName As String, name As String, count As String, tag As String)
            Me.GroupName = groupName
            Me.Name = name
            Me.Count = count
            Me.Tag = tag
        End Sub
    End Class

    ''' <summary>
    ''' Order matters: CurrentProfileName loads SettingsProfile, which decides PreventFormUsage, and
    ''' the groups must exist before SetExclusionsItemsSource looks up viewIndex. The warning comes
    ''' after the commands are built, so the window still opens with its actions blocked.
    ''' </summary>
    Public Sub New(viewWindow As MVVM.View.ExclusionMgmtView, viewIndex As ViewManagerViews)
        Me.ViewWindow = viewWindow
        ' The application and its active project are captured once: counting reads ThisProject as
        ' taken here, while Add and Remove act on the application's selection at call time.
        Me._projectApp = AddinModule.CurrentInstance.HostApplication
        Me.ThisProject = Me._projectApp.ActiveProject
        Me.CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        ' A field id of zero or less counts as no mapping.
        If SettingsProfile Is Nothing OrElse SettingsProfile.ExclusionFieldId <= 0 Then
            Me.PreventFormUsage = True
        Else
            Me.PreventFormUsage = False
        End If
        InitializeGroups()
        SetExclusionsItemsSource(viewIndex)
        ' The window starts in Any mode.
        IsGetAnySelected = True
        IsGetAllSelected = False

        'Initialize the "forms" commands
        Me.AddCommand = New RelayCommand(Sub() AddExclusion())
        Me.RemoveCommand = New RelayCommand(Sub() RemoveExclusion())
        ' The command parameter must be a ViewManagerViews value matching one of the three group
        ' keys.
        Me.SetGroupCommand = New RelayCommand(Sub(a) SetExclusionsItemsSource(CType(a, ViewManagerViews)))
        Me.GetCommand = New RelayCommand(Sub() GetExclusionsCounts())
        ' The command parameter is the clicked row's item, passed on to FilterForExclusion.
        Me.FilterOnClickCommand = New RelayCommand(Sub(a) FilterForExclusion(a))

        If PreventFormUsage Then
            Message.ShowMessage(New ShowMessageBoxArgs("You must establish an Exclusions field mapping in the active Settings Profile to use this window.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' In Any mode the filter matches the clicked item's tag; otherwise it matches tasks whose
    ''' field contains every selected item's tag, and the clicked item only has to pass the count
    ''' checks. Rows still showing "-" or 0 are ignored, so counts must be fetched first.
    ''' </summary>
    Private Sub FilterForExclusion(excludeItem As ExclusionMgmtItemData)
        If excludeItem Is Nothing Then Return
        If PreventFormUsage Then Return
        If excludeItem.Count = "-" Then Return
        ' IsNumeric guards CLng; for example Count "0" stops here and "12" goes on.
        If IsNumeric(excludeItem.Count) AndAlso CLng(excludeItem.Count) = 0 Then Return
        ' FilterEdit takes a field name, so the numeric id from the profile is converted first.
        Dim filterField = Me._projectApp.FieldConstantToFieldName(Me.SettingsProfile?.ExclusionFieldId)
        If IsGetAnySelected Then
            ' Creates or overwrites the filter with a single task criterion: field contains the
            ' clicked tag.
            Me._projectApp.FilterEdit(FILTERNAME, True, True, True,,, filterField,, "contains", excludeItem.Tag,, False)
        Else
            ' All mode uses the selected rows of the current group, not the clicked row's tag.
            Dim selectedItems = Exclusions.Where(Function(t) t.Selected).ToList()
            If selectedItems Is Nothing OrElse selectedItems.Count = 0 Then Return
            Dim firstItem = selectedItems(0)
            ' The first selected tag replaces the filter's criteria and the loop below appends the
            ' rest joined by And; selecting {1} and {2} gives field contains {1} And field
            ' contains {2}.
            Me._projectApp.FilterEdit(FILTERNAME, True, True, True,,, filterField,, "contains", firstItem.Tag,, False)
            If selectedItems.Count > 1 Then
                For i = 1 To selectedItems.Count - 1
                    Me._projectApp.FilterEdit(FILTERNAME, True,,,,, "", filterField, "contains", selectedItems(i).Tag, "And")
                Next
            End If
        End If
        SafeFilter(FILTERNAME)
        ' Moves the selection to the first row of the now filtered view.
        Me._projectApp.SelectBeginning()
    End Sub


    ''' <summary>
    ''' Any exception from FilterApply is caught and reported with ViewWindow as owner, so a failed
    ''' filter never reaches the calling command.
    ''' </summary>
    Private Sub SafeFilter(Optional sFilterName As String = "All Tasks")
        Try
            Me._projectApp.FilterApply(sFilterName)
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs("The tool failed to focus a task based view to filter your Project file, and is unable to continue. " &
                                                       "Please set the top pane of your project as a task based view and try again.", _title,
                                                       Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), Me.ViewWindow)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Builds the three groups; All must be added first because each later group copies its item
    ''' references into it. Every item starts with Count "-". Tags are wrapped in braces so a
    ''' contains test on "{1}" does not match "{10}", "{11}" or "{14}".
    ''' </summary>
    Private Sub InitializeGroups()
        ExclusionGroups = New Dictionary(Of ViewManagerViews, ObservableCollection(Of ExclusionMgmtItemData))

        ExclusionGroups.Add(ViewManagerViews.ExclusionMgmtView_All, New ObservableCollection(Of ExclusionMgmtItemData))

        Dim scheduleReports = New ObservableCollection(Of ExclusionMgmtItemData)
        Dim groupName As String = "Schedule Reports"
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Baseline Summary Alignment", "-", "{BSA}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Slipped Tasks", "-", "{SLT}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Tasks Needing Status", "-", "{TNS}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Look Ahead", "-", "{LOA}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Period/Baseline Variances", "-", "{PBV}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Current Execution Index", "-", "{CEI}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Baseline Exectuion Index", "-", "{BEI}"))
        scheduleReports.Add(New ExclusionMgmtItemData(groupName, "Major Event Summary", "-", "{MES}"))
        ExclusionGroups.Add(ViewManagerViews.ExclusionMgmtView_ScheduleReports, scheduleReports)
        For Each item In scheduleReports
            ExclusionGroups(ViewManagerViews.ExclusionMgmtView_All).Add(item)
        Next

        Dim inspectScheduleItems = New ObservableCollection(Of ExclusionMgmtItemData)
        groupName = "DCMA 14-Point and DECM Checks"
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "1.  Missing Logic", "-", "{1}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "2.  Leads", "-", "{2}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "3.  Lags", "-", "{3}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "4.  FS Relationship Types", "-", "{4}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "5.  Hard Constraints", "-", "{5}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "6.  High Float", "-", "{6}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "7.  Negative Float", "-", "{7}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "8.  High Duration", "-", "{8}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "9.  Invalid Dates", "-", "{9}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "10. Missing Resources", "-", "{10}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "11. Missed Tasks", "-", "{11}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "14. Baseline Execution Index", "-", "{14}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A204b) Dangling Starts Or Finishes", "-", "{06A204b}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A205a) Use Of Lags", "-", "{06A205a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A208a) Summary With Logic", "-", "{06A208a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A209a) Use Of Hard Constraints", "-", "{06A209a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A210a) LOE Tasks With Non-LOE Successor", "-", "{06A210a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A212a) Out Of Sequence", "-", "{06A212a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A501a) Missing Baseline Start Or Finish Dates", "-", "{06A501a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A504a) Prior Month Actual Start Change", "-", "{06A504a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A504b) Prior Month Actual Finish Change", "-", "{06A504b}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A506a) Invalid Actual Start And Finish", "-", "{06A506a}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A506b) Invalid Forecast Start And Finish", "-", "{06A506b}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(06A506c) Forecast Dates Riding the Status Date", "-", "{06A506c}"))
        inspectScheduleItems.Add(New ExclusionMgmtItemData(groupName, "(10A303a) Do All PPs Have Duration?", "-", "{10A303a}"))
        ExclusionGroups.Add(ViewManagerViews.ExclusionMgmtView_InspectSchedule, inspectScheduleItems)

        For Each item In inspectScheduleItems
            ExclusionGroups(ViewManagerViews.ExclusionMgmtView_All).Add(item)
        Next
    End Sub
    Private Sub SetExclusionsItemsSource(viewIndex As ViewManagerViews)
        ' Exclusions refers to the group's own collection, not a copy. Switching groups clears the
        ' "All" count mode flag and returns to "Any" mode.
        Me.Exclusions = ExclusionGroups(viewIndex)
        IsGetAllSelected = False
        IsGetAnySelected = True
    End Sub
    ''' <summary>
    ''' Sets Selected on each row, which raises a change per row so each check box updates.
    ''' </summary>
    Private Sub ToggleAllSelection(value As Boolean)
        For Each item In Me.Exclusions
            item.Selected = value
        Next
    End Sub
    ''' <summary>
    ''' Reads the exclusion field of every task once, then counts in memory. In Any mode each
    ''' selected item gets its own count; in All mode one count of tasks holding every selected tag
    ''' goes to all of them. Example: tasks "{1}{2}", "{1}" and "{2}" with items {1} and {2}
    ''' selected give 2 and 2 in Any mode, 1 and 1 in All mode. Unselected rows keep their old
    ''' Count.
    ''' </summary>
    Private Sub GetExclusionsCounts()
        If Me.PreventFormUsage Then
            Message.ShowMessage(New ShowMessageBoxArgs("You must establish an Exclusions field mapping in the active Settings Profile to use this window.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), Nothing)
            Return
        End If
        Dim projectTasks As New List(Of String)
        Dim fieldID As Long = SettingsProfile.ExclusionFieldId
        Dim fieldValue As Long
        For Each tsk As Microsoft.Office.Interop.MSProject.Task In Me.ThisProject.Tasks
            ' Null entries in the task collection are skipped.
            If tsk Is Nothing Then Continue For
            ' Each entry is the field text of one task; the tests below are plain substring
            ' matches on this text.
            projectTasks.Add(tsk.GetField(fieldID))
        Next

        Dim selectedItems = Exclusions.Where(Function(t) t.Selected).ToList()
        If selectedItems.Count = 0 Then
            Message.ShowMessage(New ShowMessageBoxArgs("You must select at least one Exclusion Area to get the count of.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), Nothing)
        End If

        If IsGetAnySelected Then
            For Each item In selectedItems
                fieldValue = 0
                ' String.Contains is case-sensitive, so a tag only matches when written exactly as
                ' the item's Tag.
                fieldValue = projectTasks.Where(Function(t) t.Contains(item.Tag))?.Count().ToString()
                item.Count = fieldValue.ToString()
            Next
        ElseIf IsGetAllSelected Then
            'projectTasks that capture all selectedItems
            fieldValue = 0
            fieldValue = projectTasks.Where(Function(t) selectedItems.All(Function(w) t.Contains(w.Tag)))?.Count()
            For Each item In selectedItems
                item.Count = fieldValue
            Next
        End If

        ' Counts are now numbers, so the count column is shown as clickable for filtering.
        ClickableColumnCursor = Input.Cursors.Hand
    End Sub
    ''' <summary>
    ''' Resets only the current group's rows to "-", which FilterForExclusion refuses, and restores
    ''' the arrow cursor.
    ''' </summary>
    Private Sub ClearExclusionCounts()
        For Each item As ExclusionMgmtItemData In Exclusions
            item.Count = "-"
        Next
        ClickableColumnCursor = Input.Cursors.Arrow
    End Sub
    Public Property ClickableColumnCursor As Input.Cursor
        Get
            Return _clickableColumnCursor
        End Get
        Set(ByVal value As Input.Cursor)
            _clickableColumnCursor = value
            OnPropertyChanged("ClickableColumnCursor")
        End Set
    End Property
    ''' <summary>
    ''' For each selected row and each task selected in Project, appends the row's tag when the
    ''' field does not already contain it; "{SLT}" plus {LOA} becomes "{SLT}{LOA}". The HashSet keys
    ''' on UniqueID, so 2 rows applied to 3 tasks report at most 3 tasks, not 6.
    ''' </summary>
    Private Sub AddExclusion()
        If PreventFormUsage Then
            Message.ShowMessage(New ShowMessageBoxArgs("You must establish an Exclusions field mapping in the active Settings Profile to use this window.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), Nothing)
            Return
        End If
        ' With no Project selection the method returns quietly, before any counts are cleared.
        If _projectApp Is Nothing OrElse _projectApp.ActiveSelection Is Nothing OrElse _projectApp.ActiveSelection.Tasks Is Nothing OrElse _projectApp.ActiveSelection.Tasks.Count = 0 Then Return
        ' Field edits make the shown counts stale, so they are reset to "-" before writing.
        ClearExclusionCounts()

        Dim selectedTasks = _projectApp.ActiveSelection.Tasks
        Dim exclusionsFieldId As Long = SettingsProfile.ExclusionFieldId
        Dim taskExclusionFieldValue As String
        Dim taskExclusionFieldUpdated As New HashSet(Of Integer)

        ' Busy cursor during the COM loop; the Finally block restores the arrow even when an
        ' exception is logged.
        Me.ViewWindow.Cursor = Input.Cursors.AppStarting
        Try
            'for each selected exclusion item
            For Each item In Exclusions.Where(Function(t) t.Selected)
                'for each selected tasks
                For Each tsk As Microsoft.Office.Interop.MSProject.Task In selectedTasks
                    If tsk Is Nothing Then Continue For
                    'get tasks value for the relevant Exclusions field
                    taskExclusionFieldValue = tsk.GetField(exclusionsFieldId)
                    'append the exclusion tag if it is not present yet
                    If String.IsNullOrWhiteSpace(taskExclusionFieldValue) OrElse
                        Not taskExclusionFieldValue.Contains(item.Tag) Then
                        ' Tags are joined with no separator; the braces around each tag keep them
                        ' apart.
                        tsk.SetField(exclusionsFieldId, taskExclusionFieldValue & item.Tag)
                        taskExclusionFieldUpdated.Add(tsk.UniqueID)
                    End If
                Next
            Next
            Message.ShowMessage(New ShowMessageBoxArgs($"All done. Applied the selected exclusions to {taskExclusionFieldUpdated.Count} tasks.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information), Nothing)

        Catch ex As Exception
            ' An exception from any task is logged through ErrorLogger and stops the remaining
            ' edits; fields already written keep their new value.
            Dim errLogger = New ErrorLogger(ViewWindow)
            errLogger.LogException(ex, False)
        Finally
            ViewWindow.Cursor = Input.Cursors.Arrow
        End Try
    End Sub
    ''' <summary>
    ''' For each selected row and each task selected in Project, deletes the tag from the field, so
    ''' "{SLT}{LOA}" without {SLT} becomes "{LOA}". Distinct changed tasks are counted by UniqueID,
    ''' as in AddExclusion.
    ''' </summary>
    Private Sub RemoveExclusion()
        If PreventFormUsage Then
            Message.ShowMessage(New ShowMessageBoxArgs("You must establish an Exclusions field mapping in the active Settings Profile to use this window.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), Nothing)
            Return
        End If
        If _projectApp Is Nothing OrElse _projectApp.ActiveSelection Is Nothing OrElse _projectApp.ActiveSelection.Tasks Is Nothing OrElse _projectApp.ActiveSelection.Tasks.Count = 0 Then Return

        ClearExclusionCounts()
        Dim selectedTasks = _projectApp.ActiveSelection.Tasks
        Dim exclusionsFieldId As Long = SettingsProfile.ExclusionFieldId
        Dim taskExclusionFieldValue As String
        Dim taskExclusionFieldUpdated As New HashSet(Of Integer)
        Try
            'for each selected exclusion item
            For Each item In Exclusions.Where(Function(t) t.Selected)
                'for each selected tasks
                For Each tsk As Microsoft.Office.Interop.MSProject.Task In selectedTasks
                    If tsk Is Nothing Then Continue For
                    'get tasks value for the relevant Exclusions field
                    taskExclusionFieldValue = tsk.GetField(exclusionsFieldId)
                    'perform replacement
                    If taskExclusionFieldValue.Contains(item.Tag) Then
                        ' Replace removes every occurrence, so a tag that appears twice is cleared
                        ' in one pass.
                        taskExclusionFieldValue = taskExclusionFieldValue.Replace(item.Tag, "")
                        tsk.SetField(exclusionsFieldId, taskExclusionFieldValue)
                        ' A task that loses several tags is still counted once.
                        taskExclusionFieldUpdated.Add(tsk.UniqueID)
                    End If
                Next
            Next
            Message.ShowMessage(New ShowMessageBoxArgs($"All done. Removed the selected exclusions from {taskExclusionFieldUpdated.Count} tasks.", "Schedule Assistant Settings", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information), Nothing)

        Catch ex As Exception
            ' As in AddExclusion, logging stops the loop and earlier edits remain.
            Dim errLogger = New ErrorLogger(ViewWindow)
            errLogger.LogException(ex, False)
        Finally
            ViewWindow.Cursor = Input.Cursors.Arrow
        End Try
    End Sub


End Class

End Namespace
