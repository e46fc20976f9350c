' Backs the network trace window of a Microsoft Project add-in. It keeps a list of trace-point
' tasks, filled from the Major Event field of the active project or added one at a time by Unique
' ID, and passes them to NetworkTraceModel for forward, backward or between traces. The trace
' commands run their work on a task-pool thread and disable their own buttons until the work ends.
' Each run wraps its Project operations in prepare and end_prepare, which switch calculation to
' manual and restore it, counting nested calls. The direction check properties choose the visible
' panel and the button text, and Append and Total Slack each disable the other. The settings
' profile selected through ProfileName supplies every field ID used to verify and retrieve data.
Imports System.Windows
Imports ScheduleAssistant.Core
Imports MSP = Microsoft.Office.Interop.MSProject
Imports System.Windows.Threading
Imports MSO = Microsoft.Office.Core
Imports ScheduleAssistant.MVVM.Model.NetworkTraceModel
Imports ScheduleAssistant.MVVM.Model
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Namespace MVVM.ViewModel
Public Class NetworkTraceViewModel
    Inherits ObservableObject

#Region "Properties"
    ''' <summary>
    ''' One row for a field chooser: a Project field constant, its raw and display names, and a sort
    ''' position that the constructor looks up in SortMap.
    ''' </summary>
    Public Class ProjFieldComboData
        Public Property FieldID As Long
        Public Property FieldName As String
        Public Property FieldDisplayName As String
        Public Property SortID As Long

        ''' <summary>
        ''' Builds and returns a new dictionary on every read, pairing field constants with sort
        ''' positions starting at 1. Fields that are not listed have no entry. The constructor reads
        ''' the property twice, so it builds the dictionary twice.
        ''' </summary>
        Public Shared ReadOnly Property SortMap As Dictionary(Of MSP.PjField, Integer)
            Get
                Dim fieldSortMap As New Dictionary(Of MSP.PjField, Integer)
                fieldSortMap.Add(188743723, 1)
                fieldSortMap.Add(188744162, 2)
                fieldSortMap.Add(188744173, 3)
                fieldSortMap.Add(188744184, 4)
                fieldSortMap.Add(188744195, 5)
                fieldSortMap.Add(188744206, 6)
                fieldSortMap.Add(188744224, 7)
                fieldSortMap.Add(188744235, 8)
                fieldSortMap.Add(188744246, 9)
                fieldSortMap.Add(188744257, 10)
                fieldSortMap.Add(188744268, 11)
                fieldSortMap.Add(188743724, 12)
                fieldSortMap.Add(188744163, 13)
                fieldSortMap.Add(188744174, 14)
                fieldSortMap.Add(188744185, 15)
                fieldSortMap.Add(188744196, 16)
                fieldSortMap.Add(188744207, 17)
                fieldSortMap.Add(188744236, 19)
                fieldSortMap.Add(188744247, 20)
                fieldSortMap.Add(188744258, 21)
                fieldSortMap.Add(188744269, 22)
                fieldSortMap.Add(188743945, 23)
                fieldSortMap.Add(188743946, 24)
                fieldSortMap.Add(188743947, 25)
                fieldSortMap.Add(188743948, 26)
                fieldSortMap.Add(188743949, 27)
                fieldSortMap.Add(188743950, 28)
                fieldSortMap.Add(188743951, 29)
                fieldSortMap.Add(188743952, 30)
                fieldSortMap.Add(188743953, 31)
                fieldSortMap.Add(188743954, 32)
                fieldSortMap.Add(188744117, 33)
                fieldSortMap.Add(188743732, 34)
                fieldSortMap.Add(188743735, 35)
                fieldSortMap.Add(188743738, 36)
                fieldSortMap.Add(188743741, 37)
                fieldSortMap.Add(188743744, 38)
                fieldSortMap.Add(188743962, 39)
                fieldSortMap.Add(188743964, 40)
                fieldSortMap.Add(188743966, 41)
                fieldSortMap.Add(188743968, 42)
                fieldSortMap.Add(188743970, 43)
                fieldSortMap.Add(188743733, 44)
                fieldSortMap.Add(188743736, 45)
                fieldSortMap.Add(188743739, 46)
                fieldSortMap.Add(188743742, 47)
                fieldSortMap.Add(188743745, 48)
                fieldSortMap.Add(188743963, 49)
                fieldSortMap.Add(188743965, 50)
                fieldSortMap.Add(188743967, 51)
                fieldSortMap.Add(188743969, 52)
                fieldSortMap.Add(188743971, 53)

                Return fieldSortMap
            End Get
        End Property

        ''' <summary>
        ''' SortID comes only from SortMap. When FieldID is not a key it is 0, which is below every
        ''' mapped position.
        ''' </summary>
        Public Sub New(ByVal lFieldID As Long, ByVal sFieldName As String, ByVal sFieldDisplayName As String, Optional ByVal lSortID As Long = 0)
            FieldID = lFieldID
            FieldName = sFieldName
            FieldDisplayName = sFieldDisplayName
            If SortMap.ContainsKey(FieldID) Then
                SortID = SortMap.Item(FieldID)
            Else
                SortID = 0
            End If

        End Sub
    End Class

    ''' <summary>
    ''' One trace point: the task Unique ID, the trace code or event text shown for it, and the task
    ''' finish date that SortTraceList orders by. Only Selected raises a change notification, so row
    ''' checkboxes and ToggleAllSelection stay in step. The other properties are set once, in the
    ''' constructor.
    ''' </summary>
    Public Class TraceListData
        Inherits ObservableObject

        Private _selected As Boolean

        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                _selected = value
                OnPropertyChanged("Selected")
            End Set
        End Property

        Public Property UID As Long
        Public Property EventName As String
        Public Property FinishDate As Date

        Public Sub New(ByVal lTaskUID As Long, ByVal sEventName As String, ByVal sFinishDate As Date)
            UID = lTaskUID
            EventName = sEventName
            FinishDate = sFinishDate
        End Sub

    End Class

    Private Property ViewWindow As MVVM.View.NetworkTraceView
    Private Const _title As String = "Network Trace"
    Private Const DEFAULT_PROFILE As String = "Default Profile"
    Private _errorLogger As ErrorLogger
    ''' <summary>
    ''' Name of the task filter that GetFieldValues creates or overwrites, then applies, to show
    ''' only tasks whose chosen field is not empty.
    ''' </summary>
    Private Const sMYfilter As String = "Filter_Network_Trace"
    Public actFlag As Boolean
    Private vMilestones As Object
    Private vDeadlines As Object
    Private bFromLoad As Boolean
    ''' <summary>
    ''' lCurrCalc holds the calculation mode saved by the outermost prepare. prepareDepth counts
    ''' prepare calls not yet closed by end_prepare. prepareLock serialises both, because the trace
    ''' work that calls them runs on a task-pool thread.
    ''' </summary>
    Private lCurrCalc As Integer
    Private prepareDepth As Integer
    Private ReadOnly prepareLock As New Object
    ''' <summary>
    ''' Filter that was active before a trace or retrieve; it is applied again afterwards so the
    ''' user's view comes back.
    ''' </summary>
    Private sCurrFilter As String
    Private sCurrSort As String
    Private sArray() As Object
    Private xlArray As Object

    Private _settingsProfile As SettingsViewModel.SettingsProfile
    ''' <summary>
    ''' Loaded through GetSettingsProfile on the first read while empty, and reloaded by the
    ''' ProfileName setter. Callers still check it for Nothing after reading it.
    ''' </summary>
    Public Property SettingsProfile As SettingsViewModel.SettingsProfile
        Get
            If _settingsProfile Is Nothing Then
                _settingsProfile = GetSettingsProfile()
            End If
            Return _settingsProfile
        End Get
        Set(value As SettingsViewModel.SettingsProfile)
            _settingsProfile = value
        End Set
    End Property

    Private _profileName As String

    Private _isAllSelected As Boolean
    ''' <summary>
    ''' Setting this pushes the value to every row through ToggleAllSelection. Checking or
    ''' unchecking a single row does not update this flag.
    ''' </summary>
    Public Property IsAllSelected() As Boolean
        Get
            Return _isAllSelected
        End Get
        Set(value As Boolean)
            _isAllSelected = value
            ToggleAllSelection(value)
            OnPropertyChanged("IsAllSelected")
        End Set
    End Property

    Private _networkTraceModel As NetworkTraceModel
    ''' <summary>
    ''' Created on first read and wired back to this view model, the view window and the Project
    ''' application. ViewWindow must already be set by then, as the constructor does, or the model
    ''' receives Nothing. A model assigned through the setter gets none of this wiring.
    ''' </summary>
    Public Property NetworkTraceModel As NetworkTraceModel
        Get
            If _networkTraceModel Is Nothing Then
                _networkTraceModel = New NetworkTraceModel
                _networkTraceModel.ViewModel = Me
                _networkTraceModel.ViewWindow = ViewWindow
                _networkTraceModel.ProjectApp = ProjectApp
            End If
            Return _networkTraceModel
        End Get
        Set(value As NetworkTraceModel)
            _networkTraceModel = value
        End Set
    End Property

    Private _projectApp As MSP.Application
    ''' <summary>
    ''' Cast from the add-in's host application on first read and cached for the life of this view
    ''' model.
    ''' </summary>
    Public Property ProjectApp As MSP.Application
        Get
            If _projectApp Is Nothing Then
                _projectApp = CType(AddinModule.CurrentInstance.HostApplication, MSP.Application)
            End If

            Return _projectApp
        End Get
        Set(value As MSP.Application)
            _projectApp = value
        End Set
    End Property
#End Region

#Region "Binding"

#Region "database"

    Private _traceList As ObservableCollection(Of TraceListData)
    Private _traceSelected As TraceListData
    Private _pointsIdentifier As String
    Private _traceCode As String
    Private _status As String
    Private _traceUID As Long
    Private _startingUID As Long
    Private _endingUID As Long

#End Region
    Private _traceForwardIsChecked As Boolean
    Private _traceBackIsChecked As Boolean
    Private _traceBetweenIsChecked As Boolean
    Private _appendIsChecked As Boolean
    Private _totalSlackTraceIsChecked As Boolean
    Private _appendIsEnabled As Boolean
    Private _totalSlackTraceIsEnabled As Boolean
    Private _isTraceBackEnabled As Boolean
    Private _isTraceBetweenEnabled As Boolean
    Private _countDisplay As String
    Private _traceDirection As String

    Public Property IsAppendEnabled() As Boolean
        Get
            Return _appendIsEnabled
        End Get
        Set(value As Boolean)
            _appendIsEnabled = value
            OnPropertyChanged("IsAppendEnabled")
        End Set
    End Property

    Public Property IsTotalSlackTraceEnabled() As Boolean
        Get
            Return _totalSlackTraceIsEnabled
        End Get
        Set(value As Boolean)
            _totalSlackTraceIsEnabled = value
            OnPropertyChanged("IsTotalSlackTraceEnabled")
        End Set
    End Property
    ''' <summary>
    ''' Only a change to True switches panels: it shows the between panel and hides the
    ''' one-direction panel. Turning it off changes no visibility, because the option being turned
    ''' on sets the panels itself. The button text is left alone here.
    ''' </summary>
    Public Property TraceBetweenIsChecked() As Boolean
        Get
            Return _traceBetweenIsChecked
        End Get
        Set(value As Boolean)
            If value <> _traceBetweenIsChecked Then

                If value = True Then
                    TraceBetweenVisibility = Visibility.Visible
                    TraceOneDirectionVisibility = Visibility.Collapsed
                End If
            End If
            _traceBetweenIsChecked = value
            OnPropertyChanged("TraceBetweenIsChecked")
        End Set
    End Property

    Private _traceButtonText As String

    Public Property TraceButtonText() As String
        Get
            Return _traceButtonText
        End Get
        Set(value As String)
            _traceButtonText = value
            OnPropertyChanged("TraceButtonText")
        End Set
    End Property

    Private _traceOneDirectionVisibility As Visibility

    Public Property TraceOneDirectionVisibility() As Visibility
        Get
            Return _traceOneDirectionVisibility
        End Get
        Set(value As Visibility)
            _traceOneDirectionVisibility = value
            OnPropertyChanged("TraceOneDirectionVisibility")
        End Set
    End Property

    Private _traceBetweenVisibility As Visibility

    Public Property TraceBetweenVisibility() As Visibility
        Get
            Return _traceBetweenVisibility
        End Get
        Set(value As Visibility)
            _traceBetweenVisibility = value
            OnPropertyChanged("TraceBetweenVisibility")
        End Set
    End Property

    ''' <summary>
    ''' While Total Slack is checked, the Append control is disabled. AppendIsChecked does the
    ''' reverse, so checking either one disables the other's control.
    ''' </summary>
    Public Property TotalSlackTraceIsChecked() As Boolean
        Get
            Return _totalSlackTraceIsChecked
        End Get
        Set(value As Boolean)
            _totalSlackTraceIsChecked = value
            IsAppendEnabled = Not value
            OnPropertyChanged("TotalSlackTraceIsChecked")
        End Set
    End Property

    ''' <summary>
    ''' On a change to True this sets the button text to "Trace Back" and shows the one-direction
    ''' panel. StartTraceOneWay reads this flag to decide whether to run the backward pass.
    ''' </summary>
    Public Property TraceBackIsChecked() As Boolean
        Get
            Return _traceBackIsChecked
        End Get
        Set(value As Boolean)
            If value <> _traceBackIsChecked Then

                If value = True Then
                    TraceButtonText = "Trace Back"
                    TraceOneDirectionVisibility = Visibility.Visible
                    TraceBetweenVisibility = Visibility.Collapsed
                End If
            End If
            _traceBackIsChecked = value
            OnPropertyChanged("TraceBackIsChecked")
        End Set
    End Property

    Public Property AppendIsChecked() As Boolean
        Get
            Return _appendIsChecked
        End Get
        Set(value As Boolean)
            _appendIsChecked = value
            IsTotalSlackTraceEnabled = Not value
            OnPropertyChanged("AppendIsChecked")
        End Set
    End Property

    ''' <summary>
    ''' Same panel switching as TraceBackIsChecked, with "Trace Forward" as the button text. If both
    ''' direction flags are set, StartTraceOneWay runs the forward pass first and then the backward
    ''' pass.
    ''' </summary>
    Public Property TraceForwardIsChecked() As Boolean
        Get
            Return _traceForwardIsChecked
        End Get
        Set(value As Boolean)
            If value <> _traceForwardIsChecked Then

                If value = True Then
                    TraceButtonText = "Trace Forward"
                    TraceOneDirectionVisibility = Visibility.Visible
                    TraceBetweenVisibility = Visibility.Collapsed
                End If
            End If
            _traceForwardIsChecked = value
            OnPropertyChanged("TraceForwardIsChecked")
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it holds an Object. It is the CanExecute of TraceBackCommand and
    ''' is cleared while a one-way trace runs.
    ''' </summary>
    Public Property IsTraceBackEnabled()
        Get
            Return _isTraceBackEnabled
        End Get
        Set(value)
            _isTraceBackEnabled = value
            OnPropertyChanged("IsTraceBackEnabled")
        End Set
    End Property

    ''' <summary>
    ''' The CanExecute of TraceBetweenCommand; it is cleared while a between trace runs.
    ''' </summary>
    Public Property IsTraceBetweenEnabled() As Boolean
        Get
            Return _isTraceBetweenEnabled
        End Get
        Set(value As Boolean)
            _isTraceBetweenEnabled = value
            OnPropertyChanged("IsTraceBetweenEnabled")
        End Set
    End Property

    Public Property CountDisplay() As String
        Get
            Return _countDisplay
        End Get
        Set(value As String)
            _countDisplay = value
            OnPropertyChanged("CountDisplay")
        End Set
    End Property

    Public Property TraceDirection() As String
        Get
            Return _traceDirection
        End Get
        Set(value As String)
            _traceDirection = value
            OnPropertyChanged("TraceDirection")
        End Set
    End Property

    ''' <summary>
    ''' Runs the one-way traces for the selected rows. prepare comes first, so calculation stays
    ''' manual for the whole run, and the Finally always reaches end_prepare. Reassigning
    ''' ProfileName reloads the profile. If the add-in's current profile name has changed, the
    ''' setter clears TraceList, and the selection check below then reports that no task is
    ''' selected.
    ''' </summary>
    Private Sub StartTraceOneWay()

        Try

            Me.prepare()
            sCurrFilter = ProjectApp.ActiveProject.CurrentFilter
            ProfileName = AddinModule.CurrentInstance.CurrentProfileName
            ProjectApp.DisplayAlerts = False

            ' Either verification failing ends the run here. The exit still passes through the
            ' Finally, so calculation and alerts are restored.
            If NetworkTraceModel.Verify_Trace_Field = False Then Exit Sub

            If Me.Verify_Slack_Trace_Fields = False Then Exit Sub


            ' A null list, an empty list and a list with no checked row all lead to the same
            ' warning.
            If TraceList Is Nothing OrElse TraceList.Count = 0 OrElse TraceList.Where(Function(td) td.Selected = True).Count = 0 Then
                Message.ShowMessage(
                New ShowMessageBoxArgs(
                    "Please select at least one task to trace.",
                    _title,
                     MessageBoxButtons.OK,
                     MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If
            Dim cnt As Integer
            Dim tempTraceList As List(Of TraceListData)
            ' The selected rows are copied into a separate list, so the loop counts and positions
            ' stay fixed for the whole run.
            tempTraceList = TraceList.Where(Function(td) td.Selected = True).ToList()
            ' The trace fields are cleared once, before either direction runs. The Total Slack
            ' flag is passed along so the model can clear the fields that mode uses.
            NetworkTraceModel.ClearTraceFields(TotalSlackTraceIsChecked)

            ' Each item is passed with its position and the total count, for example item 2 of 5.
            ' The loop stops after any item that leaves the model's IsStopTrace set.
            If TraceForwardIsChecked Then

                StatBar("Trace forward in progress")

                cnt = 1
                For Each trace_item As TraceListData In tempTraceList

                    StatBar("Trace forward Item " & cnt & " of " & tempTraceList.Count)

                    NetworkTraceModel.TraceForward(trace_item.UID, trace_item.EventName, cnt, tempTraceList.Count, AppendIsChecked)
                    cnt += 1

                    If NetworkTraceModel.IsStopTrace = True Then Exit For

                Next

            End If

            If TraceBackIsChecked Then

                StatBar("Trace back in progress")

                cnt = 1

                ' For a Total Slack trace, milestones are released once before the loop. The outer
                ' Finally restores them even if a trace throws part way through.
                If TotalSlackTraceIsChecked = True Then


                    NetworkTraceModel.Release_Milestone()


                End If


                Try
                    For Each trace_item As TraceListData In tempTraceList

                        StatBar("Trace back Item " & cnt & " of " & tempTraceList.Count)
                        Try

                            ' Per item, the task gets a finish-no-later-than constraint at its
                            ' target date, and the project is recalculated before the backward
                            ' trace reads it. The inner Finally clears that constraint before the
                            ' next item, so only one item is constrained at a time.
                            If TotalSlackTraceIsChecked = True Then

                                SetConstraints(trace_item.UID, True)
                                ProjectApp.CalculateAll()

                            End If

                            NetworkTraceModel.TraceBackward(trace_item.UID, trace_item.EventName, cnt, tempTraceList.Count, AppendIsChecked, TotalSlackTraceIsChecked)

                        Finally
                            If TotalSlackTraceIsChecked = True Then

                                SetConstraints(trace_item.UID, False)

                            End If
                        End Try
                        cnt += 1

                        If NetworkTraceModel.IsStopTrace = True Then Exit For

                    Next
                Finally
                    If TotalSlackTraceIsChecked = True Then

                        NetworkTraceModel.Restore_Milestones()

                    End If
                End Try

                ' Only after a backward pass does this move to the first row, apply the saved
                ' filter again and sort by ID.
                ProjectApp.SelectBeginning()

                ProjectApp.FilterApply(sCurrFilter)

                ProjectApp.Sort("ID", True)

            End If

            StatBar("")

            Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "Process Complete!",
                        _title,
                         MessageBoxButtons.OK,
                         MessageBoxIcon.Information), ViewWindow)

        Catch ex As Exception
            ' Exceptions are logged without being rethrown, so the awaiting command still
            ' re-enables its button.
            _errorLogger.LogException(ex, False)
        Finally
            Me.end_prepare()
        End Try

    End Sub

    ''' <summary>
    ''' Requires a Major Event field in the profile and a sheet view that accepts selection. The
    ''' stored field constant is turned into a field name and back into a constant. GetFieldValues
    ''' needs the name to build the filter and the constant to read each task's value.
    ''' </summary>
    Private Sub Retrieve()
        Try
            If (SettingsProfile Is Nothing OrElse SettingsProfile.MajorEventFieldId = 0) Then
                Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            "Please identify the Major Event field in your Settings Profile.",
                            _title,
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            If Not InGanttMode() Then
                Message.ShowMessage(
                            New ShowMessageBoxArgs(
                                "This function can only be used while Project is in a Gantt view.",
                                _title,
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            Dim lFld As Long = ProjectApp.FieldNameToFieldConstant(SafeFieldConstToFieldName(SettingsProfile.MajorEventFieldId))

            GetFieldValues(SafeFieldConstToFieldName(SettingsProfile.MajorEventFieldId), lFld)

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one trace point after three checks: the Unique ID is nonzero and a trace code is
    ''' entered, the task exists, and the ID is not already listed. The row takes the task's own
    ''' UniqueID and Finish. The list is then sorted again by finish date, so a task finishing
    ''' before every existing row lands first. The inputs are cleared for the next entry.
    ''' </summary>
    Public Sub Add()
        Try
            If TraceUID = 0 Or (TraceCode Is Nothing OrElse TraceCode = "") Then
                Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            "Please enter a value for the task Unique ID and Trace Code.",
                            _title,
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            If Not IsTask(TraceUID) Then
                Message.ShowMessage(
                                New ShowMessageBoxArgs(
                                    "Task Unique ID not found in this schedule.",
                                    _title,
                                     MessageBoxButtons.OK,
                                     MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            If TraceList IsNot Nothing AndAlso TraceList.Any(Function(TraceListData) TraceListData.UID = TraceUID) Then
                Message.ShowMessage(
                                New ShowMessageBoxArgs(
                                    "Task Unique ID " & CStr(TraceUID) & " is already in the list.",
                                    _title,
                                     MessageBoxButtons.OK,
                                     MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            Dim oTask As MSP.Task = ProjectApp.ActiveProject.Tasks.UniqueID(TraceUID)

            Dim newTrace As New TraceListData(oTask.UniqueID, TraceCode, CDate(oTask.Finish))



            If TraceList Is Nothing Then
                TraceList = New ObservableCollection(Of TraceListData)
            End If

            TraceList.Add(newTrace)

            SortTraceList()

            TraceUID = 0
            TraceCode = ""


        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Both IDs must be nonzero and must name existing tasks. The ProfileName currently set is
    ''' written to the ONT_Profile document property before the trace starts.
    ''' </summary>
    Public Sub StartTraceBetween()
        Try
            If NetworkTraceModel.Verify_Trace_Field = False Then Exit Sub

            If StartingUID = 0 Or EndingUID = 0 Then
                Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            "You must enter a Starting Task ID and an Ending Task ID.",
                            _title,
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If


            If Not IsTask(StartingUID) Then
                Message.ShowMessage(
                            New ShowMessageBoxArgs(
                                "Starting ID not found in this schedule.",
                                _title,
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            If Not IsTask(EndingUID) Then
                Message.ShowMessage(
                            New ShowMessageBoxArgs(
                                "Ending ID not found in this schedule.",
                                _title,
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            SetCustomDocumentProperty(ProfileName)
            StatBar("TraceBetween in progress")

            ' prepare and end_prepare bracket the model's between trace, so calculation stays
            ' manual while it runs.
            Me.prepare()
            NetworkTraceModel.TraceBetween(StartingUID, EndingUID)

            Me.end_prepare()

            StatBar("")

            Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "Process Complete!",
                        _title,
                         MessageBoxButtons.OK,
                         MessageBoxIcon.Information), ViewWindow)

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the model's redundant-link report, passing False. Errors are only logged.
    ''' </summary>
    Private Sub RedundantLinks()
        Try
            NetworkTraceModel.RedundantLinkReport(False)
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when Total Slack is unchecked. When it is checked, the float, prior-finish and
    ''' empty-text field IDs in the profile must all be nonzero. Any exception also gives False.
    ''' </summary>
    Private Function Verify_Slack_Trace_Fields() As Boolean
        Dim vTmp As Boolean
        Try

            vTmp = False

            If TotalSlackTraceIsChecked = True Then

                If SettingsProfile.NetworkTraceFloatFieldId = 0 Or SettingsProfile.PriorFinishFieldId = 0 Or SettingsProfile.EmptyTextFieldId = 0 Then
                    vTmp = False
                    Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            "Please identify the empty MSProject duration field, target date, and an empty text field.",
                             _title,
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Warning),
                        ViewWindow)
                Else


                    vTmp = True
                End If
            Else
                vTmp = True
            End If


        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            vTmp = False
        End Try

        Return vTmp
    End Function

    ''' <summary>
    ''' sField is the field name used in the filter, and sFieldVal is the same field's constant,
    ''' used with GetField. All tasks are shown, sorted by ID and expanded before the not-empty
    ''' filter is applied, so no task is hidden by an earlier filter or a collapsed outline. The
    ''' saved filter and ID sort are applied again, and end_prepare runs, on both the normal path
    ''' and the error path.
    ''' </summary>
    Private Sub GetFieldValues(sField As String, sFieldVal As Long)

        Try

            If SettingsProfile.NetworkTraceCodeFieldId = 0 Or SettingsProfile.MajorEventFieldId = 0 Then

                Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "Please enter the Major Event field and the Network Trace Code field in your Settings Profile.",
                         _title,
                         MessageBoxButtons.OK,
                         MessageBoxIcon.Warning),
                    ViewWindow)

                Exit Sub

            End If

            Me.prepare()

            sCurrFilter = ProjectApp.ActiveProject.CurrentFilter

            ProjectApp.FilterApply("All Tasks")
            ProjectApp.Sort("ID", True)

            ' An error from expanding the outline is ignored, so retrieval continues with the
            ' outline as it is.
            Try
                ProjectApp.OutlineShowAllTasks()
            Catch ex2 As COMException
                'ignore error returned from above
            End Try

            ' Creates, or overwrites, a task filter named sMYfilter that keeps rows where sField
            ' does not equal the empty string.
            ProjectApp.FilterEdit(sMYfilter, True, True, True, , , sField, , "does not equal", "")

            ProjectApp.FilterApply(sMYfilter)

            If Not AreThereRecords() Then
                Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "No values found.",
                         _title,
                         MessageBoxButtons.OK,
                         MessageBoxIcon.Warning),
                    ViewWindow)
            Else
                Dim oTask As TraceListData
                ' The filtered rows are sorted by finish and the sheet is selected, so
                ' ActiveSelection.Tasks holds every task that passed the filter.
                ProjectApp.Sort("Finish")

                ProjectApp.SelectSheet()

                Dim objSel As Object = ProjectApp.ActiveSelection.Tasks

                For Each objTask As MSP.Task In objSel

                    ' A task already in the list is removed and added again with fresh values, so
                    ' a second retrieval refreshes codes and finish dates rather than duplicating
                    ' rows. Rows added by hand for other tasks stay.
                    If TraceList IsNot Nothing Then
                        For Each TraceTask As TraceListData In TraceList
                            If TraceTask.UID = objTask.UniqueID Then
                                TraceList.Remove(TraceTask)
                                Exit For
                            End If
                        Next
                    Else
                        TraceList = New ObservableCollection(Of TraceListData)
                    End If

                    ' The field's value for this task becomes the row's event text.
                    oTask = New TraceListData(objTask.UniqueID, objTask.GetField(sFieldVal), CDate(objTask.Finish))
                    TraceList.Add(oTask)
                Next

                SortTraceList()
            End If
            ProjectApp.FilterApply(sCurrFilter)
            ProjectApp.Sort("ID", True)
            Me.end_prepare()
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            ProjectApp.FilterApply(sCurrFilter)
            ProjectApp.Sort("ID", True)
            Me.end_prepare()
        End Try
    End Sub

    ''' <summary>
    ''' Moves to the first row and reads the selection's task count. A readable numeric count gives
    ''' True; any exception while selecting or reading gives False.
    ''' </summary>
    Private Function AreThereRecords() As Boolean
        Try
            ProjectApp.SelectBeginning()
            If IsNumeric(ProjectApp.ActiveSelection.Tasks.Count) Then
                AreThereRecords = True
            Else
                AreThereRecords = False
            End If
        Catch ex As Exception
            AreThereRecords = False
        End Try
    End Function

    ''' <summary>
    ''' True sets a type 7 constraint, marked finish-no-later-than in the code, dated from the
    ''' target-date field held by the model. False sets the date to "NA" and the type to 0, the
    ''' default As Soon As Possible type. Errors are logged and not rethrown, so a trace loop
    ''' carries on to its next item.
    ''' </summary>
    Private Sub SetConstraints(ByVal taskUid As Long, ByVal setConstraint As Boolean)

        Try

            If setConstraint = True Then
                'previously set to milestone.  Now set it!
                ProjectApp.ActiveProject.Tasks.UniqueID(taskUid).ConstraintDate = ProjectApp.ActiveProject.Tasks.UniqueID(taskUid).GetField(NetworkTraceModel.TargetDateFieldID)
                ProjectApp.ActiveProject.Tasks.UniqueID(taskUid).ConstraintType = 7 ' pjFNLT
            Else
                ProjectApp.ActiveProject.Tasks.UniqueID(taskUid).ConstraintDate = "NA"
                ProjectApp.ActiveProject.Tasks.UniqueID(taskUid).ConstraintType = 0
            End If

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Treats a successful SelectSheet as proof of a sheet view such as a Gantt chart; any
    ''' exception gives False.
    ''' </summary>
    Private Function InGanttMode() As Boolean
        Try
            ProjectApp.SelectSheet()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the ONT_Profile property if it exists. An ArgumentException from the lookup makes it
    ''' add the property as text instead. Other errors are only logged.
    ''' </summary>
    Private Sub SetCustomDocumentProperty(propValue As String)
        Try
            With ProjectApp.ActiveProject
                Try
                    .CustomDocumentProperties("ONT_Profile").Value = propValue
                Catch argx As ArgumentException
                    .CustomDocumentProperties.Add(Name:="ONT_Profile", LinkToContent:=False, Type:=MSO.MsoDocProperties.msoPropertyTypeString, Value:=propValue)
                End Try
            End With

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Status raises PropertyChanged, so the bound status text shows the message. An empty string
    ''' clears it.
    ''' </summary>
    Public Sub StatBar(sDisplayText As String)
        Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background, Sub() Me.Status = sDisplayText)
    End Sub

    ''' <summary>
    ''' Searches the custom properties one by one for an exact name match. It returns "" when
    ''' nothing matches, when there is no active project (after a warning), and after any other
    ''' logged error.
    ''' </summary>
    Private Function GetCustomDocumentProperty(propName As String) As String
        Dim prj As MSP.Project
        Dim prop As MSO.DocumentProperty

        Try
            prj = ProjectApp.ActiveProject
            GetCustomDocumentProperty = ""
            For Each prop In prj.CustomDocumentProperties
                If prop.Name = propName Then
                    GetCustomDocumentProperty = prop.Value
                    Exit For
                End If
            Next
        Catch ex As NullReferenceException
            Message.ShowMessage(
                New ShowMessageBoxArgs(
                    "Cannot get custom document property because there is no active project. Please contact OBTEREL for assistance.",
                     _title,
                     MessageBoxButtons.OK,
                     MessageBoxIcon.Warning),
                ViewWindow)
            GetCustomDocumentProperty = ""
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            GetCustomDocumentProperty = ""
        End Try

    End Function

    ''' <summary>
    ''' A constant of 0 means the profile field is not set; it returns "" without asking Project.
    ''' Lookup failures are logged and also give "".
    ''' </summary>
    Private Function SafeFieldConstToFieldName(oFieldConst As Object) As String
        Try
            If oFieldConst = 0 Then
                SafeFieldConstToFieldName = ""
                Exit Function
            End If
            SafeFieldConstToFieldName = ProjectApp.FieldConstantToFieldName(oFieldConst)
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            SafeFieldConstToFieldName = ""
        End Try
    End Function

    ''' <summary>
    ''' Appends the custom alias when one exists. For example, "Text5" with alias "Event" gives
    ''' "Text5 - Event", and without an alias it stays "Text5". An empty name, or any error, returns
    ''' the input unchanged.
    ''' </summary>
    Private Function GetCustomName(sField As String) As String
        Try
            If sField = "" Then
                GetCustomName = sField
                Exit Function
            End If

            GetCustomName = ProjectApp.CustomFieldGetName(ProjectApp.FieldNameToFieldConstant(sField))

            If GetCustomName = "" Then
                GetCustomName = sField
            Else
                GetCustomName = sField & " - " & GetCustomName
            End If

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            GetCustomName = sField
        End Try
    End Function

    ''' <summary>
    ''' A task counts as existing when the Unique ID lookup does not throw.
    ''' </summary>
    Private Function IsTask(ByVal taskUID As Long) As Boolean
        Try
            Dim oTask As MSP.Task = ProjectApp.ActiveProject.Tasks.UniqueID(taskUID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Walks backwards so removing a row does not shift rows not yet visited. For rows 0 to 3 with
    ''' rows 1 and 2 checked, index 3 is kept, 2 and 1 are removed, and 0 is kept.
    ''' </summary>
    Private Sub DeleteSelected()
        Try
            If TraceList?.Count = 0 Then Return

            For index = TraceList.Count - 1 To 0 Step -1
                If TraceList(index).Selected Then
                    TraceList.RemoveAt(index)
                End If
            Next
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Sorts into a copy and refills the same collection rather than replacing it, so bindings to
    ''' this collection instance see a Clear followed by Adds. OrderBy is stable, so rows with equal
    ''' finish dates keep their relative order.
    ''' </summary>
    Private Sub SortTraceList()
        Try
            If TraceList IsNot Nothing Then
                Dim sortedList As List(Of TraceListData) = TraceList.OrderBy(Function(TraceListData) TraceListData.FinishDate).ToList()
                TraceList.Clear()
                For Each data As TraceListData In sortedList
                    TraceList.Add(data)
                Next

            End If
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Sets each row's Selected, which raises a change notification per row. A null list is left
    ''' alone.
    ''' </summary>
    Private Sub ToggleAllSelection(ByVal isChecked As Boolean)
        If Not TraceList Is Nothing Then

            For Each oTraceList As TraceListData In TraceList
                oTraceList.Selected = isChecked
            Next
        End If
    End Sub
    ''' <summary>
    ''' prepare saves the current calculation mode in lCurrCalc and switches to manual. It must be
    ''' paired with end_prepare, and nested calls keep the mode saved by the outermost call.
    ''' </summary>
    Public Sub prepare()
        Try
            SyncLock prepareLock
                If prepareDepth = 0 Then
                    lCurrCalc = ProjectApp.Calculation
                    ProjectApp.Calculation = MSP.PjCalculation.pjManual
                End If
                prepareDepth += 1
            End SyncLock
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' end_prepare restores the saved calculation mode when the outermost prepare is closed, and
    ''' always turns alerts on, whatever their state was before.
    ''' </summary>
    Public Sub end_prepare()
        Try
            SyncLock prepareLock
                ' The depth guard means extra end_prepare calls leave the depth at zero without
                ' touching calculation; they only turn alerts on.
                If prepareDepth > 0 Then
                    prepareDepth -= 1
                    If prepareDepth = 0 Then ProjectApp.Calculation = lCurrCalc
                End If
            End SyncLock
            ProjectApp.DisplayAlerts = True
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the trace button, which TraceBackCommand also uses as its CanExecute, and runs
    ''' StartTraceOneWay on a task-pool thread. The Finally re-enables the button after the work
    ''' ends, whether it finished or faulted.
    ''' </summary>
    Private Async Sub CallStartTraceOneWay()
        IsTraceBackEnabled = False
        Try
            Await Task.Factory.StartNew(AddressOf StartTraceOneWay)
        Finally
            IsTraceBackEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as CallStartTraceOneWay, for the between trace and its enabled flag.
    ''' </summary>
    Private Async Sub CallStartTraceBetween()
        IsTraceBetweenEnabled = False
        Try
            Await Task.Factory.StartNew(AddressOf StartTraceBetween)
        Finally
            IsTraceBetweenEnabled = True
        End Try
    End Sub

#End Region

#Region "Commands"
    Private _redundantLinksCommand As RelayCommand
    Private _retrieveCommand As RelayCommand
    Private _addCommand As RelayCommand

    Public Property RedundantLinksCommand As RelayCommand
        Get
            Return _redundantLinksCommand
        End Get
        Set(value As RelayCommand)
            _redundantLinksCommand = value
            OnPropertyChanged("RedundantLinksCommand")
        End Set
    End Property

    Public Property RetrieveCommand As RelayCommand
        Get
            Return _retrieveCommand
        End Get
        Set(value As RelayCommand)
            _retrieveCommand = value
            OnPropertyChanged("RetrieveCommand")
        End Set
    End Property

    Public Property AddCommand As RelayCommand
        Get
            Return _addCommand
        End Get
        Set(value As RelayCommand)
            _addCommand = value
            OnPropertyChanged("AddCommand")
        End Set
    End Property



    ''' <summary>
    ''' Builds a new RelayCommand on every read. The same command serves forward and backward
    ''' tracing, because StartTraceOneWay chooses the direction from the check flags.
    ''' </summary>
    Public ReadOnly Property TraceBackCommand As RelayCommand
        Get
            Return New RelayCommand(AddressOf CallStartTraceOneWay, Function() IsTraceBackEnabled)
        End Get
    End Property
    Public ReadOnly Property TraceBetweenCommand As RelayCommand
        Get
            Return New RelayCommand(AddressOf CallStartTraceBetween, Function() IsTraceBetweenEnabled)
        End Get
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' In design mode this exits at once and leaves everything unset. ViewWindow and the error
    ''' logger are set first, because later steps may log, and ProfileName reads NetworkTraceModel,
    ''' which copies ViewWindow. Checking Trace Back sets the default button text and panel. Setting
    ''' ProfileName loads the profile and passes its values to the model.
    ''' </summary>
    Public Sub New(view As MVVM.View.NetworkTraceView)

        Try
            If System.ComponentModel.DesignerProperties.GetIsInDesignMode(New DependencyObject()) Then
                ' Code runs in Blend --> create design time data.
                Exit Sub
            End If

            ViewWindow = view
            _errorLogger = New ErrorLogger(view)

            RetrieveCommand = New RelayCommand(AddressOf Retrieve)
            AddCommand = New RelayCommand(AddressOf Add)
            RedundantLinksCommand = New RelayCommand(AddressOf RedundantLinks)

            If bFromLoad Then
                bFromLoad = False

            End If
            IsTraceBackEnabled = True
            IsTotalSlackTraceEnabled = True
            IsTraceBetweenEnabled = True

            'Task Trace Default States
            IsAppendEnabled = True
            TraceBackIsChecked = True
            ProfileName = AddinModule.CurrentInstance.CurrentProfileName

            ' Shows the trace code field's name with any custom alias, or "None Selected" when the
            ' profile has no such field.
            If SettingsProfile IsNot Nothing Then
                If Not SettingsProfile.NetworkTraceCodeFieldId = 0 Then
                    PointsIdentifier = GetCustomName(SafeFieldConstToFieldName(SettingsProfile.NetworkTraceCodeFieldId))

                Else
                    PointsIdentifier = "None Selected"
                End If
            End If

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' A new name reloads the profile, passes its values to the model, refreshes PointsIdentifier
    ''' and clears TraceList, because the rows came from the previous profile's fields. If the new
    ''' profile is Nothing, it exits before raising the notification. Assigning the same name
    ''' changes nothing but still raises it.
    ''' </summary>
    Public Property ProfileName As String
        Get
            Return _profileName
        End Get
        Set(value As String)
            If value <> _profileName Then
                _profileName = value
                SettingsProfile = GetSettingsProfile()
                If SettingsProfile Is Nothing Then Exit Property

                NetworkTraceModel.GetValues(SettingsProfile)
                PointsIdentifier = GetCustomName(SafeFieldConstToFieldName(SettingsProfile.NetworkTraceCodeFieldId))

                TraceList = Nothing
            End If
            OnPropertyChanged("ProfileName")
        End Set
    End Property

    ''' <summary>
    ''' Replacing the collection raises TraceList; adding or removing rows relies on the
    ''' ObservableCollection's own notifications.
    ''' </summary>
    Public Property TraceList As ObservableCollection(Of TraceListData)
        Get
            Return _traceList
        End Get
        Set(value As ObservableCollection(Of TraceListData))
            _traceList = value
            OnPropertyChanged("TraceList")
        End Set
    End Property


    Public Property PointsIdentifier As String
        Get
            Return _pointsIdentifier
        End Get
        Set(value As String)
            _pointsIdentifier = value
            OnPropertyChanged("PointsIdentifier")
        End Set
    End Property

    Public Property TraceCode As String
        Get
            Return _traceCode
        End Get
        Set(value As String)
            _traceCode = value
            OnPropertyChanged("TraceCode")
        End Set
    End Property

    ''' <summary>
    ''' Add treats 0 as "not entered" and resets it to 0 after a row is added.
    ''' </summary>
    Public Property TraceUID As Long
        Get
            Return _traceUID
        End Get
        Set(value As Long)
            _traceUID = value
            OnPropertyChanged("TraceUID")
        End Set
    End Property

    ''' <summary>
    ''' StartTraceBetween treats 0 in either StartingUID or EndingUID as missing input.
    ''' </summary>
    Public Property StartingUID As Long
        Get
            Return _startingUID
        End Get
        Set(value As Long)
            _startingUID = value
            OnPropertyChanged("StartingUID")
        End Set
    End Property

    Public Property EndingUID As Long
        Get
            Return _endingUID
        End Get
        Set(value As Long)
            _endingUID = value
            OnPropertyChanged("EndingUID")
        End Set
    End Property

    ''' <summary>
    ''' Written through StatBar during traces and cleared with an empty string when a run completes.
    ''' </summary>
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
            OnPropertyChanged("Status")
        End Set
    End Property

End Class
End Namespace
