' Drives a Microsoft Project add-in dialog that converts task text to title case. The dialog keeps
' a user-edited list of lowercase words to exclude, and that list is stored per profile in an XML
' settings file. Setting CurrentProfileName reads that file and rebuilds ExcludeList along with
' its sorted view. The add, edit and remove commands validate input and save after every change.
' The run command copies the options into the Model and runs its work on a background task with a
' fresh cancellation token. The Model reports progress back through UpdateProgress.
' IgnoreSelectedEvents is a shared flag that stops bulk Selected changes from resyncing the
' check-all box for each row.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading
Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports System.ComponentModel
Imports AddinExpress.MSO

Namespace MVVM.ViewModel

Public Class TitleCaseTextViewModel : Inherits ObservableObject

    Public Property Model As MVVM.Model.TitleCaseTextModel
    Public Property ProjectApp As Microsoft.Office.Interop.MSProject.Application

    ''' <summary>
    ''' The order of these steps matters. ViewWindow must be set first because assigning
    ''' CurrentProfileName runs LoadSettings, which can show error messages owned by the window.
    ''' Handlers are attached last, after all state exists.
    ''' </summary>
    Public Sub New(viewWindow As TitleCaseTextView)

        'set objects/properties from arguments
        Me.ViewWindow = viewWindow

        'set objects/properties from this ViewModel
        CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        Model = New MVVM.Model.TitleCaseTextModel(viewWindow, Me)
        ProjectApp = AddinModule.CurrentInstance.HostApplication
        ' ThisProject is captured once here, so it stays the project that was active when the
        ' dialog opened.
        ThisProject = ProjectApp.ActiveProject
        _cancelTokenSource = New CancellationTokenSource
        IsRunning = False
        ' Both options are assigned after LoadSettings has run, so these values replace any that
        ' were read from the settings file.
        AllTasks = True
        SelectedTasks = True

        'set Relay Commands
        RunCommand = New RelayCommand(AddressOf RunTitleCaseText)
        AddCommand = New RelayCommand(AddressOf AddExclusion)
        RemoveCommand = New RelayCommand(AddressOf RemoveExclusion)
        UpdateExcludeTextCommand = New RelayCommand(AddressOf UpdateExcludeText)
        StoreEditValueCommand = New RelayCommand(AddressOf StoreEditValue)
        CancelCommand = New RelayCommand(AddressOf CancelRun)

        ' With total 1, ProgressMaximum becomes 1 and ProgressValue becomes (0 / 1) * 1 = 0, so
        ' the bar starts empty with no status text.
        UpdateProgress(0, 1, "")

        ' Items read from the file, or taken from the defaults, have no selection state, so every
        ' row starts checked.
        ToggleAllSelection(True)

        AddHandlers()

    End Sub

    ''' <summary>
    ''' Both delegates are kept in fields so that cleanup can pass the same instances to
    ''' RemoveHandler.
    ''' </summary>
    Private Sub AddHandlers()

        AddHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        AddHandler ViewWindow.Closing, _viewClosingHandler

    End Sub

    ''' <summary>
    ''' Runs when the window is closing. Unhooking the ribbon event stops later profile changes from
    ''' reloading this view model, and any background run still going is asked to stop.
    ''' </summary>
    Private Sub ViewWindowClosingCleanup()

        RemoveHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        RemoveHandler ViewWindow.Closing, _viewClosingHandler

        If IsRunning Then
            CancelRun()
        End If

    End Sub

    Private ReadOnly Property SettingsFilePath As String
        Get
            ' Settings live in a folder named after the current profile under the add-in's
            ' app-data base path.
            Return Path.Combine(Common.AppDataBasePath, CurrentProfileName)
        End Get
    End Property

    Private ReadOnly Property SettingsFileName As String
        Get
            ' The file name is fixed, so each profile folder holds one settings file for this
            ' tool.
            Return "2.xml"
        End Get
    End Property

    Private ReadOnly Property SettingsFile As FileInfo
        Get
            Return New FileInfo(Path.Combine(SettingsFilePath, SettingsFileName))
        End Get
    End Property

    Private Property ThisProject As Microsoft.Office.Interop.MSProject.Project

    Private _title As String = "Adjust Text"
    Private _cancelTokenSource As CancellationTokenSource

    ''' <summary>
    ''' The field initializer runs before the constructor body, so the backing field already holds
    ''' the profile name when the constructor assigns the property again.
    ''' </summary>
    Private _currentProfileName As String = AddinModule.CurrentInstance.CurrentProfileName
    Public Property CurrentProfileName As String
        Get
            Return _currentProfileName
        End Get
        Set(ByVal Value As String)
            ' Every assignment reloads settings, even when the name is unchanged, so switching
            ' profiles on the ribbon swaps in that profile's exclusion list.
            _currentProfileName = Value
            LoadSettings()
            OnPropertyChanged(NameOf(CurrentProfileName))
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run before the constructor body, so both delegates exist by the time
    ''' AddHandlers subscribes them. Each ribbon dropdown selection re-reads the add-in's profile
    ''' and goes through the property setter.
    ''' </summary>
    Private _settingsRibbonOnActionHandler As ADXRibbonOnActionSelected_EventHandler = Sub() CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
    ''' <summary>
    ''' VB relaxed delegate conversion lets the parameterless cleanup sub stand in for a
    ''' CancelEventHandler.
    ''' </summary>
    Private _viewClosingHandler As CancelEventHandler = AddressOf ViewWindowClosingCleanup

    Private _updateExcludeTextCommand As ScheduleAssistant.Core.RelayCommand
    Public Property UpdateExcludeTextCommand As ScheduleAssistant.Core.RelayCommand
        Get
            Return _updateExcludeTextCommand
        End Get
        Set(value As ScheduleAssistant.Core.RelayCommand)
            _updateExcludeTextCommand = value
            OnPropertyChanged(NameOf(UpdateExcludeTextCommand))
        End Set
    End Property

    ''' <summary>
    ''' This is the grid row currently in focus. StoreEditValue captures its text before an edit,
    ''' and UpdateExcludeText checks it afterwards.
    ''' </summary>
    Private _selectedExclusion As TitleCaseExclusionData
    Public Property SelectedExclusion As TitleCaseExclusionData
        Get
            Return _selectedExclusion
        End Get
        Set(ByVal Value As TitleCaseExclusionData)
            _selectedExclusion = Value
            OnPropertyChanged(NameOf(SelectedExclusion))
        End Set
    End Property

    Private _exclusionInput As String = ""
    Public Property ExclusionInput As String
        Get
            Return _exclusionInput
        End Get
        Set(ByVal Value As String)
            _exclusionInput = Value
            OnPropertyChanged(NameOf(ExclusionInput))
        End Set
    End Property

    ''' <summary>
    ''' This holds the last settings object that was read or saved. It can be Nothing if Read
    ''' returns Nothing, and LoadSettings then falls back to the defaults.
    ''' </summary>
    Private _settings As TitleCaseSettings

#Region " ControlsEnabled "

    Private _isRunning As Boolean
    Public Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set(ByVal Value As Boolean)
            _isRunning = Value
            OnPropertyChanged(NameOf(IsRunning))
            ' ControlsEnabled is derived from IsRunning, so both notifications must fire together
            ' for bindings to update.
            OnPropertyChanged(NameOf(ControlsEnabled))
        End Set
    End Property

    Public ReadOnly Property ControlsEnabled As Boolean
        Get
            Return Not IsRunning
        End Get
    End Property

    ''' <summary>
    ''' While this is True, the Selected setter on each exclusion skips SetIsAllSelected. Bulk
    ''' changes set it around their loops.
    ''' </summary>
    Public Property IgnoreSelectedEvents As Boolean

#End Region

#Region " Commands "

    Private _runCommand As ScheduleAssistant.Core.RelayCommand
    Public Property RunCommand As ScheduleAssistant.Core.RelayCommand
        Get
            Return _runCommand
        End Get
        Set(value As ScheduleAssistant.Core.RelayCommand)
            _runCommand = value
            OnPropertyChanged(NameOf(RunCommand))
        End Set
    End Property

    Private _addCommand As ScheduleAssistant.Core.RelayCommand
    Public Property AddCommand As ScheduleAssistant.Core.RelayCommand
        Get
            Return _addCommand
        End Get
        Set(value As ScheduleAssistant.Core.RelayCommand)
            _addCommand = value
            OnPropertyChanged(NameOf(AddCommand))
        End Set
    End Property

    Private _removeCommand As ScheduleAssistant.Core.RelayCommand
    Public Property RemoveCommand As ScheduleAssistant.Core.RelayCommand
        Get
            Return _removeCommand
        End Get
        Set(value As ScheduleAssistant.Core.RelayCommand)
            _removeCommand = value
            OnPropertyChanged(NameOf(RemoveCommand))
        End Set
    End Property

    Private _cancelCommand As ScheduleAssistant.Core.RelayCommand
    Public Property CancelCommand As ScheduleAssistant.Core.RelayCommand
        Get
            Return _cancelCommand
        End Get
        Set(value As ScheduleAssistant.Core.RelayCommand)
            _cancelCommand = value
            OnPropertyChanged(NameOf(CancelCommand))
        End Set
    End Property

    Private _storeEditValueCommand As ScheduleAssistant.Core.RelayCommand
    Public Property StoreEditValueCommand As ScheduleAssistant.Core.RelayCommand
        Get
            Return _storeEditValueCommand
        End Get
        Set(value As ScheduleAssistant.Core.RelayCommand)
            _storeEditValueCommand = value
            OnPropertyChanged(NameOf(StoreEditValueCommand))
        End Set
    End Property

#End Region

#Region " Options "

    Private _allTasks As Boolean
    Public Property AllTasks As Boolean
        Get
            Return _allTasks
        End Get
        Set(ByVal Value As Boolean)
            _allTasks = Value
            OnPropertyChanged(NameOf(AllTasks))
        End Set
    End Property

    Private _selectedTasks As Boolean
    Public Property SelectedTasks As Boolean
        Get
            Return _selectedTasks
        End Get
        Set(ByVal Value As Boolean)
            _selectedTasks = Value
            OnPropertyChanged(NameOf(SelectedTasks))
        End Set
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

    Private _excludeList As ObservableCollection(Of TitleCaseExclusionData)
    ''' <summary>
    ''' The getter creates an empty collection whenever the backing field is Nothing, so loops and
    ''' counts never see Nothing even after a settings object with no list is assigned.
    ''' </summary>
    Public Property ExcludeList As ObservableCollection(Of TitleCaseExclusionData)
        Get
            If _excludeList Is Nothing Then _excludeList = New ObservableCollection(Of TitleCaseExclusionData)
            Return _excludeList
        End Get
        Set(ByVal Value As ObservableCollection(Of TitleCaseExclusionData))
            _excludeList = Value
            OnPropertyChanged(NameOf(ExcludeList))
        End Set
    End Property

    Private _excludeListView As ListCollectionView
    ''' <summary>
    ''' This is a default collection view over ExcludeList, sorted by ExcludeText, and it is rebuilt
    ''' each time LoadExclusionList replaces the list.
    ''' </summary>
    Public Property ExcludeListView As ListCollectionView
        Get
            Return _excludeListView
        End Get
        Set(ByVal Value As ListCollectionView)
            _excludeListView = Value
            OnPropertyChanged(NameOf(ExcludeListView))
        End Set
    End Property

    ''' <summary>
    ''' Suppressing the per-item callback avoids recounting the whole list once for every row that
    ''' changes.
    ''' </summary>
    Public Sub ToggleAllSelection(isChecked As Boolean)
        IgnoreSelectedEvents = True
        For Each t As TitleCaseExclusionData In ExcludeList
            t.Selected = isChecked
        Next
        IgnoreSelectedEvents = False
    End Sub

    Private _isAllSelected As Boolean
    ''' <summary>
    ''' Checks the check-all box only when the number of selected rows equals the total row count.
    ''' With 17 rows and 16 selected it is unchecked. An empty list gives 0 = 0, so it is checked.
    ''' </summary>
    Private Sub SetIsAllSelected()

        Dim allSelected As Boolean = (
            (From t As TitleCaseExclusionData In ExcludeList
             Where t.Selected = True).Count = ExcludeList.Count)

        ' IgnoreCheckAllChanges is set only for the length of this programmatic assignment and is
        ' then cleared.
        ViewWindow.IgnoreCheckAllChanges = True
        ViewWindow.CheckAll.IsChecked = allSelected
        ViewWindow.IgnoreCheckAllChanges = False

    End Sub

    ''' <summary>
    ''' Holds the text a row had before a cell edit began, so that an invalid edit can be reverted.
    ''' </summary>
    Private Property BeginningEditExcludeText As String

    ''' <summary>
    ''' Builds a new collection of 17 short words on every read, so changes to the live list never
    ''' alter the defaults. The items have no ViewModel until LoadExclusionList assigns one.
    ''' </summary>
    Private ReadOnly Property DefaultExclusions As ObservableCollection(Of TitleCaseExclusionData)
        Get

            Dim objToReturn As ObservableCollection(Of TitleCaseExclusionData) = New ObservableCollection(Of TitleCaseExclusionData)
            Dim strWords() As String = {"a", "an", "and", "at", "but", "by", "for",
                                        "in", "nor", "of", "on", "or", "so", "the",
                                        "to", "with", "yet"}
            Dim objExclusionData As TitleCaseExclusionData
            For i = 0 To strWords.Count - 1
                objExclusionData = New TitleCaseExclusionData()
                objExclusionData.ExcludeText = strWords(i)
                objToReturn.Add(objExclusionData)
            Next

            Return objToReturn

        End Get
    End Property

    Private ReadOnly Property InvalidExclusionMessage As String
        Get
            Return "Exclusions must be unqiue and the first character must be a lowercase letter (a-z)."
        End Get
    End Property

    ''' <summary>
    ''' If the read fails, _settings keeps whatever it held before. If no list was saved, the
    ''' null-conditional passes Nothing and the defaults are used.
    ''' </summary>
    Private Sub LoadSettings()
        ReadTitleCaseSettings()
        LoadExclusionList(_settings?.ExcludeList)
    End Sub

    Private Sub StoreEditValue()
        BeginningEditExcludeText = SelectedExclusion.ExcludeText
    End Sub

    ''' <summary>
    ''' ViewModel is excluded from serialization, so each loaded item gets its back-reference here.
    ''' The Selected setter dereferences ViewModel, so the reference must be set before Selected is.
    ''' </summary>
    Private Sub LoadExclusionList(exclusions As ObservableCollection(Of TitleCaseExclusionData))

        ExcludeList = New ObservableCollection(Of TitleCaseExclusionData)

        If exclusions Is Nothing Then
            exclusions = DefaultExclusions
        End If
        For Each e As TitleCaseExclusionData In exclusions
            e.ViewModel = Me
            ExcludeList.Add(e)
        Next
        ' ExcludeList is a new collection on every call, so GetDefaultView returns a new view and
        ' the sort description is added only once per view.
        ExcludeListView = CollectionViewSource.GetDefaultView(ExcludeList)
        ExcludeListView.SortDescriptions.Add(New System.ComponentModel.SortDescription("ExcludeText", System.ComponentModel.ListSortDirection.Ascending))
    End Sub

    ''' <summary>
    ''' A valid exclusion is not a duplicate, is not empty, and starts with an ordinal character
    ''' from a to z. While adding, any existing match fails the check. During an edit, one match is
    ''' allowed because the edited row itself is counted. For example, "the" fails as an addition
    ''' when "the" is already in the list, and "1st" fails on its first character.
    ''' </summary>
    Private Function IsValidExclusion(userInput As String, textIsFromEdit As Boolean) As Boolean
        ' multiple strings in allowed when they come from edit
        Dim maxNumAllowed As Integer = If(textIsFromEdit, 1, 0)

        If (From e As TitleCaseExclusionData In ExcludeList Where e.ExcludeText = userInput).Count > maxNumAllowed Then
            Return False
        End If

        ' The emptiness check comes before Substring, so Substring never runs on an empty string.
        If String.IsNullOrEmpty(userInput) Then
            Return False
        End If

        Dim firstChar As Char = CChar(userInput.Substring(0, 1))
        If firstChar < "a"c Or firstChar > "z"c Then
            Return False
        End If

        Return True
    End Function
#End Region

#Region "Widget Command Handlers"
    ''' <summary>
    ''' Input is lowercased before validation, so "With" is stored as "with".
    ''' </summary>
    Private Sub AddExclusion()

        Dim exclusionNeedsAdding As String = Me.ExclusionInput.ToLower
        Dim exclusion As TitleCaseExclusionData

        Try
            If IsValidExclusion(exclusionNeedsAdding, False) Then
                IgnoreSelectedEvents = True
                exclusion = New TitleCaseExclusionData
                ' The new row takes the current check-all state so that the box stays consistent.
                ' ViewModel is set before Selected because the Selected setter uses it.
                exclusion.ViewModel = Me
                exclusion.ExcludeText = exclusionNeedsAdding
                exclusion.Selected = ViewWindow.CheckAll.IsChecked.Value
                ExcludeList.Add(exclusion)
                ' Every successful add is saved immediately. Refresh re-applies the sort so the
                ' new word appears in alphabetical position.
                SaveTitleCaseSettings()
                ExclusionInput = ""
                ExcludeListView.Refresh()
                IgnoreSelectedEvents = False
            Else
                Message.ShowMessage(New ShowMessageBoxArgs(InvalidExclusionMessage, _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
            End If
        Catch ex As Exception
            Dim logger = New ErrorLogger(ViewWindow)
            logger.LogException(ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' param is expected to be the grid's cell-edit-ending arguments. Invalid text is put back to
    ''' the value captured by StoreEditValue and is not saved. Any other outcome, including when no
    ''' row is selected, saves the list.
    ''' </summary>
    Private Sub UpdateExcludeText(param As Object)

        Dim e As DataGridCellEditEndingEventArgs = TryCast(param, DataGridCellEditEndingEventArgs)

        If Not SelectedExclusion Is Nothing Then
            If Not IsValidExclusion(SelectedExclusion.ExcludeText, True) Then
                Message.ShowMessage(New ShowMessageBoxArgs("Invalid exclusion text.", _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
                e.Cancel = False
                SelectedExclusion.ExcludeText = BeginningEditExcludeText
                Return
            End If
        End If

        SaveTitleCaseSettings()

    End Sub

    ''' <summary>
    ''' Removes every checked row, not only the focused one. Walking from the end keeps the
    ''' remaining indexes valid. For example, with rows 0 to 3 and rows 1 and 2 checked, i=2 removes
    ''' one row and row 1 is still at index 1 when i=1 runs.
    ''' </summary>
    Private Sub RemoveExclusion()

        Try
            For i As Integer = ExcludeList.Count - 1 To 0 Step -1
                If ExcludeList(i).Selected Then
                    ExcludeList.RemoveAt(i)
                End If
            Next
            SaveTitleCaseSettings()
        Catch ex As Exception
            Dim logger = New ErrorLogger(ViewWindow)
            logger.LogException(ex, False)
        End Try

    End Sub

#End Region

#Region " Settings "
    ''' <summary>
    ''' Copies the current options and a reference to the live ExcludeList, then writes them to the
    ''' profile's file. If the write fails, a message is shown and the in-memory list is kept.
    ''' </summary>
    Private Sub SaveTitleCaseSettings()
        If _settings Is Nothing Then
            _settings = New TitleCaseSettings
        End If

        _settings.AllTasks = AllTasks
        _settings.SelectedTasks = SelectedTasks
        _settings.ExcludeList = ExcludeList
        Try
            _settings.Save(SettingsFile)
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The {0} utility was not able to save your settings. Your exclusion list may not reflect your latest changes.", _title),
                                                    _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error), ViewWindow)
        End Try
    End Sub

    Private Sub ReadTitleCaseSettings()
        If _settings Is Nothing Then
            _settings = New TitleCaseSettings
        End If

        Try
            ' Read is inherited from SettingsBase and returns an object, which is cast back to
            ' this type. On any exception, _settings is left as it was.
            _settings = DirectCast(_settings.Read(SettingsFile), TitleCaseSettings)
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The {0} utility was not able to load your previously saved settings. Your exclusion list may not load correctly.", _title), _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error), ViewWindow)
            Return
        End Try

        If _settings IsNot Nothing Then
            SelectedTasks = _settings.SelectedTasks
            AllTasks = _settings.AllTasks
            ' LoadSettings rebuilds this list right afterwards through LoadExclusionList, which
            ' also attaches the back-references.
            ExcludeList = _settings.ExcludeList
        End If

    End Sub

#End Region

#Region "Cancel Operation"
    ''' <summary>
    ''' Signals the token of the most recent run. The Model's TitleCaseText has to observe that
    ''' token for the work to stop.
    ''' </summary>
    Private Sub CancelRun()
        _cancelTokenSource.Cancel()
    End Sub

#End Region

    ''' <summary>
    ''' Only ExcludeText is persisted. Selected and ViewModel are ignored by the serializer, so
    ''' loaded items start unselected until ToggleAllSelection runs.
    ''' </summary>
    <DataContract(Name:="TitleCaseExclusionData")>
    Public Class TitleCaseExclusionData : Inherits ObservableObject
        <IgnoreDataMember>
        Public Property ViewModel As TitleCaseTextViewModel

        Private _selected As Boolean

        <IgnoreDataMember>
        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(ByVal Value As Boolean)
                _selected = Value
                ' Needs a non-Nothing ViewModel. Unless a bulk operation has set
                ' IgnoreSelectedEvents, each change recomputes the check-all box.
                If Not ViewModel.IgnoreSelectedEvents Then ViewModel.SetIsAllSelected()
                OnPropertyChanged(NameOf(Selected))
            End Set
        End Property

        Private _excludeText As String

        <DataMember(Name:="ExcludeText", Order:=1)>
        Public Property ExcludeText As String
            Get
                Return _excludeText
            End Get
            Set(ByVal value As String)
                ' A change notification is raised only when the text actually differs.
                If _excludeText <> value Then
                    _excludeText = value
                    OnPropertyChanged(NameOf(ExcludeText))
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' These three members are written in this order by the SettingsBase Save call and read back by
    ''' Read.
    ''' </summary>
    <DataContract(Name:="TitleCaseExclusionData")>
    Public Class TitleCaseSettings : Inherits Core.SettingsBase

        <DataMember(Name:="AllTasks", Order:=1)>
        Public Property AllTasks As Boolean

        <DataMember(Name:="SelectedTasks", Order:=2)>
        Public Property SelectedTasks As Boolean

        <DataMember(Name:="ExcludeList", Order:=3)>
        Public Property ExcludeList As ObservableCollection(Of TitleCaseExclusionData)

    End Class

#Region "Run Title Case Text"
    ''' <summary>
    ''' Async Sub lets the command start the work without blocking the UI. Edit mode is checked
    ''' first, then a running flag stops a second run from starting while one is in progress.
    ''' </summary>
    Private Async Sub RunTitleCaseText()

        'Do not allow running while project is in edit mode
        If Common.InEditMode(ProjectApp) Then
            Message.ShowMessage(New ShowMessageBoxArgs("Please exit Edit Mode (focused edits in Project) before running the Title Case Text tool.", _title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
            Exit Sub
        End If

        'if already running then exit sub
        If IsRunning Then
            Exit Sub
        End If

        'If not already running then set running and proceed
        IsRunning = True

        'set properties of the Data Model from the View
        Model.AllTasks = AllTasks
        ' The Model gets a reference to the live ExcludeList, not a copy.
        Model.SelectedTasks = SelectedTasks
        Model.ExcludeList = ExcludeList

        Try
            'run the Data Model method on new cancel token
            _cancelTokenSource = New CancellationTokenSource
            ' Each run gets its own token source, so CancelRun only affects the current run.
            ' Task.Run keeps the Project automation off the UI thread.
            Await Task.Run(Sub() Model.TitleCaseText(_cancelTokenSource.Token))

        Catch ex As OperationCanceledException

        Finally
            'Reset Running
            IsRunning = False

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Because ProgressMaximum is set to total, the computed value comes out equal to current. For
    ''' example, current 3 of total 8 gives (3 / 8) * 8 = 3. A zero total is handled separately to
    ''' avoid the 0 / 0 floating-point result. When a dispatcher exists, the update is marshalled
    ''' synchronously to the window's thread at background priority.
    ''' </summary>
    Public Sub UpdateProgress(ByVal current As Integer, ByVal total As Integer, ByVal status As String)
        If ViewWindow?.Dispatcher Is Nothing Then
            ProgressMaximum = total
            If ProgressMaximum = 0 Then
                ProgressValue = 0
            Else
                ProgressValue = (current / total) * ProgressMaximum
            End If
            StatusText = status
        Else
            ViewWindow.Dispatcher.Invoke(DispatcherPriority.Background,
                                         Sub()
                                             ProgressMaximum = total
                                             If ProgressMaximum = 0 Then
                                                 ProgressValue = 0
                                             Else
                                                 ProgressValue = (current / total) * ProgressMaximum
                                             End If
                                             StatusText = status
                                         End Sub)
        End If
    End Sub
    ''' <summary>
    ''' Set first in the constructor. It owns the message boxes, the check-all box and the
    ''' dispatcher that progress updates use.
    ''' </summary>
    Public Property ViewWindow As TitleCaseTextView
End Class
End Namespace
