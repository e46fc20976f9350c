' Keeps two per-profile lists of text affixes, one for each AffixSwitch value such as Prefix and
' Suffix, and hands them to AddAffixModel to apply to the active project. Each list has its own
' state: the typed input, the list itself, the current row, the text at edit start and the button
' state. Each of these lives in a dictionary keyed by AffixSwitch, rebuilt by InitializeControls
' for every enum value. Setting CurrentProfileName reloads the lists from that profile's XML file,
' and every add, remove or valid edit writes them back. Closing the window saves once more and
' detaches the ribbon and Closing handlers. Row checkboxes call back into the view model through
' AddAffixData.Selected to refresh the check-all box and buttons, unless IgnoreSelectedEvents is
' set during bulk changes.
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.ViewModel
Imports System.IO
Imports System.Xml.Serialization
Imports Microsoft.Office.Interop
Imports System.Runtime.Serialization
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports ScheduleAssistant.Core

Namespace MVVM.ViewModel
    ''' <summary>
    ''' Changing an entry inside one of the dictionaries below raises no notification by itself, so
    ''' methods that mutate an entry call OnPropertyChanged with the property name by hand.
    ''' </summary>
    Public Class AddAffixViewModel : Inherits ObservableObject
        ''' <summary>
        ''' Used as the caption of every message box and inside the save and load error texts.
        ''' </summary>
        Private _title As String = "Add Affix"

#Region "View Property Members"
        Private ReadOnly Property SettingsFilePath() As String
            Get
                ' Each profile gets its own folder under the add-in data path; Path.Combine throws
                ' on Nothing, so SettingsFile can only be resolved while CurrentProfileName is
                ' set.
                Return Path.Combine(Common.AppDataBasePath, CurrentProfileName)
            End Get
        End Property

        Private ReadOnly Property SettingsFileName() As String
            Get
                Return "1.xml"
            End Get
        End Property

        Private ReadOnly Property SettingsFile() As FileInfo
            Get
                ' For a profile named Work this resolves to AppDataBasePath\Work\1.xml.
                Return New FileInfo(Path.Combine(SettingsFilePath, SettingsFileName))
            End Get
        End Property

        '*****************************************************************************
        'Subclass name: AddAffixSettings
        <DataContract(Name:="AddAffixSettings")>
        Public Class AddAffixSettings : Inherits SettingsBase

            ''' <summary>
            ''' The whole dictionary is written, but only Text is serialized per row; Selected,
            ''' ViewModel and ParentDataGridSwitch come back empty and are restored in
            ''' ReadAddAffixSettings.
            ''' </summary>
            <DataMember(Name:="AffixList", Order:=1)>
            Public Property AffixList As Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixData))

        End Class

        '*****************************************************************************
        'Subclass name: AddAffixData
        <DataContract(Name:="AddAffixData")>
        Public Class AddAffixData : Inherits ObservableObject

            Private _selected As Boolean
            <IgnoreDataMember>
            Public Property Selected() As Boolean
                Get
                    Return _selected
                End Get
                Set(ByVal value As Boolean)
                    _selected = value
                    ' When events are not suppressed this requires ViewModel and
                    ' ParentDataGridSwitch to be assigned already, or the calls below fail on
                    ' Nothing.
                    If Not ViewModel.IgnoreSelectedEvents Then

                        ' Check-all state is refreshed before the buttons, both from the row's own
                        ' list only.
                        ViewModel.SetIsAllSelected(Me.ParentDataGridSwitch)
                        ViewModel.SetButtonsEnabled(Me.ParentDataGridSwitch)

                    End If
                    ' Raised even while events are suppressed, so the row checkbox still redraws
                    ' during ToggleAllSelection.
                    OnPropertyChanged("Selected")
                End Set
            End Property

            Private _text As String
            <DataMember(Name:="Text", Order:=1)>
            Public Property Text() As String
                Get
                    Return _text
                End Get
                Set(ByVal value As String)
                    _text = value
                    OnPropertyChanged("Text")
                End Set
            End Property

            ''' <summary>
            ''' Back-reference used by the Selected setter; not serialized, so it must be reattached
            ''' after every read.
            ''' </summary>
            <IgnoreDataMember>
            Public Property ViewModel As AddAffixViewModel

            <IgnoreDataMember>
            Public Property ParentDataGridSwitch As AffixSwitch

        End Class
#End Region

        ''' <summary>
        ''' Upper bound enforced by ValidateAffix for any affix text.
        ''' </summary>
        Public Const MAX_NAME_LENGTH As Integer = 255 'https://support.microsoft.com/en-us/office/project-module-limits-and-specifications-f50b4f56-0901-45b2-bfd8-ebdca2c1998f

        ''' <summary>
        ''' Reused between saves; replaced by the object returned from Read, and set to Nothing
        ''' after a failed read so the next save starts from a new instance.
        ''' </summary>
        Private _settings As AddAffixSettings

        Public Property ViewWindow As AddAffixView
        Public Property Model As AddAffixModel
        Public Property SettingsProfile As SettingsViewModel.SettingsProfile
        ''' <summary>
        ''' While True, row Selected changes skip the check-all and button refresh; callers set it
        ''' around bulk updates and reset it afterwards.
        ''' </summary>
        Public Property IgnoreSelectedEvents As Boolean

        Private _userInput As Dictionary(Of AffixSwitch, String)
        Private _affixList As Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixData))
        ''' <summary>
        ''' Row bound as current in each grid; StoreEditValue and UpdateAffixText read its Text to
        ''' remember and validate an edit.
        ''' </summary>
        Private _selectedAffix As Dictionary(Of AffixSwitch, AddAffixData)
        Public Property AddCommand As RelayCommand
        Public Property RemoveCommand As RelayCommand
        Public Property ApplyCommand As RelayCommand
        Public Property StoreEditValueCommand As RelayCommand
        Public Property UpdateAffixCommand As RelayCommand
        Public Property MoveUpCommand As RelayCommand
        Public Property MoveDownCommand As RelayCommand
        Private _selectedItem As AddAffixData
        Public Property ProjectApp As MSProject.Application
        Public Property ThisProject As MSProject.Project
        Private _allowIsAllToggle As Boolean
        Private _windowTopmost As Boolean
        Private _settingsProfileFile As FileInfo
        Private _buttonsEnabled As Dictionary(Of AffixSwitch, Boolean)
        ''' <summary>
        ''' Holds a colour name, "Black" or "Gray", chosen by SetButtonsEnabled.
        ''' </summary>
        Private _buttonsForeground As Dictionary(Of AffixSwitch, String)

        Public Property WindowTopmost As Boolean
            Get
                Return _windowTopmost
            End Get
            Set(value As Boolean)
                _windowTopmost = value
                OnPropertyChanged("WindowTopmost")
            End Set
        End Property

        Public Property SelectedItem As AddAffixData
            Get
                Return _selectedItem
            End Get
            Set(ByVal value As AddAffixData)
                _selectedItem = value
                OnPropertyChanged("SelectedItem")
            End Set
        End Property

        Public Property ButtonsEnabled As Dictionary(Of AffixSwitch, Boolean)
            Get
                Return _buttonsEnabled
            End Get
            Set(ByVal value As Dictionary(Of AffixSwitch, Boolean))
                _buttonsEnabled = value
                OnPropertyChanged("ButtonsEnabled")
            End Set
        End Property

        Public Property ButtonsForeground As Dictionary(Of AffixSwitch, String)
            Get
                Return _buttonsForeground
            End Get
            Set(ByVal value As Dictionary(Of AffixSwitch, String))
                _buttonsForeground = value
                OnPropertyChanged("ButtonsForeground")
            End Set
        End Property


        Private _currentProfileName As String
        Public Property CurrentProfileName As String
            Get
                Return _currentProfileName
            End Get
            Set(value As String)

                ' The field is assigned before LoadSettings because SettingsFile builds its path
                ' from it.
                _currentProfileName = value
                OnPropertyChanged("CurrentProfileName")

                ' Nothing is assigned on window close, which skips the reload.
                If Not value Is Nothing Then
                    LoadSettings()
                End If

                ' The topmost flag is re-read from the settings profile on every assignment,
                ' including the Nothing one on close.
                SettingsProfile = Common.GetSettingsProfile()
                If Not SettingsProfile Is Nothing Then
                    WindowTopmost = SettingsProfile.ShowWindowsOnTop
                End If

            End Set
        End Property

        Public Property AffixList As Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixData))
            Get
                Return _affixList
            End Get
            Set(ByVal value As Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixData)))
                _affixList = value
                OnPropertyChanged("AffixList")
            End Set
        End Property

        Public Property UserInput As Dictionary(Of AffixSwitch, String)
            Get
                Return _userInput
            End Get
            Set(ByVal value As Dictionary(Of AffixSwitch, String))
                _userInput = value
                OnPropertyChanged("UserInput")
            End Set
        End Property

        Public Property SelectedAffix As Dictionary(Of AffixSwitch, AddAffixData)
            Get
                Return _selectedAffix
            End Get
            Set(ByVal value As Dictionary(Of AffixSwitch, AddAffixData))
                _selectedAffix = value
                OnPropertyChanged("SelectedAffix")
            End Set
        End Property

        ''' <summary>
        ''' Kept in a field so RemoveHandler receives the same delegate instance; the lambda reloads
        ''' this window's lists whenever the ribbon profile dropdown changes the add-in's current
        ''' profile.
        ''' </summary>
        Private _settingsRibbonOnActionHandler As AddinExpress.MSO.ADXRibbonOnActionSelected_EventHandler = Sub() CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        ''' <summary>
        ''' A parameterless Sub is accepted as a CancelEventHandler through relaxed delegate
        ''' conversion; closing the window therefore saves and detaches everything.
        ''' </summary>
        Private _viewClosingHandler As CancelEventHandler = AddressOf RemoveHandlers

        ''' <summary>
        ''' Text of the current row captured when an edit begins, per list, so an invalid edit can
        ''' be reverted.
        ''' </summary>
        Public Property BeginningEditAffixText As Dictionary(Of AffixSwitch, String)

        Public Sub New(ByVal view As AddAffixView)

            ViewWindow = view

            Me.Model = New AddAffixModel(view)

            ' Host application and active project are captured once, at construction.
            ProjectApp = AddinModule.CurrentInstance.HostApplication
            ThisProject = ProjectApp.ActiveProject

            Me.AddCommand = New RelayCommand(AddressOf AddAffix)
            Me.RemoveCommand = New RelayCommand(AddressOf RemoveAffix)
            Me.ApplyCommand = New RelayCommand(AddressOf RunApplyAffix)
            Me.MoveUpCommand = New RelayCommand(AddressOf MoveUp)
            Me.MoveDownCommand = New RelayCommand(AddressOf MoveDown)

            ' Dictionaries must exist before CurrentProfileName is assigned; if the profile name
            ' is Nothing, LoadSettings never runs and these empty lists are what the view binds
            ' to.
            InitializeControls()

            CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
            AddHandlers()

        End Sub

        Private Sub AddHandlers()
            AddHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
            AddHandler ViewWindow.Closing, _viewClosingHandler
        End Sub

        Private Sub RunApplyAffix(ByVal switch As AffixSwitch)
            ' Applying is refused while Project is in cell edit mode; nothing is sent to the model
            ' in that case.
            If Common.InEditMode(ProjectApp) Then
                Message.ShowMessage(New ShowMessageBoxArgs("Please exit Edit Mode (focused edits in Project) before applying affixes.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
            Else
                ' The model receives the current AffixList dictionary right before applying, so a
                ' profile reload since the last apply is picked up.
                Model.AffixList = AffixList
                Model.ApplyAffix(switch)
            End If
        End Sub


        ''' <summary>
        ''' Scans top to bottom, moving each selected row up one place. For [A, B*, C*] the result
        ''' is [B*, C*, A]; for [A*, B*, C] nothing moves because the selected block already touches
        ''' the top.
        ''' </summary>
        Private Sub MoveUp(ByVal switch As AffixSwitch)
            If Not AffixList(switch) Is Nothing Then
                For i As Integer = 1 To AffixList(switch).Count - 1
                    If AffixList(switch).Item(i).Selected And CanMoveUp(switch, i) Then
                        Dim temp = AffixList(switch).Item(i)
                        AffixList(switch).RemoveAt(i)
                        AffixList(switch).Insert(i - 1, temp)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns True when some row at or above index is unselected, so a selected row never
        ''' jumps over another selected row that is pinned at the top.
        ''' </summary>
        Private Function CanMoveUp(ByVal switch As AffixSwitch, ByVal index As Integer) As Boolean
            If index = 0 Then
                Return False
            Else
                For i As Integer = index To 0 Step -1
                    If AffixList(switch).Item(i).Selected = False Then Return True
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Scans bottom to top, starting at the second-last row. For [A*, B*, C] the result is [C,
        ''' A*, B*]; a selected block already at the bottom stays where it is.
        ''' </summary>
        Private Sub MoveDown(ByVal switch As AffixSwitch)
            If Not AffixList(switch) Is Nothing Then
                For i As Integer = AffixList(switch).Count - 2 To 0 Step -1
                    If AffixList(switch).Item(i).Selected And CanMoveDown(switch, i) Then
                        Dim temp = AffixList(switch).Item(i)
                        AffixList(switch).RemoveAt(i)
                        AffixList(switch).Insert(i + 1, temp)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Mirror of CanMoveUp: True when some row from index to the end is unselected.
        ''' </summary>
        Private Function CanMoveDown(ByVal switch As AffixSwitch, ByVal index As Integer) As Boolean
            If index = AffixList(switch).Count - 1 Then
                Return False
            Else
                For i As Integer = index To AffixList(switch).Count - 1
                    If AffixList(switch).Item(i).Selected = False Then Return True
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Replaces every dictionary with a fresh instance. It runs from the constructor and from
        ''' each LoadSettings, so rows from a previous profile are dropped before the new file is
        ''' read.
        ''' </summary>
        Private Sub InitializeControls()
            UserInput = New Dictionary(Of AffixSwitch, String)
            AffixList = New Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixData))
            SelectedAffix = New Dictionary(Of AffixSwitch, AddAffixData)
            ButtonsEnabled = New Dictionary(Of AffixSwitch, Boolean)
            ButtonsForeground = New Dictionary(Of AffixSwitch, String)
            BeginningEditAffixText = New Dictionary(Of AffixSwitch, String)

            ' These two commands are rebuilt on each call, unlike the ones created in the
            ' constructor.
            StoreEditValueCommand = New RelayCommand(AddressOf StoreEditValue)
            UpdateAffixCommand = New RelayCommand(AddressOf UpdateAffixText)

            ' Every enum value gets an entry in each dictionary, so later indexer lookups by
            ' switch find a key.
            For Each switch As AffixSwitch In [Enum].GetValues(GetType(AffixSwitch))
                UserInput.Add(switch, "")
                OnPropertyChanged("UserInput")
                BeginningEditAffixText.Add(switch, "")
                OnPropertyChanged("BeginningEditAffixText")
                AffixList.Add(switch, New ObservableCollection(Of AddAffixData))
                OnPropertyChanged("AffixList")
                ' Placeholder row, so SelectedAffix(switch) has a value before the grid selects
                ' anything.
                SelectedAffix.Add(switch, New AddAffixData)
                OnPropertyChanged("SelectedAffix")
                ' With an empty list this disables the buttons and greys them; the indexer
                ' assignment also creates the keys in ButtonsEnabled and ButtonsForeground.
                SetButtonsEnabled(switch)
            Next
        End Sub

        Private Sub RemoveHandlers()
            ' Saving comes first, while CurrentProfileName still points at the profile whose file
            ' should receive the lists.
            SaveAddAffixSettings()
            RemoveHandler AddinModule.CurrentInstance.rbndropProfiles.OnAction, _settingsRibbonOnActionHandler
            RemoveHandler ViewWindow.Closing, _viewClosingHandler
            _settingsRibbonOnActionHandler = Nothing
            _viewClosingHandler = Nothing
            CurrentProfileName = Nothing
        End Sub

        Private Sub StoreEditValue(ByVal switch As AffixSwitch)
            ' Must run when a cell edit begins, so that UpdateAffixText has a value to restore.
            BeginningEditAffixText(switch) = SelectedAffix(switch).Text
        End Sub

        Private Sub UpdateAffixText(param As Object)
            Try
                Dim args As ContextualEventArgs = TryCast(param, ContextualEventArgs)
                If args Is Nothing Then Exit Sub
                ' param is typed Object, so OriginalEventArgs is resolved by late binding at run
                ' time.
                Dim e As DataGridCellEditEndingEventArgs = TryCast(param.OriginalEventArgs, DataGridCellEditEndingEventArgs)
                Dim switch As AffixSwitch = args.Context
                If Not ValidateAffix(SelectedAffix(switch).Text) Then
                    ' An invalid edit is reverted to the text captured by StoreEditValue, and
                    ' ValidateAffix has already shown the reason.
                    SelectedAffix(switch).Text = BeginningEditAffixText(switch)
                    e.Cancel = False
                Else
                    ' Only valid edits are written to the settings file.
                    SaveAddAffixSettings()
                End If
            Catch ex As Exception
                Dim logger As ErrorLogger = New ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            End Try
        End Sub

        Public Sub ToggleAllSelection(ByVal isChecked As Boolean, ByVal switch As AffixSwitch)

            ' Suppressing row callbacks avoids one check-all and button refresh per row; the
            ' buttons are refreshed once at the end, and SetIsAllSelected is not called here.
            IgnoreSelectedEvents = True

            For Each a As AddAffixData In _affixList(switch)
                a.Selected = isChecked
            Next

            IgnoreSelectedEvents = False

            SetButtonsEnabled(switch)

        End Sub

        Private Sub AddAffix(ByVal switch As AffixSwitch)
            Try
                Dim input As String
                input = UserInput(switch)
                ' ValidateAffix shows its own message on failure, so nothing else happens for
                ' invalid input.
                If ValidateAffix(input) Then
                    Dim addCheckboxToggle As Boolean
                    ' The new row takes the state of the list's check-all box, so a list that was
                    ' fully selected stays fully selected after the add.
                    Select Case switch
                        Case AffixSwitch.Prefix
                            addCheckboxToggle = ViewWindow.CheckAllPrefix.IsChecked.Value
                        Case AffixSwitch.Suffix
                            addCheckboxToggle = ViewWindow.CheckAllSuffix.IsChecked.Value
                    End Select
                    ' Suppressed so the Selected setter does not refresh the check-all box from a
                    ' list that does not yet contain the new row.
                    IgnoreSelectedEvents = True
                    Dim newItem As New AddAffixData With {
                        .ViewModel = Me,
                        .ParentDataGridSwitch = switch,
                        .Selected = addCheckboxToggle,
                        .Text = input
                    }
                    IgnoreSelectedEvents = False
                    AffixList(switch).Add(newItem)
                    ' The input box is cleared, and the notification is raised by hand because
                    ' only a dictionary entry changed.
                    UserInput(switch) = ""
                    OnPropertyChanged("UserInput")
                    SaveAddAffixSettings()
                End If
            Catch ex As Exception
                Dim logger As ErrorLogger = New ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            End Try
        End Sub

        Private Sub RemoveAffix(ByVal switch As AffixSwitch)
            Try
                ' Iterating from the end keeps the remaining indexes valid while rows are removed.
                For i As Integer = AffixList(switch).Count - 1 To 0 Step -1
                    If AffixList(switch).Item(i).Selected Then AffixList(switch).RemoveAt(i)
                Next
                ' With every row removed, the count check inside SetIsAllSelected gives 0 = 0, so
                ' the check-all box ends up checked.
                SetIsAllSelected(switch)
                SetButtonsEnabled(switch)
                SaveAddAffixSettings()
            Catch ex As Exception
                Dim logger As ErrorLogger = New ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            End Try
        End Sub

        ''' <summary>
        ''' After a failed or empty read, the fresh empty lists from InitializeControls stay bound.
        ''' </summary>
        Private Sub LoadSettings()
            Call InitializeControls()
            Call ReadAddAffixSettings()
            If Not _settings Is Nothing AndAlso Not _settings.AffixList Is Nothing Then
                AffixList = _settings.AffixList
            End If
        End Sub

        Private Sub SaveAddAffixSettings()
            ' Every save writes the whole current AffixList dictionary to the profile's file.
            If _settings Is Nothing Then _settings = New AddAffixSettings()
            _settings.AffixList = AffixList
            Try
                ' A failed save only shows a message; the in-memory lists keep the change.
                _settings.Save(SettingsFile)
            Catch
                Message.ShowMessage(New ShowMessageBoxArgs($"The {_title} utility was not able to save your settings. Your lists may not reflect your latest changes.", _title, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
            End Try
        End Sub

        Private Sub ReadAddAffixSettings()
            If _settings Is Nothing Then _settings = New AddAffixSettings()
            Try
                ' Read returns a new settings object, which replaces the cached one, or Nothing.
                _settings = _settings.Read(SettingsFile)

                If Not _settings Is Nothing Then

                    ' Every switch value from Prefix to Suffix must exist in the loaded
                    ' dictionary. A missing key throws and ends up in the load-failure message
                    ' below, and the empty lists stay.
                    For switch As AffixSwitch = AffixSwitch.Prefix To AffixSwitch.Suffix
                        For Each a As AddAffixData In _settings.AffixList(switch)
                            ' Reattaching the back-references here lets later Selected changes on
                            ' loaded rows reach this view model.
                            a.ViewModel = Me
                            a.ParentDataGridSwitch = switch
                        Next
                    Next

                End If

            Catch
                ' Dropping the partly loaded object keeps LoadSettings from binding its lists.
                _settings = Nothing
                Message.ShowMessage(New ShowMessageBoxArgs($"The {_title} utility was not able to load your previously saved settings. Your prefix and suffix lists may not load correctly.", _title, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
            End Try
        End Sub

        ''' <summary>
        ''' Checks run in order and the first failure decides the message. "" gives the empty
        ''' message, a 300-character text containing a line feed gives the line-break message, and
        ''' 256 plain characters give the length message.
        ''' </summary>
        Private Function ValidateAffix(ByVal input As String) As Boolean
            Try
                Dim errMsg As String = String.Empty

                'If there is nothing in input, return false because you cant add an empty string ex "" into the Data Grid
                If String.IsNullOrEmpty(input) Then
                    errMsg = "You must enter a value."
                ElseIf ((input.IndexOf(vbCr) >= 0) Or (input.IndexOf(vbLf) >= 0)) Then
                    errMsg = "Value cannot contain carriage returns or new line characters."
                ElseIf (input.Length > MAX_NAME_LENGTH) Then
                    errMsg = "The value cannot be longer than the 255-character limit for Task Names."
                End If

                ' errMsg stays String.Empty when every check passes, so its length of 0 means
                ' valid.
                If Len(errMsg) > 0 Then
                    Message.ShowMessage(New ShowMessageBoxArgs(errMsg, _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Private Sub SetIsAllSelected(ByVal switch As AffixSwitch)
            ' Counts selected rows against all rows. For 3 of 3 the box is checked; for 2 of 3 it
            ' is cleared; for an empty list 0 = 0 checks it.
            Dim isAllToggle As Boolean = AffixList(switch).Where(Function(t) t.Selected).Count = AffixList(switch).Count
            ' The view's IgnoreCheckAllChanges flag is True only while IsChecked is assigned
            ' below.
            ViewWindow.IgnoreCheckAllChanges = True

            Select Case switch
                Case AffixSwitch.Prefix
                    ViewWindow.CheckAllPrefix.IsChecked = isAllToggle
                Case AffixSwitch.Suffix
                    ViewWindow.CheckAllSuffix.IsChecked = isAllToggle
            End Select

            ViewWindow.IgnoreCheckAllChanges = False
        End Sub

        ''' <summary>
        ''' Public because AddAffixData calls it from its Selected setter. The buttons are enabled
        ''' with black text when at least one row in that list is selected, otherwise disabled and
        ''' grey.
        ''' </summary>
        Public Sub SetButtonsEnabled(ByVal switch As AffixSwitch)
            If AffixList(switch).Any(Function(t) t.Selected) Then
                ButtonsEnabled(switch) = True
                ButtonsForeground(switch) = "Black"
            Else
                ButtonsEnabled(switch) = False
                ButtonsForeground(switch) = "Gray"
            End If
            ' Both notifications are raised by hand because only dictionary entries changed, not
            ' the dictionary references.
            OnPropertyChanged("ButtonsEnabled")
            OnPropertyChanged("ButtonsForeground")
        End Sub

    End Class

End Namespace
