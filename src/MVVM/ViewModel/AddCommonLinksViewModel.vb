' Keeps a list of Project tasks, picked by unique ID, that can be linked as a group, and stores
' that list per settings profile as an XML file under the application data folder. The view's
' commands add a UID after validating it against the active project, remove the checked rows, save
' after grid edits and pass the list to the model to create links. Changing the profile name
' reloads the list from that profile's file, so ProjectApp and ViewWindow must be set before it.
' Each row points back to this view model so that checking it updates the select-all box and the
' enabled state of the buttons.
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports System.IO
Imports System.Windows
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.View

Namespace MVVM.ViewModel
Public Class AddCommonLinksViewModel
    Inherits ObservableObject

    Dim _title As String = "Add Common Links"
    Private _currentProfileName As String

    Private Property Model As AddCommonLinksModel

    ''' <summary>
    ''' Both handlers are kept in fields so that RemoveHandler receives the same delegate instance
    ''' that AddHandler attached; a new lambda would not match and would stay subscribed.
    ''' </summary>
    Private ReadOnly _settingsRibbonOnActionHandler As New AddinExpress.MSO.ADXRibbonOnActionSelected_EventHandler(Sub() CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName)
    Private ReadOnly _viewClosingHandler As New System.ComponentModel.CancelEventHandler(AddressOf RemoveHandlers)

    Public Property SettingsProfile As SettingsViewModel.SettingsProfile

    Public Property ViewWindow As AddCommonLinksView

    Public Property ProjectApp As MSProject.Application

    Public Property ThisProject As Project

    Private _settings As AddCommonLinkSettings

    Public Property WindowTopmost As Boolean
        Get
            Return _windowTopmost
        End Get
        Set
            _windowTopmost = Value
            OnPropertyChanged("WindowTopmost")
        End Set
    End Property
    Private _windowTopmost As Boolean

    Public Property ButtonsEnabled As Boolean
        Get
            Return _buttonsEnabled
        End Get
        Set
            _buttonsEnabled = Value
            OnPropertyChanged()
        End Set
    End Property
    Private _buttonsEnabled As Boolean

    ''' <summary>
    ''' Setting the name reloads the common link list from that profile's settings file, because
    ''' SettingsFile is built from this value, and then refreshes the topmost flag from the profile.
    ''' </summary>
    Public Property CurrentProfileName As String
        Get
            Return _currentProfileName
        End Get
        Set
            _currentProfileName = Value
            OnPropertyChanged("CurrentProfileName")
            LoadSettings()
            SettingsProfile = Common.GetSettingsProfile
            If SettingsProfile IsNot Nothing Then WindowTopmost = SettingsProfile.ShowWindowsOnTop
        End Set
    End Property

    Private ReadOnly Property SettingsFilePath As String
        Get
            ' For example, profile "Default" resolves to AppDataBasePath\Default, and SettingsFile
            ' then adds the file name inside that folder.
            Return Path.Combine(Common.AppDataBasePath, CurrentProfileName)
        End Get
    End Property

    Private ReadOnly Property SettingsFileName As String
        Get
            Return "3.xml"
        End Get
    End Property

    Private ReadOnly Property SettingsFile As FileInfo
        Get
            Return New FileInfo(Path.Combine(SettingsFilePath, SettingsFileName))
        End Get
    End Property

    Private Property Tasks As MSProject.Tasks
        Get
            ' The collection is cached on first use. ValidateUID and LoadCommonLinkList replace it,
            ' with the active project's collection at that moment.
            If _tasks Is Nothing Then _tasks = ProjectApp.ActiveProject.Tasks
            Return _tasks
        End Get
        Set(ByVal value As MSProject.Tasks)
            _tasks = value
        End Set
    End Property
    Private _tasks As MSProject.Tasks

    ''' <summary>
    ''' A new list is built on each call, so a caller that changes the returned list does not affect
    ''' later callers.
    ''' </summary>
    Public Shared ReadOnly Property LinkTypes As List(Of String)
        Get
            Dim l As New List(Of String)
            l.AddRange({"FS", "FF", "SS", "SF"})
            Return l
        End Get
    End Property

    ''' <summary>
    ''' When the user checks or clears the header box, the setter pushes the value to every row;
    ''' SetIsAllSelected turns _allowIsAllToggle off so that recomputing the box from the rows does
    ''' not push the value back.
    ''' </summary>
    Public Property IsAllSelected As Boolean
        Get
            Return _isAllSelected
        End Get
        Set(ByVal value As Boolean)
            _isAllSelected = value
            OnPropertyChanged()
            If _allowIsAllToggle Then ToggleAllSelection(value)
        End Set
    End Property
    Private _isAllSelected As Boolean
    Private _allowIsAllToggle As Boolean

    Public Property CommonLinkList As ObservableCollection(Of AddCommonLinkData)
        Get
            Return _commonLinkList
        End Get
        Set(ByVal value As ObservableCollection(Of AddCommonLinkData))
            _commonLinkList = value
            OnPropertyChanged("CommonLinkList")
        End Set
    End Property
    Private _commonLinkList As ObservableCollection(Of AddCommonLinkData)

    Public Property AddCommand As RelayCommand
        Get
            Return _addCommand
        End Get
        Set(ByVal value As RelayCommand)
            _addCommand = value
            OnPropertyChanged("AddCommand")
        End Set
    End Property
    Private _addCommand As RelayCommand

    Public Property RemoveCommand As RelayCommand
        Get
            Return _removeCommand
        End Get
        Set(ByVal value As RelayCommand)
            _removeCommand = value
            OnPropertyChanged("RemoveCommand")
        End Set
    End Property
    Private _removeCommand As RelayCommand

    Public Property ApplyCommand As RelayCommand
        Get
            Return _applyCommand
        End Get
        Set(ByVal value As RelayCommand)
            _applyCommand = value
            OnPropertyChanged("ApplyCommand")
        End Set
    End Property
    Private _applyCommand As RelayCommand

    Public Property CloseCommand As RelayCommand
        Get
            Return _closeCommand
        End Get
        Set(ByVal value As RelayCommand)
            _closeCommand = value
            OnPropertyChanged("CloseCommand")
        End Set
    End Property
    Private _closeCommand As RelayCommand

    Public Property OnSelectionChangedCommand As RelayCommand
        Get
            Return _onSelectionChangedCommand
        End Get
        Set(ByVal value As RelayCommand)
            _onSelectionChangedCommand = value
            OnPropertyChanged("OnSelectionChangedCommand")
        End Set
    End Property
    Private _onSelectionChangedCommand As RelayCommand

    Public Property UidInput As String
        Get
            Return _uidInput
        End Get
        Set(ByVal value As String)
            _uidInput = value
            OnPropertyChanged()
        End Set
    End Property
    Private _uidInput As String

    ''' <summary>
    ''' ProjectApp and ViewWindow are assigned before CurrentProfileName because its setter loads
    ''' settings, touches the active project and may show messages owned by the window.
    ''' _allowIsAllToggle is turned on only after loading, so the select-all box cannot yet change
    ''' any rows.
    ''' </summary>
    Public Sub New(ByVal view As AddCommonLinksView)
        ProjectApp = CType(AddinModule.CurrentInstance.HostApplication, MSProject.Application)
        ViewWindow = view
        Model = New AddCommonLinksModel(view)
        CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        ThisProject = ProjectApp.ActiveProject
        _allowIsAllToggle = True

        AddCommand = New RelayCommand(AddressOf AddUID)
        RemoveCommand = New RelayCommand(AddressOf RemoveSelected)
        ApplyCommand = New RelayCommand(AddressOf RunApplyLink)
        OnSelectionChangedCommand = New RelayCommand(AddressOf OnSelectionChanged)
        CloseCommand = New RelayCommand(Sub(o) ViewWindow.Close())

        AddHandlers()
    End Sub

    ''' <summary>
    ''' Called when the window closes, so the add-in-wide ribbon event no longer reloads settings
    ''' into a view model whose window is gone.
    ''' </summary>
    Private Sub RemoveHandlers()
        RemoveHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        RemoveHandler ViewWindow.Closing, _viewClosingHandler
    End Sub

    Private Sub AddHandlers()
        AddHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
        AddHandler ViewWindow.Closing, _viewClosingHandler
    End Sub

    Private Sub ToggleAllSelection(ByVal isChecked As Boolean)
        For Each c As AddCommonLinkData In CommonLinkList
            c.Selected = isChecked
        Next
    End Sub

    ''' <summary>
    ''' If reading fails, _settings is new and its list is Nothing, so LoadCommonLinkList leaves an
    ''' empty collection instead of the previous profile's list.
    ''' </summary>
    Private Sub LoadSettings()
        ReadAddCommonLinkSettings()
        LoadCommonLinkList(_settings?.CommonLinkList)
    End Sub

    ''' <summary>
    ''' Commits the pending cell edit and then the row edit so that values typed into the grid, such
    ''' as a changed link type, reach the bound rows before they are saved.
    ''' </summary>
    Private Sub OnSelectionChanged(ByVal dataGrid As Controls.DataGrid)
        If dataGrid IsNot Nothing Then
            dataGrid.CommitEdit(Controls.DataGridEditingUnit.Cell, True)
            dataGrid.CommitEdit(Controls.DataGridEditingUnit.Row, True)
        End If

        SaveAddCommonLinksSettings()
    End Sub

    ''' <summary>
    ''' The direction comes from the command parameter. The edit-mode check runs first so that no
    ''' links are applied while Project is in the middle of an edit; only then does the model get
    ''' the current list.
    ''' </summary>
    Private Sub RunApplyLink(ByVal direction As CommonLinkApplyDirection)
        If Common.InEditMode(ProjectApp) Then
            Message.ShowMessage(
                New ShowMessageBoxArgs("You must exit Edit Mode (focused edits in Project) before applying common links.", _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Exclamation), ViewWindow)
            Return
        End If

        Model.CommonLinkList = CommonLinkList
        Model.ApplyLink(direction)
    End Sub

    ''' <summary>
    ''' Checks run from cheapest to most costly: the number format, the reserved UID 0, an active
    ''' project, duplicates in the list and finally a lookup in Project. As a side effect, Tasks is
    ''' set to the active project's collection, which AddUID then uses. For example, "12.5" fails
    ''' the parse, "0" is rejected, and "57" fails if UID 57 is already listed or the lookup throws.
    ''' </summary>
    Private Function ValidateUID(ByVal input As String) As ValidationResult
        Dim result As ValidationResult = ValidationResult.Success
        Dim uid As Long

        If Not Long.TryParse(input, uid) Then
            result = ValidationResult.Failure("You must enter a whole number.")
            Return result
        End If

        If uid = 0 Then
            result = ValidationResult.Failure("You cannot enter the Project Summary task as a common link.")
            Return result
        End If

        Dim proj As Project = ProjectApp?.ActiveProject
        Tasks = proj?.Tasks

        If proj Is Nothing OrElse Tasks Is Nothing Then
            result = ValidationResult.Failure("You must have an active project with tasks to add a common link.")
            Return result
        End If

        If CommonLinkList IsNot Nothing AndAlso CommonLinkList.Any(Function(t) t.UID = uid) Then
            result = ValidationResult.Failure($"Task UID {uid} is already listed as a common link.")
            Return result
        End If

        Dim task As MSProject.Task

        ' Tasks.UniqueID throws when no task has that UID, so the exception is the only way a
        ' missing task is reported here.
        Try
            task = Tasks.UniqueID(uid)
        Catch ex As Exception
            result = ValidationResult.Failure($"Task UID {uid} does not exist in the active project.")
            Return result
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Validation must succeed before CLng runs, because only then is UidInput known to parse as a
    ''' Long.
    ''' </summary>
    Private Sub AddUID()
        Dim result As ValidationResult = ValidateUID(UidInput)

        If Not result.IsValid Then
            result.Show(ViewWindow, _title)
            Return
        End If

        Dim task As MSProject.Task = Tasks.UniqueID(CLng(UidInput))

        ' IgnoreSelectedEvents is set before Selected in the initializer, so the select-all and
        ' button checks do not run while the row is not yet in the list. The new row copies
        ' IsAllSelected: with three rows all checked it starts checked and the box stays checked.
        Dim linkData As New AddCommonLinkData With
        {
            .ID = task.ID,
            .UID = task.UniqueID,
            .Name = task.Name,
            .SelectedLinkType = "FS",
            .ViewModel = Me,
            .IgnoreSelectedEvents = True,
            .Selected = IsAllSelected
        }
        linkData.IgnoreSelectedEvents = False
        CommonLinkList.Add(linkData)

        SaveAddCommonLinksSettings()

        UidInput = ""
    End Sub

    ''' <summary>
    ''' The settings object holds the same collection the grid shows, so every save writes the
    ''' current rows. A failed save is reported to the user and not rethrown, so the in-memory list
    ''' and the file can differ.
    ''' </summary>
    Private Sub SaveAddCommonLinksSettings()
        If _settings Is Nothing Then _settings = New AddCommonLinkSettings()

        _settings.CommonLinkList = CommonLinkList

        Try
            _settings.Save(SettingsFile)
        Catch ex As Exception
            Message.ShowMessage(
               New ShowMessageBoxArgs($"The {_title} utility was not able to save your settings. Your list of common links may not reflect your latest changes.", _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Error), ViewWindow)
        End Try
    End Sub

    Private Sub ReadAddCommonLinkSettings()
        If _settings Is Nothing Then _settings = New AddCommonLinkSettings()

        Try
            ' If Read throws, _settings is reset, so the list from another profile is not kept.
            _settings = CType(_settings.Read(SettingsFile), AddCommonLinkSettings)
        Catch ex As Exception
            _settings = New AddCommonLinkSettings()
            Message.ShowMessage(
                New ShowMessageBoxArgs($"The {_title} utility was not able to load your previously saved settings. Your common link list may not load correctly.", _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Error), ViewWindow)
            Return
        End Try

        ' ViewModel is not serialized and is Nothing after reading, so it is set on each row
        ' before any Selected change calls back into this class.
        If _settings IsNot Nothing Then
            For Each t As AddCommonLinkData In _settings.CommonLinkList
                t.ViewModel = Me
            Next

            CommonLinkList = _settings.CommonLinkList
        End If
    End Sub

    ''' <summary>
    ''' ID and Name are not stored, so each loaded row gets them again from the active project. When
    ''' no project is open, the cached Tasks collection is used instead.
    ''' </summary>
    Private Sub LoadCommonLinkList(ByVal links As ObservableCollection(Of AddCommonLinkData))
        CommonLinkList = New ObservableCollection(Of AddCommonLinkData)

        If links IsNot Nothing Then
            CommonLinkList = links
            Dim activeTasks As MSProject.Tasks = ProjectApp?.ActiveProject?.Tasks
            If activeTasks IsNot Nothing Then Tasks = activeTasks

            For Each c As AddCommonLinkData In CommonLinkList
                c.RefreshDynamicValues(Tasks)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The loop runs from the end so that RemoveAt does not shift rows not yet visited. With rows 0
    ''' and 1 both checked, a forward loop would remove row 0, move row 1 into index 0 and skip it.
    ''' </summary>
    Private Sub RemoveSelected()
        Try
            For i = CommonLinkList.Count - 1 To 0 Step -1
                If CommonLinkList(i).Selected Then CommonLinkList.RemoveAt(i)
            Next

            SetIsAllSelected()
            SetButtonsEnabled()

            SaveAddCommonLinksSettings()
        Catch ex As Exception
            Dim logger As New ErrorLogger(ViewWindow)
            logger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' With an empty list Any finds no unchecked row, so IsAllSelected becomes True. Without the
    ''' guard, clearing one of three checked rows would set the box to False and ToggleAllSelection
    ''' would clear the other two.
    ''' </summary>
    Private Sub SetIsAllSelected()
        _allowIsAllToggle = False
        IsAllSelected = Not CommonLinkList.Any(Function(t) Not t.Selected)
        _allowIsAllToggle = True
    End Sub

    ''' <summary>
    ''' Buttons are enabled when at least one row is checked; after all checked rows are removed
    ''' this becomes False.
    ''' </summary>
    Private Sub SetButtonsEnabled()
        ButtonsEnabled = CommonLinkList.Any(Function(t) t.Selected)
    End Sub

    ''' <summary>
    ''' Root object written to the profile's settings file, holding only the common link list;
    ''' reading and saving come from SettingsBase.
    ''' </summary>
    <Runtime.Serialization.DataContract(Name:="AddCommonLinkSettings")>
    Public Class AddCommonLinkSettings
        Inherits SettingsBase

        Public Sub New()
        End Sub

        <Runtime.Serialization.DataMember(Name:="CommonLinkList", Order:=1)>
        Public Property CommonLinkList As ObservableCollection(Of AddCommonLinkData)
    End Class

    ''' <summary>
    ''' One row of the list. Only UID and SelectedLinkType are serialized; ID, Name and Selected are
    ''' filled in at run time, so every row loads unchecked.
    ''' </summary>
    <Runtime.Serialization.DataContract(Name:="AddCommonLinkData")>
    Public Class AddCommonLinkData
        Inherits ObservableObject

        Private _linkTypes As ObservableCollection(Of String)

        Public Sub New()
        End Sub

        <Runtime.Serialization.IgnoreDataMember>
        Public Property ViewModel As AddCommonLinksViewModel

        <Runtime.Serialization.IgnoreDataMember>
        Public Property IgnoreSelectedEvents As Boolean

        ''' <summary>
        ''' Unless IgnoreSelectedEvents is set, each change recomputes the select-all box and the
        ''' buttons through ViewModel, which must not be Nothing by then.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember>
        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(ByVal value As Boolean)
                _selected = value
                If Not IgnoreSelectedEvents Then
                    ViewModel.SetIsAllSelected()
                    ViewModel.SetButtonsEnabled()
                End If
                OnPropertyChanged()
            End Set
        End Property
        Private _selected As Boolean

        <Runtime.Serialization.DataMember(Name:="UID", Order:=1)>
        Public Property UID As Long
            Get
                Return _uid
            End Get
            Set(ByVal value As Long)
                _uid = value
                OnPropertyChanged()
            End Set
        End Property
        Private _uid As Long

        <Runtime.Serialization.IgnoreDataMember>
        Public Property ID As Long
            Get
                Return _id
            End Get
            Set(ByVal value As Long)
                _id = value
                OnPropertyChanged()
            End Set
        End Property
        Private _id As Long

        <Runtime.Serialization.IgnoreDataMember>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _name As String

        <Runtime.Serialization.IgnoreDataMember>
        Public Shared ReadOnly Property LinkTypes As List(Of String)
            Get
                Dim l As New List(Of String)
                l.AddRange({"FS", "FF", "SS", "SF"})
                Return l
            End Get
        End Property

        <Runtime.Serialization.DataMember(Name:="SelectedLinkType", Order:=4)>
        Public Property SelectedLinkType As String
            Get
                Return _selectedLinkType
            End Get
            Set(ByVal value As String)
                ' PropertyChanged is raised only when the value differs, so setting the same link
                ' type again does not notify the grid.
                If _selectedLinkType <> value Then
                    _selectedLinkType = value
                    OnPropertyChanged()
                End If
            End Set
        End Property
        Private _selectedLinkType As String

        ''' <summary>
        ''' Looks the task up by its stored UID in the given collection. If the lookup throws, for
        ''' example after the task was deleted or another project became active, ID becomes -1 and
        ''' Name shows a not-found text instead of the task's values.
        ''' </summary>
        Public Sub RefreshDynamicValues(ByVal tasks As MSProject.Tasks)
            Dim t As MSProject.Task

            Try
                t = tasks.UniqueID(UID)
            Catch ex As Exception
                ID = -1
                Name = "Task not found in the active project."
                Return
            End Try

            ID = t.ID
            Name = t.Name
        End Sub
    End Class

End Class
End Namespace
