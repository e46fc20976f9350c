' Backs the settings window of a Microsoft Project add-in. The user picks which custom task fields
' each tool uses, and those choices are kept as named profiles: each profile is an XML file under
' SettingsFilePath plus a folder of the same name under Common.AppDataBasePath. The constructor
' reads the host's text, number and date fields into combo-box lists, lists the profile files, and
' loads the current profile through the ProfileName setter, which reads the file into Settings and
' copies its values into the bound Id properties. Each Id setter writes back into Settings and
' sets HasChanged, so a save writes what the window shows, and switching profiles while HasChanged
' is set first offers to save. Commands wired in the constructor create, save, rename, delete,
' import and export profiles; import and export carry the profile file and the folder's XML files
' through a zip with the same two-folder layout.
Imports System.IO.Compression
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Imports Microsoft.Office.Interop

Namespace MVVM.ViewModel
''' <summary>
''' Inherits OnPropertyChanged from ObservableObject; the strings passed to it below must match the
''' property names exactly for bindings to refresh.
''' </summary>
Public Class SettingsViewModel
	Inherits ScheduleAssistant.Core.ObservableObject

#Region "Declarations"

	''' <summary>
	''' Caption for every message box, input box and ValidationResult.Show call in this class.
	''' </summary>
	Public Const TITLE As String = "Schedule Assistant Settings"
	''' <summary>
	''' Path-length ceiling that CalculateMaxProfileNameLength subtracts from to bound profile
	''' names.
	''' </summary>
	Private Const MAX_FILEPATH_LENGTH As Integer = 260
	Private Const MAX_SETTINGS_FILENAME_LENGTH As Integer = 6

	''' <summary>
	''' Longest profile name GetNewProfileName and RenameProfile accept, computed once in the
	''' constructor from the settings folder's path length.
	''' </summary>
	Private _maxProfileNameLength As Integer
	''' <summary>
	''' Host application taken from the add-in in the constructor; only GetComboBoxListsFromProject
	''' reads it.
	''' </summary>
	Private _objProject As MSProject.Application


	''' <summary>
	''' A DataContract serializer writes these contract and member Name values, not the .NET names,
	''' so profile files already on disk depend on the Name values staying as they are.
	''' </summary>
	<DataContract(Name:="SettingsProfile")>
	Public Class SettingsProfile
		Inherits ScheduleAssistant.Core.SettingsBase

		''' <summary>
		''' Each id holds the Project field chosen in the matching combo box; 0 means nothing
		''' chosen, which IsIncomplete reports.
		''' </summary>
		Private _CamPcFieldId As Long
		Private _EmptyTextFieldId As Long
		Private _EmptyDateFieldId As Long

		Private _MajorEventFieldId As Long
		Private _EvtFieldId As Long

		Private _ExclusionFieldId As Long

		Private _PriorStartFieldId As Long
		Private _PriorFinishFieldId As Long

		Private _NetworkTraceCodeFieldId As Long
		Private _NetworkTraceFloatFieldId As Long

		Private _RestoreFilterAfterInspect As Boolean
		Private _ShowWindowsOnTop As Boolean

		''' <summary>
		''' Serialized with the ids, but the view model's own ProfileName, not this one, decides
		''' which file is read or written.
		''' </summary>
		Private _ProfileName As String

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Order values run 1 through 13 across the thirteen members and fix the element sequence
		''' in the written XML.
		''' </summary>
		<DataMember(Name:="CamPcFieldId", Order:=1)>
		Public Property CamPcFieldId() As Long
			Get
				Return _CamPcFieldId
			End Get
			Set(value As Long)
				_CamPcFieldId = value
			End Set
		End Property

		<DataMember(Name:="EmptyTextFieldId", Order:=2)>
		Public Property EmptyTextFieldId() As Long
			Get
				Return _EmptyTextFieldId
			End Get
			Set(value As Long)
				_EmptyTextFieldId = value
			End Set
		End Property

		<DataMember(Name:="EmptyDateFieldId", Order:=3)>
		Public Property EmptyDateFieldId() As Long
			Get
				Return _EmptyDateFieldId
			End Get
			Set(value As Long)
				_EmptyDateFieldId = value
			End Set
		End Property

		<DataMember(Name:="MajorEventFieldId", Order:=4)>
		Public Property MajorEventFieldId() As Long
			Get
				Return _MajorEventFieldId
			End Get
			Set(value As Long)
				_MajorEventFieldId = value
			End Set
		End Property

		<DataMember(Name:="EvtFieldId", Order:=5)>
		Public Property EvtFieldId() As Long
			Get
				Return _EvtFieldId
			End Get
			Set(value As Long)
				_EvtFieldId = value
			End Set
		End Property

		<DataMember(Name:="ExclusionFieldId", Order:=6)>
		Public Property ExclusionFieldId() As Long
			Get
				Return _ExclusionFieldId
			End Get
			Set(value As Long)
				_ExclusionFieldId = value
			End Set
		End Property

		<DataMember(Name:="PriorStartFieldId", Order:=7)>
		Public Property PriorStartFieldId() As Long
			Get
				Return _PriorStartFieldId
			End Get
			Set(value As Long)
				_PriorStartFieldId = value
			End Set
		End Property

		<DataMember(Name:="PriorFinishFieldId", Order:=8)>
		Public Property PriorFinishFieldId() As Long
			Get
				Return _PriorFinishFieldId
			End Get
			Set(value As Long)
				_PriorFinishFieldId = value
			End Set
		End Property

		<DataMember(Name:="NetworkTraceCodeFieldId", Order:=9)>
		Public Property NetworkTraceCodeFieldId() As Long
			Get
				Return _NetworkTraceCodeFieldId
			End Get
			Set(value As Long)
				_NetworkTraceCodeFieldId = value
			End Set
		End Property

		<DataMember(Name:="NetworkTraceFloatFieldId", Order:=10)>
		Public Property NetworkTraceFloatFieldId() As Long
			Get
				Return _NetworkTraceFloatFieldId
			End Get
			Set(value As Long)
				_NetworkTraceFloatFieldId = value
			End Set
		End Property

		<DataMember(Name:="RestoreFilterAfterInspect", Order:=11)>
		Public Property RestoreFilterAfterInspect() As Boolean
			Get
				Return _RestoreFilterAfterInspect
			End Get
			Set(value As Boolean)
				_RestoreFilterAfterInspect = value
			End Set
		End Property

		<DataMember(Name:="ShowWindowsOnTop", Order:=12)>
		Public Property ShowWindowsOnTop() As Boolean
			Get
				Return _ShowWindowsOnTop
			End Get
			Set(value As Boolean)
				_ShowWindowsOnTop = value
			End Set
		End Property

		<DataMember(Name:="ProfileName", Order:=13)>
		Public Property ProfileName() As String
			Get
				Return _ProfileName
			End Get
			Set(value As String)
				_ProfileName = value
			End Set
		End Property

		''' <summary>
		''' Returns True when any of the ten field ids is still 0. The two flags and ProfileName are
		''' not checked. The -1 'Not Applicable' exclusion entry counts as chosen, so a profile with
		''' ExclusionFieldId -1 and every other field set is complete, while one missing only CamPc
		''' (0) is incomplete.
		''' </summary>
		Public Function IsIncomplete() As Boolean
			Dim func As Boolean = False

			If CamPcFieldId = 0 OrElse
			   EmptyTextFieldId = 0 OrElse
			   EmptyDateFieldId = 0 OrElse
			   MajorEventFieldId = 0 OrElse
			   EvtFieldId = 0 OrElse
			   ExclusionFieldId = 0 OrElse
			   PriorStartFieldId = 0 OrElse
			   PriorFinishFieldId = 0 OrElse
			   NetworkTraceCodeFieldId = 0 OrElse
			   NetworkTraceFloatFieldId = 0 Then
				func = True
			End If

			Return func
		End Function

	End Class

	''' <summary>
	''' Profile in memory. The Settings getter creates it empty on first access, and the ProfileName
	''' setter replaces it after each successful read.
	''' </summary>
	Private _settings As SettingsProfile

	Private _profileList As ObjectModel.ObservableCollection(Of String)

	''' <summary>
	''' Folder holding one &lt;name&gt;.xml per profile. It is Shared, so ValidateProfileZip builds
	''' its paths from the same value.
	''' </summary>
	Public Shared ReadOnly Property SettingsFilePath As String
		Get
			Return IO.Path.Combine(Common.AppDataBasePath, "Settings")
		End Get
	End Property

	''' <summary>
	''' Built from the current ProfileName on every access, so it follows profile switches; profile
	''' 'Work' gives 'Work.xml'.
	''' </summary>
	Private ReadOnly Property SettingsFileName As String
		Get
			Return ProfileName & ".xml"
		End Get
	End Property

	''' <summary>
	''' A new FileInfo on each access, so reads before and after _profileName changes see the old
	''' and then the new file. The ProfileName setter relies on this to save the old profile and
	''' read the new one.
	''' </summary>
	Private ReadOnly Property SettingsFile As IO.FileInfo
		Get
			Return New IO.FileInfo(IO.Path.Combine(SettingsFilePath, SettingsFileName))
		End Get
	End Property

	'Get all fields currently enabled in MSProject that return a valid result for string equality match.
	Private _textList As List(Of Core.ProjFieldData)
	''' <summary>
	''' Number fields feed CamPc and NetworkTraceFloat; the date list collects Date, Start and
	''' Finish fields together.
	''' </summary>
	Private _numberList As List(Of Core.ProjFieldData)
	Private _dateList As List(Of Core.ProjFieldData)
	'Create copies of current field data for use in ComboBoxes.
	Private _evtList As List(Of Core.ProjFieldData)
	Private _majorEventList As List(Of Core.ProjFieldData)
	Private _camPcList As List(Of Core.ProjFieldData)
	Private _emptyTextList As List(Of Core.ProjFieldData)
	Private _emptyDateList As List(Of Core.ProjFieldData)
	''' <summary>
	''' Only the exclusion list also carries fixed entries in front of the text fields.
	''' </summary>
	Private _exclusionList As List(Of Core.ProjFieldData)
	Private _priorStartList As List(Of Core.ProjFieldData)
	Private _priorFinishList As List(Of Core.ProjFieldData)
	Private _networkTraceCodeList As List(Of Core.ProjFieldData)
	Private _networkTraceFloatList As List(Of Core.ProjFieldData)

	''' <summary>
	''' Backing store for ProfileName; it stays Nothing until a non-empty name is assigned, because
	''' the setter ignores null and empty values.
	''' </summary>
	Private _profileName As String
	''' <summary>
	''' Last value shown for each field; each Id setter compares against its field here to decide
	''' whether HasChanged turns on.
	''' </summary>
	Private _evtId As Long
	Private _majorEventId As Long
	Private _camPcId As Long
	Private _emptyTextId As Long
	Private _emptyDateId As Long
	Private _exclusionId As Long
	Private _priorStartId As Long
	Private _priorFinishId As Long
	Private _networkTraceCodeId As Long
	Private _networkTraceFloatId As Long
	''' <summary>
	''' Turned on by any Id or flag setter whose value differs. It is cleared by SaveProfile,
	''' LoadSettingsToWindow, ClearAllSettings and the Save As and Delete paths. While it is True,
	''' the ProfileName setter asks to save before switching.
	''' </summary>
	Private _hasChanged As Boolean

	''' <summary>
	''' Bound flag that is stored in the profile as ShowWindowsOnTop.
	''' </summary>
	Private _showNavigateTasksAsModal As Boolean
	Private _restoreFilterAfterInspect As Boolean

	Private _ViewWindow As ScheduleAssistant.MVVM.View.SettingsView



#End Region

#Region "Constructors"

	''' <summary>
	''' Constructor for the Settings ViewModel.
	''' </summary>
	''' <param name="viewWindow">The Settings Window calling the Settings ViewModel.</param>
	Public Sub New(viewWindow As ScheduleAssistant.MVVM.View.SettingsView)


		' Stored first because message boxes and error logging reached from the constructor use
		' ViewWindow as their owner.
		Me.ViewWindow = viewWindow

		_objProject = AddinModule.CurrentInstance.HostApplication

		'Setup Command Triggers.
		SaveCommand = New Core.RelayCommand(Sub(a) SaveProfile(a))
		' SaveCommand above passes its command parameter to SaveProfile as displaySuccess, so the
		' view decides whether the success box appears; the other commands ignore their parameter.
		SaveAsCommand = New Core.RelayCommand(Sub(a) SaveProfileAs())
		' Create the class instance of the command... this listens for when the close command is triggered, and if so, triggers the action which has been setup in the constructor. In this case, the window variable will be accessible to this command.
		CloseCommand = New Core.RelayCommand(Sub(a) viewWindow.Close())
		CreateCommand = New Core.RelayCommand(Sub(a) CreateProfile())
		RenameCommand = New Core.RelayCommand(Sub(a) RenameProfile())
		DeleteCommand = New Core.RelayCommand(Sub(a) DeleteProfile())

		ImportCommand = New Core.RelayCommand(Sub(a) ImportProfile())
		ExportCommand = New Core.RelayCommand(Sub(a) ExportProfile())

		InitializeTooltips()

		' Order matters: the field lists must be filled before SetComboBoxItemsSource copies them,
		' the profile folder and Default Profile must exist before a profile is read, and the name
		' limit must be known before any command prompts for a name.
		GetComboBoxListsFromProject()
		SetComboBoxItemsSource()
		GetProfileList()
		CalculateMaxProfileNameLength()

		' The setter reads the profile file. If the add-in's name is null or empty, the setter
		' does nothing and Settings stays a new profile with all ids 0.
		ProfileName = AddinModule.CurrentInstance.CurrentProfileName
		' Runs again after the setter. When the read failed, the setter exits before loading, so
		' this call still copies whatever Settings holds into the bound Ids and leaves HasChanged
		' False.
		LoadSettingsToWindow()

	End Sub

#End Region

#Region "Settings Window ComboBox"

	''' <summary>
	''' Fills ToolTips keyed by short field names, with the EVT codes added to the Evt tip one per
	''' line.
	''' </summary>
	Private Sub InitializeTooltips()

		'Build list of EVTs for addition to Tooltips
		Dim EvtList() As String = {"PP", "0/100", "25/75", "40/60", "50/50", "PC", "LOE", "MW", "BE", "AE",
					"MWPC"}

		' A fresh dictionary replaces any earlier one. The ToolTips setter raises no notification,
		' so the single OnPropertyChanged at the end tells bindings to reread it.
		ToolTips = New Dictionary(Of String, String)

		ToolTips.Add("CamPc", String.Concat("This field is required for some features of the Schedule Assistant. ", vbCrLf, vbCrLf,
											"This is a custom Number field that identifes the 'Control Account Manager's Percent Complete' field. ", vbCrLf,
											"This field provides each task's responsible owner or manager with a custom field to record its progress."))

		ToolTips.Add("EmptyText", String.Concat(
			 "This is a custom Text field that the Schedule Assistant will use to tag, sort, and process task information.", vbCrLf, vbCrLf,
			 "For example, the Inspect Schedule uses this field to identify problematic tasks found in its inspection. ", vbCrLf,
			 "The field is cleared of all values each time the inspection is run, so it should always be considered ", vbCrLf,
			 "'empty' even if values are sometimes displayed."))

		ToolTips.Add("EmptyDate", String.Concat(
			 "This is a custom Text field that helps the Schedule Assistant tag, sort, and process task information.", vbCrLf, vbCrLf,
			 "For example, some Schedule Assistant utilities will use this field to store temporary date calculations. ", vbCrLf,
			 "The field is cleared of all values during certain Schedule Assistant actions, so it should always be ", vbCrLf,
			 "considered 'empty' even if values are sometimes displayed."))

		ToolTips.Add("MajorEvent", String.Concat(
			 "This is a custom Text or Number field that helps the Schedule Assistant identify the schedule's 'major events'. ", vbCrLf, vbCrLf,
			 "These 'major events' are schedule milestones that mark significant progress completions in a project.", vbCrLf,
			 "Tasks are identified as 'major events' with unique values in a Text or Number field. ", vbCrLf,
			 "Any values that are Not blank (Text) or 0 (Number) are considered 'major events'. ", vbCrLf,
			 "This field facilitates granular control over which tasks are considered schedule Milestones. ", vbCrLf,
			 "It is distinct from Microsoft Project's default criteria of 0-day duration or 'Mark Task as Milestone' tasks."))

		ToolTips.Add("Evt", String.Concat(
			 "This is a custom Text field that helps the Schedule Assistant reference earned value where applicable.",
			 "This is the earned value technique or method assigned to each task. ", vbCrLf,
			 "The Schedule Assistant adheres to a list of accepted values:", vbCrLf, vbCrLf,
			 String.Join(vbCrLf, EvtList)))

		ToolTips.Add("Exclusion", String.Concat("This is a custom Text field that provides the Inspect Schedule utility with a way of excluding tasks from its inspection.", vbCrLf,
											 "Please reference the help documentation for further detail on how to utilize this field."))

		ToolTips.Add("PriorStart",
					 "This field is a custom Date field used in Schedule Assistant's 'Set Prior Dates' tool and schedule reports.")

		ToolTips.Add("PriorFinish",
					 "This field is a custom Date field used in Schedule Assistant's 'Set Prior Dates' tool and schedule reports.")

		ToolTips.Add("NetworkTraceCode", String.Concat(
			 "This is a custom Text field that the Network Trace utility uses to tag and identify traced tasks.", vbCrLf, vbCrLf,
			 "This field is used to store trace identifiers and codes during network trace operations. ", vbCrLf,
			 "The field should be a Text field that can store custom trace values."))

		ToolTips.Add("NetworkTraceFloat", String.Concat(
			 "This is a custom Number or Duration field that the Network Trace utility uses for float calculations.", vbCrLf, vbCrLf,
			 "This field is used to store calculated float values during total slack trace operations. ", vbCrLf,
			 "The field should be a Number or Duration field that can store numeric values."))

		OnPropertyChanged("ToolTips")

	End Sub

	''' <summary>
	''' Rebuilds ProfileList from the file names in SettingsFilePath, and writes a Default Profile
	''' file when the folder, its files or that file are missing.
	''' </summary>
	Private Sub GetProfileList()
		Dim defaultProfile = IO.Path.Combine(SettingsFilePath, "Default Profile" & ".xml")
		Dim files As New List(Of String)

		' Assigning Nothing and then a new collection raises ProfileList's change notification
		' twice.
		ProfileList = Nothing

		'If there's no directory, user hasn't run FileOpen
		If Not IO.Directory.Exists(SettingsFilePath) Then
			CreateDefaultProfile()
		End If

		ProfileList = New ObjectModel.ObservableCollection(Of String)
		' GetFiles needs the folder to exist by this point. It lists every file whatever its
		' extension, and ToList never returns Nothing.
		files = IO.Directory.GetFiles(SettingsFilePath).ToList()

		' The list was read before these checks, so a Default Profile file written by either one
		' appears in ProfileList only the next time this runs.
		If files Is Nothing OrElse files.Count = 0 Then
			CreateDefaultProfile()
		End If
		If Not IO.File.Exists(defaultProfile) Then
			CreateDefaultProfile()
		End If

		' UBound of an empty array is -1, so the loop is skipped when the folder had no files.
		' Each name loses its extension: 'Work.xml' becomes 'Work'.
		For i = 0 To UBound(files.ToArray)
			files(i) = IO.Path.GetFileNameWithoutExtension(files(i))
			ProfileList.Add(files(i))
		Next

	End Sub

	''' <summary>
	''' Subtracts the folder path, the '.xml' extension and 6 more characters from 260. With a
	''' 60-character SettingsFilePath, 254 - 60 - 4 = 190, so names up to 190 characters pass the
	''' length checks.
	''' </summary>
	Private Sub CalculateMaxProfileNameLength()
		Dim pathLength As Integer = SettingsFilePath.Length
		Dim extensionLength As Integer = ".xml".Length
		Dim maxLength As Integer = (MAX_FILEPATH_LENGTH - 6) - pathLength - extensionLength
		_maxProfileNameLength = maxLength
	End Sub

	''' <summary>
	''' Saves current Settings Profile.
	''' </summary>
	Private Sub SaveProfile(displaySuccess As Boolean)
		Dim errHandler As ScheduleAssistant.Core.ErrorLogger = Nothing

		' Writes SettingsFile for the current ProfileName, then makes sure the matching folder
		' AppDataBasePath\<ProfileName> exists.
		Try

			'Write to XML file
			Settings.Save(SettingsFile)

			'Build Settings Directory
			Dim settingsProfileDirectory As String = Common.AppDataBasePath
			settingsProfileDirectory = IO.Path.Combine(settingsProfileDirectory, ProfileName)

			' Created here so RenameProfile, DeleteProfile and ExportProfile find a folder to work
			' on even for a profile that never had one.
			If Not IO.Directory.Exists(settingsProfileDirectory) Then
				IO.Directory.CreateDirectory(settingsProfileDirectory)
			End If

			'Reset HasChanges variable
			HasChanged = False

			' Getting here means neither Save nor the folder step threw, so HasChanged was cleared
			' above. On an exception HasChanged stays set, the error is only logged, and no
			' success box appears.
			If displaySuccess Then
				Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Settings saved!", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)
			End If

		Catch ex As Exception
			errHandler = New ScheduleAssistant.Core.ErrorLogger(ViewWindow)
			errHandler.LogException(ex, False)
		End Try

	End Sub
	''' <summary>
	''' Creates the default Settings Profile XML file.
	''' </summary>
	Private Sub CreateDefaultProfile()

		' Builds its own SettingsProfile, so the current Settings and ProfileList are left alone;
		' every field id in the written file is 0.
		Dim SettingsObj As MVVM.ViewModel.SettingsViewModel.SettingsProfile = New MVVM.ViewModel.SettingsViewModel.SettingsProfile

		SettingsObj.ProfileName = "Default Profile"
		SettingsObj.Save(New IO.FileInfo(IO.Path.Combine(SettingsFilePath, "Default Profile" & ".xml")))

	End Sub



	''' <summary>
	''' Get MSProject Field Data into Local Collections
	''' </summary>
	Private Sub GetComboBoxListsFromProject()

		' Each call starts from three new, empty lists.
		_textList = New List(Of Core.ProjFieldData)
		_dateList = New List(Of Core.ProjFieldData)
		_numberList = New List(Of Core.ProjFieldData)

		' The anchored patterns match only whole names, such as pjTaskText followed by digits;
		' names with any other suffix are left out.
		Dim regexTaskNumber As Regex = New Regex("^pjTaskNumber[0-9]+$")
		Dim regexTaskText As Regex = New Regex("^pjTaskText[0-9]+$")
		Dim regexTaskDate As Regex = New Regex("^pjTaskDate[0-9]+$")
		Dim regexTaskStart As Regex = New Regex("^pjTaskStart[0-9]+$")
		Dim regexTaskFinish As Regex = New Regex("^pjTaskFinish[0-9]+$")

		' Start and Finish fields join Date fields in one list, so every date combo box offers all
		' three kinds.
		Dim collRegex As Dictionary(Of Regex, List(Of Core.ProjFieldData)) = New Dictionary(Of Regex, List(Of Core.ProjFieldData))

		collRegex.Add(regexTaskNumber, _numberList)
		collRegex.Add(regexTaskText, _textList)
		collRegex.Add(regexTaskDate, _dateList)
		collRegex.Add(regexTaskStart, _dateList)
		collRegex.Add(regexTaskFinish, _dateList)

		' The lists reach ProjFieldDataList only inside collRegex, so anything they hold
		' afterwards was added through these references.
		Dim projFieldDataList As Core.ProjFieldDataList = New Core.ProjFieldDataList(_objProject, collRegex)

		'Populates _resultsList collection.
		projFieldDataList.GetDisplayNames()

	End Sub

	''' <summary>
	''' Set the ComboBox ItemSources and populate the items in the ComboBoxes.
	''' </summary>
	Private Sub SetComboBoxItemsSource()

		' Each combo box gets its own new List filled by AddRange. Adding or removing entries in
		' one list leaves the others and the source lists unchanged, though the ProjFieldData
		' items themselves are shared.
		CamPcList = New List(Of Core.ProjFieldData)
		MajorEventList = New List(Of Core.ProjFieldData)
		EvtList = New List(Of Core.ProjFieldData)
		EmptyTextList = New List(Of Core.ProjFieldData)
		EmptyDateList = New List(Of Core.ProjFieldData)
		ExclusionList = New List(Of Core.ProjFieldData)
		PriorStartList = New List(Of Core.ProjFieldData)
		PriorFinishList = New List(Of Core.ProjFieldData)
		NetworkTraceCodeList = New List(Of Core.ProjFieldData)
		NetworkTraceFloatList = New List(Of Core.ProjFieldData)

		CamPcList.AddRange(_numberList)
		MajorEventList.AddRange(_textList)
		EvtList.AddRange(_textList)
		EmptyTextList.AddRange(_textList)
		EmptyDateList.AddRange(_dateList)
		PriorStartList.AddRange(_dateList)
		PriorFinishList.AddRange(_dateList)
		NetworkTraceCodeList.AddRange(_textList)
		NetworkTraceFloatList.AddRange(_numberList)

		' Only Exclusion gets two fixed entries ahead of the text fields: a 'Not Applicable'
		' choice with id -1, which IsIncomplete treats as chosen, and a 'Notes' entry with a fixed
		' field id.
		ExclusionList.Add(New Core.ProjFieldData(-1L, "Not Applicable", "Not Applicable"))
		ExclusionList.Add(New Core.ProjFieldData(188743774L, "Notes", "Notes"))
		ExclusionList.AddRange(_textList)

	End Sub

	''' <summary>
	''' Load settings from profile XML file to window and preserve loaded values.
	''' </summary>
	Private Sub LoadSettingsToWindow()

		' Settings is read once here, so the getter creates an empty profile at most at this point
		' when none is loaded.
		Dim xmlSettings As MVVM.ViewModel.SettingsViewModel.SettingsProfile = Settings

		'Assign ComboBox values to UI Bindings.
		CamPcId = xmlSettings.CamPcFieldId
		EmptyTextId = xmlSettings.EmptyTextFieldId
		EmptyDateId = xmlSettings.EmptyDateFieldId
		MajorEventId = xmlSettings.MajorEventFieldId
		EvtId = xmlSettings.EvtFieldId
		ExclusionId = xmlSettings.ExclusionFieldId
		PriorStartId = xmlSettings.PriorStartFieldId
		PriorFinishId = xmlSettings.PriorFinishFieldId
		NetworkTraceCodeId = xmlSettings.NetworkTraceCodeFieldId
		NetworkTraceFloatId = xmlSettings.NetworkTraceFloatFieldId
		RestoreFilterAfterInspect = xmlSettings.RestoreFilterAfterInspect
		' The profile's ShowWindowsOnTop value is shown through ShowNavigateTasksAsModal.
		ShowNavigateTasksAsModal = xmlSettings.ShowWindowsOnTop

		xmlSettings = Nothing

		' Each setter above set HasChanged if its value differed from what was shown before, so
		' the flag is cleared here to mark the freshly loaded values as saved.
		HasChanged = False
	End Sub

	Private Sub CreateProfile()
		Dim newProfileName As String

		Try
			' A blank result covers Cancel and every rejected name, because GetNewProfileName
			' shows its own warning and returns an empty string.
			newProfileName = GetNewProfileName()
			If String.IsNullOrWhiteSpace(newProfileName) Then
				Exit Sub
			End If

			' The name is listed before the switch. The ProfileName setter may first offer to save
			' the profile being left, then reads the new name's file, which SaveProfile writes
			' only afterwards from whatever Settings then holds.
			ProfileList.Add(newProfileName)
			ProfileName = newProfileName
			SaveProfile(displaySuccess:=False)

		Catch ex As Exception
			Dim errHandler As ScheduleAssistant.Core.ErrorLogger = New ScheduleAssistant.Core.ErrorLogger(ViewWindow)
			errHandler.LogException(ex, False)
		End Try

	End Sub

	''' <summary>
	''' Prompts for a profile name and returns it, or returns an empty string when the user cancels
	''' or the name fails a check; callers treat empty as 'do nothing'.
	''' </summary>
	Private Function GetNewProfileName(Optional ByVal defaultInputText As String = "") As String
		Dim retValue As String
		Dim responseMessage As String = "New Settings Profile Name"
		Dim enteredName As String = ""
		Dim fileName As String = ""
		Dim filePath As String = ""

		' With three profiles listed, the suggestion is 'Profile 4'. The suggestion can match an
		' existing file, which the existence check below then rejects.
		If defaultInputText = "" Then
			defaultInputText = "Profile " & ProfileList.Count + 1
		End If

		' InputBox returns an empty string on Cancel, which is handled like a blank entry.
		enteredName = InputBox(responseMessage, TITLE, defaultInputText)

		If String.IsNullOrWhiteSpace(enteredName) Then
			Return ""
		End If

		If enteredName.Length > _maxProfileNameLength Then
			responseMessage = $"Your profile name is too long. It cannot be more than {_maxProfileNameLength} characters."
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			Return ""
		End If

		responseMessage = ""
		fileName = enteredName & ".xml"
		filePath = SettingsFilePath & IO.Path.DirectorySeparatorChar & fileName

		' Validity is checked before existence, so only one warning appears per attempt.
		If Not Common.IsValidFullFileName(SettingsFilePath, fileName) Then
			responseMessage = "The profile could not be created. " & "Your profile name should be a valid filename. " & "Try removing invalid characters, shortening the profile name, or picking a different name."
		ElseIf IO.File.Exists(filePath) Then
			responseMessage = "This profile name already exists. " & "Please create a unique profile name and try again."
		End If

		If responseMessage.Length > 0 Then
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			retValue = ""
		Else
			retValue = enteredName
		End If

		Return retValue

	End Function

	Private Sub SaveProfileAs()
		Dim newProfileName As String
		Dim errHandler As ScheduleAssistant.Core.ErrorLogger

		Try

			' The current name is offered as the default, so accepting it unchanged is rejected as
			' an existing name.
			newProfileName = GetNewProfileName(ProfileName)

			If String.IsNullOrWhiteSpace(newProfileName) Then
				Exit Sub
			End If
			Dim destFilePath As String

			' The new file is written from the settings in memory, so it holds the window's values,
			' unsaved edits included, and the current profile's file stays as last saved.
			' GetNewProfileName has already rejected existing names.
			destFilePath = IO.Path.Combine(SettingsFile.DirectoryName, newProfileName & ".xml")
			Settings.Save(New IO.FileInfo(destFilePath))

			' The list entry goes in before the switch, so the selector can hold the new name when
			' ProfileName raises its change. The edits are already in the new file, so the
			' setter's save prompt is not shown.
			ProfileList.Add(newProfileName)
			HasChanged = False
			ProfileName = newProfileName
			' Writes the same settings to the new file again and creates the new profile's folder;
			' nothing from the old profile's folder is copied.
			SaveProfile(displaySuccess:=False)

		Catch ex As Exception
			errHandler = New ScheduleAssistant.Core.ErrorLogger(ViewWindow)
			errHandler.LogException(ex, False)
		End Try

	End Sub

	''' <summary>
	''' Imports a profile zip made by ExportProfile, overwriting files of the same name, then
	''' switches to the imported profile.
	''' </summary>
	Private Sub ImportProfile()

		Dim filter As String = "ZIP Files (*.zip)|*.zip"
		Dim filePath As String = Core.Message.GetUserFile(ViewWindow, "Select the Settings Profile file to import.", filter, 1, "")

		' A blank path ends the import without a message.
		If String.IsNullOrWhiteSpace(filePath) Then
			Exit Sub
		End If

		Try
			' The archive stays open through extraction and the switch; Using disposes it on every
			' exit, including the early Exit Sub.
			Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(filePath)
				Dim zipValidationResult = ValidateProfileZip(archive)
				' A Failure with an empty message is the user's No to overwriting, so the import
				' ends without a message; any other failure shows its text.
				If Not zipValidationResult.IsValid Then
					If Not String.IsNullOrEmpty(zipValidationResult.Message) Then
						zipValidationResult.Show(ViewWindow, SettingsViewModel.TITLE)
					End If
					Exit Sub
				End If

				' Entries are extracted relative to AppDataBasePath, so 'Settings\<name>.xml'
				' lands in SettingsFilePath and '<name>\*.xml' lands in the profile folder.
				' Extraction logs its own errors, so the steps below still run after a partial
				' extract.
				ExtractArchiveAndOverwrite(archive, Common.AppDataBasePath)
				' Same query as in ValidateProfileZip, so it finds the entry that passed
				' validation and is not Nothing here.
				Dim zipSettingsFile As IO.Compression.ZipArchiveEntry = (From entry In archive.Entries Where entry.FullName.StartsWith("Settings") AndAlso entry.FullName.EndsWith(".xml")).FirstOrDefault
				Dim bareProfileName As String = IO.Path.GetFileNameWithoutExtension(zipSettingsFile.FullName)
				' The list is rebuilt before the switch so the imported name is already in
				' ProfileList when ProfileName raises its change.
				GetProfileList()
				ProfileName = bareProfileName
			End Using

		Catch ex As Exception
			Dim errHandler As ScheduleAssistant.Core.ErrorLogger = New Core.ErrorLogger(ViewWindow)
			errHandler.LogException(ex, False)
		End Try
	End Sub

	''' <summary>
	''' Extracts only the .xml entries that resolve below extractDir, replacing existing files. An
	''' empty archive or a missing target folder ends it without a message.
	''' </summary>
	Private Sub ExtractArchiveAndOverwrite(archive As IO.Compression.ZipArchive, extractDir As String)
		Dim methodResultValidator As Core.ValidationResult
		If archive Is Nothing OrElse archive.Entries Is Nothing OrElse archive.Entries.Count = 0 Then
			Exit Sub
		End If
		If Not IO.Directory.Exists(extractDir) Then
			Exit Sub
		End If

		Try
			' The root is made absolute and given a trailing separator, so the StartsWith test
			' below cannot accept a sibling folder sharing the prefix, such as ...\App2 checked
			' against ...\App.
			Dim extractRoot As String = IO.Path.GetFullPath(extractDir)
			If Not extractRoot.EndsWith(IO.Path.DirectorySeparatorChar) Then
				extractRoot = extractRoot & IO.Path.DirectorySeparatorChar
			End If

			For Each entry As IO.Compression.ZipArchiveEntry In archive.Entries.Where(Function(t) t.FullName.EndsWith(".xml"))
				' Entries whose full path resolves outside the root, for example through '..'
				' segments, are skipped.
				Dim DestinationPath As String = IO.Path.GetFullPath(IO.Path.Combine(extractRoot, entry.FullName))
				If Not DestinationPath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
					Continue For
				End If
				Dim DestinationDir As String = IO.Path.GetDirectoryName(DestinationPath)

				If Not IO.Directory.Exists(DestinationDir) Then
					IO.Directory.CreateDirectory(DestinationDir)
				End If

				' An existing file is removed first because ExtractToFile without its overwrite
				' argument throws when the destination exists. A failed delete stops the whole
				' extraction with a message, and entries already written stay in place.
				If IO.File.Exists(DestinationPath) Then
					methodResultValidator = Common.DeleteFile(DestinationPath)
					If Not methodResultValidator.IsValid Then
						methodResultValidator.Message = methodResultValidator.Message & vbCrLf & vbCrLf & "Please try importing again later or create a new profile manually."
						methodResultValidator.Show(ViewWindow, SettingsViewModel.TITLE)
						Exit Sub
					End If
				End If
				entry.ExtractToFile(DestinationPath)
			Next
		Catch ex As Exception
			Dim errHandler = New Core.ErrorLogger(ViewWindow)
			errHandler.LogException(ex, False)
		End Try
	End Sub

	''' <summary>
	''' Returns a Failure for an empty archive or one without a settings entry, and a Failure with
	''' an empty message when the user declines to overwrite. Otherwise it returns the Warning built
	''' at the start; ImportProfile goes on only when the result's IsValid is set.
	''' </summary>
	Private Function ValidateProfileZip(archive As IO.Compression.ZipArchive) As Core.ValidationResult
		Dim notValidMessage As String = "The Settings Profile zip file you selected is not valid. Please try exporting your Settings Profile again."
		Dim validationResult = Core.ValidationResult.Warning(notValidMessage)

		If archive Is Nothing OrElse archive.Entries Is Nothing OrElse archive.Entries.Count = 0 Then
			validationResult = Core.ValidationResult.Failure(notValidMessage)
			Return validationResult
		End If

		' The settings entry is the first whose full name starts with 'Settings' and ends with
		' '.xml', which matches the 'Settings\<name>.xml' entry ExportProfile creates.
		Dim zipSettingsFile As IO.Compression.ZipArchiveEntry = (From entry In archive.Entries Where entry.FullName.StartsWith("Settings") AndAlso entry.FullName.EndsWith(".xml")).FirstOrDefault

		If zipSettingsFile Is Nothing Then
			validationResult = Core.ValidationResult.Failure(notValidMessage)
			Return validationResult
		End If

		' Name is the part after the last separator, so 'Settings\Work.xml' gives 'Work' for both
		' the file check and the folder check.
		Dim bareProfileName = IO.Path.GetFileNameWithoutExtension(zipSettingsFile.Name)

		Dim profileFilePath = IO.Path.Combine(SettingsViewModel.SettingsFilePath, IO.Path.GetFileName(zipSettingsFile.Name))
		Dim directoryPath = IO.Path.Combine(Common.AppDataBasePath, bareProfileName)

		' An existing file or an existing folder is enough on its own to ask before overwriting.
		If IO.File.Exists(profileFilePath) OrElse IO.Directory.Exists(directoryPath) Then
			Dim overwriteMessageBoxArgs As Core.ShowMessageBoxArgs = New Core.ShowMessageBoxArgs($"Settings Profile {bareProfileName} already exists. Do you want to overwrite it?", SettingsViewModel.TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
			Core.Message.ShowMessage(overwriteMessageBoxArgs, Nothing)
			' Only an explicit No stops the import; Yes leaves the starting Warning result in
			' place.
			If overwriteMessageBoxArgs.Result = DialogResult.No Then
				validationResult = Core.ValidationResult.Failure("")
			End If
		End If

		Return validationResult
	End Function

	''' <summary>
	''' Zips the current profile's saved file and the XML files in its folder. Only files on disk
	''' are read, so unsaved edits in the window are not included.
	''' </summary>
	Private Sub ExportProfile()

		Dim exportFileName As String
		Using exportDialog As New SaveFileDialog()

			' Set properties for the dialog
			exportDialog.Title = "Save Export Profile As"
			exportDialog.Filter = "ZIP Files (*.zip)|*.zip"
			exportDialog.FileName = ProfileName & ".zip"
			exportDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

			' Show the dialog and get the result
			If exportDialog.ShowDialog() = DialogResult.OK Then

				' Get the selected file name
				exportFileName = exportDialog.FileName

				If Not exportFileName.EndsWith(".zip") Then
					exportFileName = exportFileName & ".zip"
				End If
				Dim methodResultValidator As Core.ValidationResult
				Dim settingsProfileDir As String
				Dim profileFolder As String

				Try

					' ZipFile.Open in Create mode fails on an existing file, so any file already
					' at the chosen path is deleted first. If the delete reports failure, nothing
					' is written.
					methodResultValidator = Common.DeleteFile(exportFileName)

					If Not methodResultValidator.IsValid Then
						methodResultValidator.Message = methodResultValidator.Message & vbCrLf & vbCrLf &
										 "Please try exporting with a different filename or to a different directory."
						methodResultValidator.Show(ViewWindow, TITLE)
						Exit Sub
					End If

					Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(exportFileName, IO.Compression.ZipArchiveMode.Create)
						If IO.File.Exists(SettingsFile.FullName) Then
							' The entry name starts with 'Settings' and a separator, the prefix
							' that ValidateProfileZip and ImportProfile search for. If the profile
							' file is missing, this entry is simply left out.
							archive.CreateEntryFromFile(SettingsFile.FullName, "Settings" & IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(SettingsFile.FullName))
						End If
						settingsProfileDir = IO.Path.Combine(Common.AppDataBasePath, ProfileName)
						' Trimming a trailing separator before GetFileName yields the folder's own
						' name, which becomes the entry prefix, as in 'Work\tool.xml'.
						profileFolder = IO.Path.GetFileName(settingsProfileDir.TrimEnd(IO.Path.DirectorySeparatorChar))
						If IO.Directory.Exists(settingsProfileDir) Then
							' Only the folder's top-level files are archived, those whose
							' extension matches '.xml' in any case; subfolders are not included.
							For Each singleFile In IO.Directory.GetFiles(settingsProfileDir).Where(Function(t) IO.Path.GetExtension(t).ToLower = ".xml")
								Dim zipEntryPath As String = IO.Path.Combine(profileFolder, IO.Path.GetFileName(singleFile))
								archive.CreateEntryFromFile(singleFile, zipEntryPath)
							Next
						End If
					End Using
					' Shown after Using has closed the archive, including when the profile file or
					' folder was absent.
					Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Profile exported successfully!", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)

				Catch ex As Exception
					Dim errHandler As New Core.ErrorLogger(ViewWindow)
					errHandler.LogException(ex, False)
				End Try
			End If
		End Using
	End Sub

	''' <summary>
	''' Renames a Settings Profile file to a user-provided new name.
	''' </summary>
	Private Sub RenameProfile()

		Dim responseMessage As String
		Dim oldName As String
		Dim newName As String
		Dim oldFileName As String

		Dim oldFilePath As String
		Dim newFileName As String

		Dim legacyOldDir As String
		Dim legacyNewDir As String
		Dim bareNewFileName As String

		responseMessage = ""

		'Validate
		If String.IsNullOrWhiteSpace(ProfileName) Then
			responseMessage = "Select a profile to rename."
		Else
			If ProfileName = "Default Profile" Then
				responseMessage = "You cannot rename the Default Profile."
			Else
				responseMessage = ""
			End If
		End If

		If responseMessage.Length > 0 Then
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			Exit Sub
		End If


		responseMessage = "Name your new profile."


		'Get New profile name
		oldName = ProfileName
		newName = InputBox(Prompt:=responseMessage, Title:=TITLE, DefaultResponse:=oldName)

		' Cancel, a blank entry or the unchanged name all end without a message. The comparison is
		' case-sensitive, so a change in letter case alone goes on to the rename.
		If String.IsNullOrWhiteSpace(newName) OrElse newName = oldName Then
			Exit Sub
		End If

		'Validate newName
		If newName.Length > _maxProfileNameLength Then
			responseMessage = $"Your profile name is too long. It cannot be more than {_maxProfileNameLength} characters."
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			Exit Sub
		End If

		' Whether the new name already exists is not checked up front; the IOException from
		' RenameFile below is reported as a name clash.
		oldFileName = oldName & ".xml"
		oldFilePath = SettingsFilePath & IO.Path.DirectorySeparatorChar & oldFileName

		' Each profile keeps its tools' settings in AppDataBasePath\<profile>, the folder SaveProfile creates.
		legacyOldDir = IO.Path.Combine(Common.AppDataBasePath, IO.Path.GetFileNameWithoutExtension(oldFileName))

		newFileName = newName & ".xml"

		legacyNewDir = IO.Path.Combine(Common.AppDataBasePath, IO.Path.GetFileNameWithoutExtension(newFileName))

		bareNewFileName = IO.Path.GetFileNameWithoutExtension(newFileName)

		responseMessage = ""

		' The checks run in order and only the first failure is reported: missing file, file in
		' use, then invalid new name.
		If Not IO.File.Exists(oldFilePath) Then
			responseMessage = $"Could not find the settings file for profile '{oldName}'. " & "Please make sure the file was not renamed, moved, or deleted and try again."
		ElseIf Common.IsFileOpen(oldFilePath) Then
			responseMessage = $"Could not rename the settings file for profile '{oldName}'. " & "Please ensure the file is not open and try again."
		ElseIf Not Common.IsValidFullFileName(SettingsFilePath, newFileName) Then
			responseMessage = "The profile could not be created. Your profile name should be a valid filename. " & "Try removing invalid characters, shortening the profile name, or picking a different name."
		End If

		If responseMessage.Length > 0 Then
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
			Exit Sub
		End If

		Try
			' RenameFile takes only the new file name, not a path, so the file stays in
			' SettingsFilePath.
			My.Computer.FileSystem.RenameFile(oldFilePath, newFileName)
		Catch ex As IO.IOException
			responseMessage = "You cannot have two profiles with the same name. Please pick a unique profile name and try again."
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			Exit Sub
		Catch ex As Exception
			responseMessage = "The profile could not be renamed."
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			Exit Sub
		End Try
		ProfileList.Remove(oldName)
		ProfileList.Add(newName)
		' The name moves first, so the setter's save prompt writes unsaved edits into the renamed
		' file instead of recreating the old one.
		_profileName = newName
		ProfileName = newName

		' The folder is renamed only after the file rename succeeded, and only when the target
		' folder does not already exist, before SaveProfile creates it. A failure here leaves the
		' profile renamed with its folder under the old name.
		If IO.Directory.Exists(legacyOldDir) And Not IO.Directory.Exists(legacyNewDir) Then
			Try
				My.Computer.FileSystem.RenameDirectory(legacyOldDir, bareNewFileName)
			Catch ex As Exception
				responseMessage = "The profile was renamed, but the additional folder that stores individual utility settings was not. " &
					   "You may lose some settings. " &
					   "Try renaming the profile back to its original name to restore those settings."
				Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			End Try
		End If
		' Saves under the new name, and creates the new folder when the old one was absent or
		' could not be moved.
		SaveProfile(False)
	End Sub

	''' <summary>
	''' Deletes an existing Settings Profile file.
	''' </summary>
	Private Sub DeleteProfile()

		Dim responseMessage As String
		Dim file As IO.FileInfo
		Dim root As String
		Dim deleteMessageBoxArgs As Core.ShowMessageBoxArgs

		If ProfileName = "Default Profile" Then
			responseMessage = "You cannot delete the Default Profile."
			Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			Exit Sub
		End If

		responseMessage = "Are you sure you want to permanently delete this profile?"
		deleteMessageBoxArgs = New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		Core.Message.ShowMessage(deleteMessageBoxArgs, ViewWindow)

		If deleteMessageBoxArgs.Result = DialogResult.No Then
			Exit Sub
		End If

		' The path is captured before the switch below changes ProfileName, which SettingsFile is
		' built from.
		file = SettingsFile
		root = IO.Path.Combine(Common.AppDataBasePath, ProfileName)
		responseMessage = ""

		' If the file cannot be deleted, the folder, the list and the selection all stay as they
		' are.
		Dim deleteFileMethodResult = Common.DeleteFile(file.FullName)

		If Not deleteFileMethodResult.IsValid Then
			deleteFileMethodResult.Show(ViewWindow, TITLE)
			Exit Sub
		End If

		If IO.Directory.Exists(root) Then
			Try
				' DeleteAllContents removes the folder and everything in it. An IOException gets
				' the 'in use' wording and other errors get the general one; either way the switch
				' below still happens.
				FileIO.FileSystem.DeleteDirectory(root, FileIO.DeleteDirectoryOption.DeleteAllContents)
			Catch ex As IO.IOException
				responseMessage = "The settings profile file was deleted, but an additional subdirectory was not " & "because files it contains are currently in use. There may be leftover files remaining."
			Catch ex As Exception
				responseMessage = "The settings profile file was deleted, but an additional subdirectory was not. " & "There may be leftover files remaining."
			End Try

			If responseMessage.Length > 0 Then
				Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(responseMessage, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
			End If
		End If

		' Selection falls back to Default Profile, which GetProfileList keeps on disk. Unsaved edits
		' belonged to the deleted profile, so they are dropped rather than saved back into its file.
		ProfileList.Remove(ProfileName)
		HasChanged = False
		ProfileName = "Default Profile"

	End Sub


	''' <summary>
	''' Zeros every field id and both flags through their setters, which also writes the values into
	''' the current Settings object; the ProfileName setter calls this when a profile file cannot be
	''' read.
	''' </summary>
	Private Sub ClearAllSettings()
		MajorEventId = 0
		EmptyTextId = 0
		EmptyDateId = 0
		EvtId = 0
		CamPcId = 0
		ExclusionId = 0
		PriorStartId = 0
		PriorFinishId = 0
		NetworkTraceCodeId = 0
		NetworkTraceFloatId = 0
		HasChanged = False
		ShowNavigateTasksAsModal = False
		RestoreFilterAfterInspect = False
	End Sub


#End Region

#Region "Properties"


	''' <summary>
	''' Keys are the short names added in InitializeTooltips, such as CamPc, Evt and
	''' NetworkTraceFloat.
	''' </summary>
	Private _ToolTips As Dictionary(Of String, String)
	''' <summary>
	''' Collection of Tooltips
	''' </summary>
	''' <returns></returns>
	Public Property ToolTips() As Dictionary(Of String, String)
		Get
			Return _ToolTips
		End Get
		Set(value As Dictionary(Of String, String))
			_ToolTips = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the Settings window.
	''' </summary>
	Public Property ViewWindow As ScheduleAssistant.MVVM.View.SettingsView
		Get
			Return _ViewWindow
		End Get
		Set(value As ScheduleAssistant.MVVM.View.SettingsView)
			_ViewWindow = value
		End Set
	End Property

	'One property to each command so you can execute it from the UI using bindings.
	Private _saveCommand As Core.RelayCommand
	''' <summary>
	''' Each command is set once in the constructor; the notification matters only if a command is
	''' replaced later.
	''' </summary>
	Public Property SaveCommand() As Core.RelayCommand
		Get
			Return _saveCommand
		End Get
		Set(value As Core.RelayCommand)
			_saveCommand = value
			OnPropertyChanged("SaveCommand")
		End Set
	End Property

	Private _importCommand As Core.RelayCommand
	Public Property ImportCommand() As Core.RelayCommand
		Get
			Return _importCommand
		End Get
		Set(value As Core.RelayCommand)
			_importCommand = value
			OnPropertyChanged("ImportCommand")
		End Set
	End Property

	Private _exportCommand As Core.RelayCommand
	Public Property ExportCommand() As Core.RelayCommand
		Get
			Return _exportCommand
		End Get
		Set(value As Core.RelayCommand)
			_exportCommand = value
			OnPropertyChanged("ExportCommand")
		End Set
	End Property

	Private _saveAsCommand As Core.RelayCommand
	Public Property SaveAsCommand() As Core.RelayCommand
		Get
			Return _saveAsCommand
		End Get
		Set(value As Core.RelayCommand)
			_saveAsCommand = value
			OnPropertyChanged("SaveAsCommand")
		End Set
	End Property

	Private _closeCommand As Core.RelayCommand
	Public Property CloseCommand() As Core.RelayCommand
		Get
			Return _closeCommand
		End Get
		Set(value As Core.RelayCommand)
			_closeCommand = value
			OnPropertyChanged("CloseCommand")
		End Set
	End Property

	Private _createCommand As Core.RelayCommand
	Public Property CreateCommand() As Core.RelayCommand
		Get
			Return _createCommand
		End Get
		Set(value As Core.RelayCommand)
			_createCommand = value
			OnPropertyChanged("CreateCommand")
		End Set
	End Property

	Private _renameCommand As Core.RelayCommand
	Public Property RenameCommand() As Core.RelayCommand
		Get
			Return _renameCommand
		End Get
		Set(value As Core.RelayCommand)
			_renameCommand = value
			OnPropertyChanged("RenameCommand")
		End Set
	End Property

	Private _deleteCommand As Core.RelayCommand
	Public Property DeleteCommand() As Core.RelayCommand
		Get
			Return _deleteCommand
		End Get
		Set(value As Core.RelayCommand)
			_deleteCommand = value
			OnPropertyChanged("DeleteCommand")
		End Set
	End Property

	''' <summary>
	''' Gets the Settings Profile's name.
	''' </summary>
	Public Property ProfileName() As String
		Get
			Return _profileName
		End Get
		Set(value As String)
			' A null or empty value is ignored entirely: no prompt, no read and no notification.
			If Not String.IsNullOrEmpty(value) Then

				' Prompt to save user entered data if it hasn't been saved already.
				If HasChanged Then
					Dim unsavedSettingsMessageArgs As Core.ShowMessageBoxArgs = New Core.ShowMessageBoxArgs("You have unsaved changes to your Settings Profile. Do you want to save them now?", TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
					Core.Message.ShowMessage(unsavedSettingsMessageArgs, ViewWindow)
					If unsavedSettingsMessageArgs.Result = DialogResult.Yes Then
						' SettingsFile still points at the previous name here, because
						' _profileName changes only on the next line, so Yes saves the profile
						' being left. On No those edits are dropped when the read below replaces
						' Settings.
						Settings.Save(SettingsFile)
					End If
				End If

				_profileName = value

				' Load settings file into memory.
				Try
					' Read's result replaces the whole Settings object. A read failure, or a
					' result that is not a SettingsProfile, lands in the Catch.
					Settings = CType(Settings.Read(SettingsFile), SettingsProfile)
				Catch ex As Exception
					' The new name is kept but the fields are zeroed, and the exit skips
					' LoadSettingsToWindow and the ProfileName notification.
					ClearAllSettings()


					Exit Property
				End Try

				' Load settings file into UI.
				LoadSettingsToWindow()

				' Raised only after a successful read.
				OnPropertyChanged("ProfileName")
			End If
		End Set
	End Property

	''' <summary>
	''' Collection of Settings Profile names
	''' </summary>
	''' <returns></returns>
	Public Property ProfileList As ObjectModel.ObservableCollection(Of String)
		Get
			Return _profileList
		End Get
		Set(value As ObjectModel.ObservableCollection(Of String))
			' Replacing the collection notifies here; Add and Remove on the collection are
			' reported by the collection itself.
			_profileList = value
			OnPropertyChanged("ProfileList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Evt
	''' </summary>
	''' <returns></returns>
	Public Property EvtList() As List(Of Core.ProjFieldData)
		Get
			Return _evtList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			' These lists are plain List objects, so changes inside them are not reported;
			' SetComboBoxItemsSource assigns new lists instead of editing them.
			_evtList = value
			OnPropertyChanged("EvtList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Major Event
	''' </summary>
	''' <returns></returns>
	Public Property MajorEventList() As List(Of Core.ProjFieldData)
		Get
			Return _majorEventList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_majorEventList = value
			OnPropertyChanged("MajorEventList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Cam Pc
	''' </summary>
	''' <returns></returns>
	Public Property CamPcList() As List(Of Core.ProjFieldData)
		Get
			Return _camPcList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_camPcList = value
			OnPropertyChanged("CamPcList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Empty Text
	''' </summary>
	''' <returns></returns>
	Public Property EmptyTextList() As List(Of Core.ProjFieldData)
		Get
			Return _emptyTextList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_emptyTextList = value
			OnPropertyChanged("EmptyTextList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Empty Date
	''' </summary>
	''' <returns></returns>
	Public Property EmptyDateList() As List(Of Core.ProjFieldData)
		Get
			Return _emptyDateList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_emptyDateList = value
			OnPropertyChanged("EmptyDateList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Exclusion
	''' </summary>
	''' <returns></returns>
	Public Property ExclusionList() As List(Of Core.ProjFieldData)
		Get
			Return _exclusionList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_exclusionList = value
			OnPropertyChanged("ExclusionList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Prior Start
	''' </summary>
	''' <returns></returns>
	Public Property PriorStartList() As List(Of Core.ProjFieldData)
		Get
			Return _priorStartList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_priorStartList = value
			OnPropertyChanged("PriorStartList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Prior Finish
	''' </summary>
	''' <returns></returns>
	Public Property PriorFinishList() As List(Of Core.ProjFieldData)
		Get
			Return _priorFinishList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_priorFinishList = value
			OnPropertyChanged("PriorFinishList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Network Trace Code (Text field)
	''' </summary>
	''' <returns></returns>
	Public Property NetworkTraceCodeList() As List(Of Core.ProjFieldData)
		Get
			Return _networkTraceCodeList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_networkTraceCodeList = value
			OnPropertyChanged("NetworkTraceCodeList")
		End Set
	End Property

	''' <summary>
	''' Collection of available database fields for Network Trace Float (Number/Duration field)
	''' </summary>
	''' <returns></returns>
	Public Property NetworkTraceFloatList() As List(Of Core.ProjFieldData)
		Get
			Return _networkTraceFloatList
		End Get
		Set(value As List(Of Core.ProjFieldData))
			_networkTraceFloatList = value
			OnPropertyChanged("NetworkTraceFloatList")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Evt
	''' </summary>
	''' <returns></returns>
	Public Property EvtId() As Long
		Get
			Return _evtId
		End Get
		Set(value As Long)
			' Sets HasChanged only on a real change, but always mirrors the value into Settings so
			' a save writes what the window shows; 0 to 12 sets HasChanged, 12 to 12 does not.
			' Every Id setter below follows this pattern.
			If value <> _evtId Then
				HasChanged = True
			End If
			_evtId = value
			Settings.EvtFieldId = value
			OnPropertyChanged("EvtId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Major Event
	''' </summary>
	''' <returns></returns>
	Public Property MajorEventId() As Long
		Get
			Return _majorEventId
		End Get
		Set(value As Long)
			If value <> _majorEventId Then
				HasChanged = True
			End If
			_majorEventId = value
			Settings.MajorEventFieldId = value
			OnPropertyChanged("MajorEventId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Cam Pc
	''' </summary>
	''' <returns></returns>
	Public Property CamPcId() As Long
		Get
			Return _camPcId
		End Get
		Set(value As Long)
			If value <> _camPcId Then
				HasChanged = True
			End If
			_camPcId = value
			Settings.CamPcFieldId = value
			OnPropertyChanged("CamPcId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Empty Text
	''' </summary>
	''' <returns></returns>
	Public Property EmptyTextId() As Long
		Get
			Return _emptyTextId
		End Get
		Set(value As Long)
			If value <> _emptyTextId Then
				HasChanged = True
			End If
			_emptyTextId = value
			Settings.EmptyTextFieldId = value
			OnPropertyChanged("EmptyTextId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Empty Date
	''' </summary>
	''' <returns></returns>
	Public Property EmptyDateId() As Long
		Get
			Return _emptyDateId
		End Get
		Set(value As Long)
			If value <> _emptyDateId Then
				HasChanged = True
			End If
			_emptyDateId = value
			Settings.EmptyDateFieldId = value
			OnPropertyChanged("EmptyDateId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Exclusion
	''' </summary>
	''' <returns></returns>
	Public Property ExclusionId() As Long
		Get
			Return _exclusionId
		End Get
		Set(value As Long)
			' The -1 from the 'Not Applicable' entry is stored like any other id.
			If value <> _exclusionId Then
				HasChanged = True
			End If
			_exclusionId = value
			Settings.ExclusionFieldId = value
			OnPropertyChanged("ExclusionId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Prior Start
	''' </summary>
	''' <returns></returns>
	Public Property PriorStartId() As Long
		Get
			Return _priorStartId
		End Get
		Set(value As Long)
			If value <> _priorStartId Then
				HasChanged = True
			End If
			_priorStartId = value
			Settings.PriorStartFieldId = value
			OnPropertyChanged("PriorStartId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Prior Finish
	''' </summary>
	''' <returns></returns>
	Public Property PriorFinishId() As Long
		Get
			Return _priorFinishId
		End Get
		Set(value As Long)
			If value <> _priorFinishId Then
				HasChanged = True
			End If
			_priorFinishId = value
			Settings.PriorFinishFieldId = value
			OnPropertyChanged("PriorFinishId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Network Trace Code (Text field)
	''' </summary>
	''' <returns></returns>
	Public Property NetworkTraceCodeId() As Long
		Get
			Return _networkTraceCodeId
		End Get
		Set(value As Long)
			If value <> _networkTraceCodeId Then
				HasChanged = True
			End If
			_networkTraceCodeId = value
			Settings.NetworkTraceCodeFieldId = value
			OnPropertyChanged("NetworkTraceCodeId")
		End Set
	End Property

	''' <summary>
	'''  Gets the selected field for Network Trace Float (Number/Duration field)
	''' </summary>
	''' <returns></returns>
	Public Property NetworkTraceFloatId() As Long
		Get
			Return _networkTraceFloatId
		End Get
		Set(value As Long)
			If value <> _networkTraceFloatId Then
				HasChanged = True
			End If
			_networkTraceFloatId = value
			Settings.NetworkTraceFloatFieldId = value
			OnPropertyChanged("NetworkTraceFloatId")
		End Set
	End Property

	''' <summary>
	''' Gets whether the Settings profile has been edited but not yet saved.
	''' </summary>
	Public Property HasChanged() As Boolean

		Get
			Return _hasChanged
		End Get
		Set(value As Boolean)
			' There is no equality check here, so every assignment raises the notification.
			_hasChanged = value
			OnPropertyChanged("HasChanged")
		End Set
	End Property

	Public Property ShowNavigateTasksAsModal() As Boolean
		Get
			Return _showNavigateTasksAsModal
		End Get
		Set(value As Boolean)
			If value <> _showNavigateTasksAsModal Then
				HasChanged = True
			End If
			_showNavigateTasksAsModal = value
			' Written to the profile under the name ShowWindowsOnTop, which LoadSettingsToWindow
			' reads back into this property.
			Settings.ShowWindowsOnTop = value
			OnPropertyChanged("ShowNavigateTasksAsModal")
		End Set
	End Property

	Public Property RestoreFilterAfterInspect() As Boolean
		Get
			Return _restoreFilterAfterInspect
		End Get
		Set(value As Boolean)
			If value <> _restoreFilterAfterInspect Then
				HasChanged = True
			End If
			_restoreFilterAfterInspect = value
			' Mirrored into Settings like the field ids, so it is saved with the rest of the
			' profile.
			Settings.RestoreFilterAfterInspect = value
			OnPropertyChanged("RestoreFilterAfterInspect")
		End Set
	End Property

	''' <summary>
	''' Gets the active Settings profile.
	''' </summary>
	Public Property Settings() As SettingsProfile
		Get
			' Created on first access so the Id setters never write into Nothing, even before any
			' profile is loaded.
			If _settings Is Nothing Then
				_settings = New SettingsProfile
			End If
			Return _settings
		End Get
		Set(value As SettingsProfile)
			' The setter accepts Nothing; the next access to Settings then creates a fresh profile
			' with all ids 0.
			_settings = value
		End Set
	End Property

#End Region

End Class
End Namespace
