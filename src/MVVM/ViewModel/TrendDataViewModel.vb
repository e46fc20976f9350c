' Lists the saved trend-data snapshot files for one report in a window so the user can choose
' which periods take part. The constructor finds the status-date period in the weekly or monthly
' calendar it is given. It then makes sure the report folder exists under the profile's trend root
' and calls LoadTrendFiles. That method scans the folders, applies the persisted selections and
' disables periods at or after the status period. Each TrendData row calls back into its view
' model when Selected changes, which keeps the all/any flags and the hidden count current. The
' window's Closing event writes the list to a per-report settings file, and TrendData.SortKey puts
' weekly and monthly periods on one numeric scale.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows.Data
Imports System.Windows.Threading
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.Model

Namespace MVVM.ViewModel

    Public Class TrendDataViewModel
        Inherits ObservableObject

        Private Const ROOT_FOLDER_NAME As String = "Trend Data"

        Public Shared ReadOnly Property CeiFolderName As String
            Get
                CeiFolderName = "CEI"
            End Get
        End Property

        Public Shared ReadOnly Property MajorEventFolderName As String
            Get
                MajorEventFolderName = "MajorEventSummary"
            End Get
        End Property

        ''' <summary>
        ''' Evaluated on every read from the app data base path, the current profile name and the
        ''' root folder name, so it follows whichever profile is active.
        ''' </summary>
        Public Shared ReadOnly Property TrendDataRootFolder
            Get
                TrendDataRootFolder = Path.Combine(Common.AppDataBasePath, AddinModule.CurrentInstance.CurrentProfileName, ROOT_FOLDER_NAME)
            End Get
        End Property

        Public Shared ReadOnly Property TrendDataCeiFolderDir
            Get
                TrendDataCeiFolderDir = Path.Combine(TrendDataRootFolder, CeiFolderName)
            End Get
        End Property

        Public Shared ReadOnly Property TrendDataMajorEventFolderDir
            Get
                TrendDataMajorEventFolderDir = Path.Combine(TrendDataRootFolder, MajorEventFolderName)
            End Get
        End Property

        ''' <summary>
        ''' Builds the expected snapshot path for a report display name and a calendar period. It
        ''' returns an empty string for any other report name, or when the period object's type does
        ''' not match isMonthly. The YYYYMM and Week members are bound late on the Object parameter.
        ''' </summary>
        Public Shared Function GetTrendDataFilename(reportName As String, isMonthly As Boolean, currCalPeriod As Object) As String

            Dim folderPath As String = ""
            Select Case reportName
                Case "Current Execution Index"
                    folderPath = TrendDataCeiFolderDir
                Case "Major Event Summary"
                    folderPath = TrendDataMajorEventFolderDir
                Case Else
                    Return String.Empty
            End Select

            If isMonthly Then
                If TypeOf currCalPeriod IsNot CalendarMgmtViewModel.CalendarDataMonthly Then Return String.Empty
                ' Example: a monthly period with YYYYMM 202203 gives CEI\202203.xml, a name the
                ' monthly pattern in LoadTrendFilesFromPath accepts.
                Return Path.Combine(folderPath, currCalPeriod.YYYYMM.ToString & ".xml")
            Else
                If TypeOf currCalPeriod IsNot CalendarMgmtViewModel.CalendarDataWeekly Then Return String.Empty
                ' Example: a weekly period 202203, week 2 gives ...\Weekly\202203-W2.xml, which
                ' the weekly pattern accepts.
                Return Path.Combine(folderPath, "Weekly", currCalPeriod.YYYYMM.ToString & "-W" & currCalPeriod.Week.ToString & ".xml")
            End If

        End Function

        Public Property IsWeekly As Boolean

        Public Property ViewWindow As View.TrendDataView
        Public Property CurrentProfileName As String

        ''' <summary>
        ''' Kept in a field so RemoveHandler detaches the same delegate instance that AddHandler
        ''' attached.
        ''' </summary>
        Private _viewClosingHandler As New CancelEventHandler(AddressOf OnViewWindowClosing)

        Private _trendDataList As ObservableCollection(Of TrendData)
        Private _isAllSelected As Boolean
        Private _allowIsAllToggle As Boolean
        Private _isAnyItemSelected As Boolean
        Private _openFolderCommand As RelayCommand
        Private _reportName As String
        Private _period As String
        Private _trendDataLocation As String
        Private _hideUnselected As Boolean
        Private _showStatusDateColumns As Boolean
        Private _hiddenItemCountText As String

        ' Add new property for storing the settings file name
        Public ReadOnly Property SettingsFileName As String
            Get
                SettingsFileName = ReportName & " Trend Settings.xml"
            End Get
        End Property

        Public Property TrendDataList As ObservableCollection(Of TrendData)
            Get
                Return _trendDataList
            End Get
            Set(value As ObservableCollection(Of TrendData))
                _trendDataList = value
                OnPropertyChanged("TrendDataList")
            End Set
        End Property

        Public Property IsAllSelected As Boolean
            Get
                Return _isAllSelected
            End Get
            Set(value As Boolean)
                _isAllSelected = value
                OnPropertyChanged("IsAllSelected")
                If _allowIsAllToggle Then ToggleAllSelection(value)
            End Set
        End Property

        Public Property IsAnyItemSelected As Boolean
            Get
                Return _isAnyItemSelected
            End Get
            Set(value As Boolean)
                _isAnyItemSelected = value
                OnPropertyChanged("IsAnyItemSelected")
            End Set
        End Property

        Public Property OpenFolderCommand As RelayCommand
            Get
                Return _openFolderCommand
            End Get
            Set(value As RelayCommand)
                _openFolderCommand = value
                OnPropertyChanged("OpenFolderCommand")
            End Set
        End Property

        Public Property ReportName As String
            Get
                Return _reportName
            End Get
            Set(value As String)
                _reportName = value
                OnPropertyChanged("ReportName")
            End Set
        End Property

        Public Property Period As String
            Get
                Return _period
            End Get
            Set(value As String)
                _period = value
                OnPropertyChanged("Period")
            End Set
        End Property

        Public Property HideUnselected As Boolean
            Get
                Return _hideUnselected
            End Get
            Set(value As Boolean)
                _hideUnselected = value
                OnPropertyChanged("HideUnselected")
            End Set
        End Property

        Public Property ShowStatusDateColumns As Boolean
            Get
                Return _showStatusDateColumns
            End Get
            Set(value As Boolean)
                _showStatusDateColumns = value
                OnPropertyChanged("ShowStatusDateColumns")
            End Set
        End Property

        Public Property HiddenItemCountText As String
            Get
                Return _hiddenItemCountText
            End Get
            Set(value As String)
                _hiddenItemCountText = value
                OnPropertyChanged("HiddenItemCountText")
            End Set
        End Property

        Public Property UserCalendarMonthly As List(Of CalendarMgmtViewModel.CalendarDataMonthly)
        Public Property UserCalendarWeekly As List(Of CalendarMgmtViewModel.CalendarDataWeekly)

        ''' <summary>
        ''' calendar must be the weekly calendar list when isWeekly is True and the monthly list
        ''' otherwise, because it is assigned without a check to the matching property. ReportName
        ''' doubles as the folder name under the trend root and is compared with "CEI" and
        ''' "MajorEventSummary" when files are read.
        ''' </summary>
        Public Sub New(viewWindow As View.TrendDataView,
                       calendar As Object,
                       reportName As String,
                       statusDate As Date,
                       isWeekly As Boolean)

            Me.ViewWindow = viewWindow
            If isWeekly Then
                UserCalendarMonthly = Nothing
                UserCalendarWeekly = calendar
            Else
                UserCalendarMonthly = calendar
                UserCalendarWeekly = Nothing
            End If

            Me.ReportName = reportName
            Me.IsWeekly = isWeekly
            Me.TrendDataList = New ObservableCollection(Of TrendData)

            ' Only CEI snapshots carry prior and current status dates, so those columns are shown
            ' only for that report.
            Me.ShowStatusDateColumns = Me.ReportName = "CEI"

            ''''' Get status date
            Dim calSettings As New CalendarMgmtViewModel.CalendarSettings
            If isWeekly Then
                calSettings.CalendarWeekly = UserCalendarWeekly
                Me.Period = calSettings.GetWeeklyDataFromDate(statusDate)?.ReportPeriod
            Else
                calSettings.CalendarMonthly = UserCalendarMonthly
                Me.Period = calSettings.GetMonthlyDataFromDate(statusDate)?.ReportPeriod
            End If

            ' This fallback text is not numeric once "-W" is removed, so LoadTrendFiles skips the
            ' period cutoff when the status date is not in the calendar.
            If String.IsNullOrWhiteSpace(Me.Period) Then Me.Period = "Status Date not found in the provided calendar."

            Me.OpenFolderCommand = New RelayCommand(Sub() OpenTrendDataFolder())
            ' Folder used by the Open Folder command. In weekly mode it points at the Weekly
            ' subfolder and is created up front so the command can find it.
            Me._trendDataLocation = TrendDataRootFolder
            Me._trendDataLocation = Path.Combine(_trendDataLocation, Me.ReportName)
            If isWeekly Then Me._trendDataLocation = Path.Combine(_trendDataLocation, "Weekly")
            If Not Directory.Exists(Me._trendDataLocation) Then Directory.CreateDirectory(Me._trendDataLocation)
            AddHandlers()
            LoadTrendFiles()

        End Sub

        Private Sub AddHandlers()
            AddHandler Me.ViewWindow.Closing, _viewClosingHandler
        End Sub

        ''' <summary>
        ''' Only DataMember properties reach the file. Enabled, Visible and the ViewModel
        ''' back-reference are ignored, so the period cutoff is worked out again on every load.
        ''' </summary>
        Private Sub OnViewWindowClosing()
            ' Save the TrendDataList to the persistent settings object
            Dim persistentSettings As New TrendDataSettings()
            persistentSettings.TrendDataList = _trendDataList.ToList()
            Dim saveFile = New FileInfo(Path.Combine(TrendDataRootFolder, SettingsFileName))
            persistentSettings.Save(saveFile)
            RemoveHandlers()
        End Sub

        Private Sub RemoveHandlers()
            RemoveHandler Me.ViewWindow.Closing, _viewClosingHandler
        End Sub

        Private Sub LoadTrendFiles()
            ' Load filenames from xml file in report folder.
            ' Check if Selected is assigned in that file, if not use file settings.
            Dim userSettings As New TrendDataSettings
            ' The same per-report settings file that OnViewWindowClosing writes. Read may return
            ' Nothing, which the overlay step below checks for.
            Dim settingsFile = New FileInfo(Path.Combine(TrendDataRootFolder, SettingsFileName))
            userSettings = userSettings.Read(settingsFile)

            'get Trend data files depending on MonthOnly or MonthWeek report
            'populate the TrendDataList.
            If IsWeekly Then
                ' Weekly mode loads the weekly snapshots and also the monthly ones, so both kinds
                ' appear in one list.
                LoadTrendFilesFromPath(Path.Combine(TrendDataRootFolder, ReportName, "Weekly"), True)
                LoadTrendFilesFromPath(Path.Combine(TrendDataRootFolder, ReportName), False)
            Else
                LoadTrendFilesFromPath(Path.Combine(TrendDataRootFolder, ReportName), False)
            End If

            ' Sort the TrendDataList by SortKey in descending order
            Dim collectionView As ICollectionView = CollectionViewSource.GetDefaultView(TrendDataList)
            If collectionView IsNot Nothing Then
                ' Sorting is applied to the default collection view only; the collection keeps its
                ' insertion order of weekly rows, then monthly rows.
                collectionView.SortDescriptions.Clear()
                collectionView.SortDescriptions.Add(New SortDescription("SortKey", ListSortDirection.Descending))
            End If


            ' Load Selected values from persisted settings
            If userSettings IsNot Nothing AndAlso userSettings.TrendDataList IsNot Nothing Then
                ' A persisted choice overrides the Selected value read from the snapshot file,
                ' matched on the Period text. If several persisted entries share a period, the
                ' last one wins, and rows without a match keep the file's value.
                For Each trendItem In TrendDataList
                    For Each persistedData In userSettings.TrendDataList
                        If persistedData.Period = trendItem.Period Then
                            trendItem.Selected = persistedData.Selected
                        End If
                    Next
                Next
            End If

            ' Check each viewmodel item to look for trendData with period values greater than or equal to REPORTPERIOD (status Date).
            ' If found, set those as excluded.
            If IsNumeric(Me.Period.Replace("-W", "")) Then
                ' Periods are compared by SortKey so weekly and monthly periods share one scale.
                Dim reportPeriodLong As Long = (New TrendData With {.Period = Me.Period}).SortKey
                ' Example: status period 202203-W2 has key 20220302, so week 202203-W2 and month
                ' 202203 (key 20220399) are disabled while 202203-W1 (20220301) stays available.
                ' With status period 202203 (20220399), every week of March stays available but
                ' month 202203 is disabled.
                For Each tdvm In TrendDataList
                    Dim trendPeriodLong As Long = tdvm.SortKey
                    If trendPeriodLong >= reportPeriodLong Then
                        tdvm.Selected = False
                        tdvm.Enabled = False
                    End If
                Next
            End If

            ' Also sets _allowIsAllToggle to True when the list is empty and no Selected setter
            ' has run yet.
            SetIsAllSelected()
        End Sub

        ''' <summary>
        ''' Adds one row for each top-level .xml file whose name matches the weekly or monthly
        ''' pattern. A missing folder is created and yields no rows.
        ''' </summary>
        Private Sub LoadTrendFilesFromPath(ByVal folderPath As String, isWeeklyData As Boolean)

            If Not Directory.Exists(folderPath) Then
                Directory.CreateDirectory(folderPath)
                Return 'nothing more to do
            End If

            ' Only the top level is scanned, so files in the Weekly subfolder are not seen by the
            ' monthly pass, and week-style names fail the monthly pattern.
            Dim trendFiles As String() = Directory.GetFiles(folderPath, "*.xml")
            Dim trendFilePattern As Regex
            If isWeeklyData Then
                trendFilePattern = New Regex("^\d{6}-W\d+\.xml$") ' Matches 202201-W1.xml
            Else
                trendFilePattern = New Regex("^\d{6}\.xml$") ' Matches 202201.xml
            End If

            For Each trendFile As String In trendFiles
                Dim trendFileName As String = Path.GetFileName(trendFile)
                If trendFilePattern.IsMatch(trendFileName) Then
                    Dim filePeriod As String = Path.GetFileNameWithoutExtension(trendFileName)
                    Dim priorStatusDate As Date? = Nothing 'default to nothing
                    Dim currentStatusDate As Date? = Nothing 'default to nothing
                    ' For reports other than CEI and MajorEventSummary no file is read, so the row
                    ' starts selected with no status dates.
                    Dim isSelected As Boolean = True 'default to true
                    If ReportName = "CEI" Then
                        Dim ceiData = New CeiTrendData(trendFileName)
                        ceiData = ceiData.Read(New FileInfo(trendFile))
                        priorStatusDate = ceiData?.PriorStatusDate
                        currentStatusDate = ceiData?.CurrentStatusDate
                        isSelected = ceiData?.Selected
                    ElseIf ReportName = "MajorEventSummary" Then
                        Dim majorEventData = New MajorEventSummaryData
                        majorEventData = majorEventData.Read(New FileInfo(trendFile))
                        isSelected = majorEventData?.Selected
                    End If
                    ' The initializer sets ViewModel before Selected, so the Selected setter
                    ' already refreshes the view model's flags while this row is not yet in the
                    ' list.
                    TrendDataList.Add(New TrendData With {
                                        .ViewModel = Me,
                                        .Enabled = True,
                                        .FullFileName = trendFile,
                                        .Selected = isSelected,
                                        .Period = filePeriod,
                                        .ModifiedDate = File.GetLastWriteTime(trendFile),
                                        .PriorStatusDate = priorStatusDate,
                                        .CurrentStatusDate = currentStatusDate
                                     })
                End If
            Next

        End Sub

        ''' <summary>
        ''' Opens Explorer on the report folder (its Weekly subfolder in weekly mode). If the folder
        ''' has gone since construction, a message box tells the user instead.
        ''' </summary>
        Private Sub OpenTrendDataFolder()
            If Directory.Exists(_trendDataLocation) Then
                Process.Start("explorer.exe", _trendDataLocation)
            Else
                Message.ShowMessage(New ShowMessageBoxArgs(
                                    "The trend data folder could not be found. " &
                                    "It may have been renamed or deleted. " &
                                    "Please try closing and reopening this form.",
                                    "Trend Data Management",
                                    System.Windows.Forms.MessageBoxButtons.OK,
                                    System.Windows.Forms.MessageBoxIcon.Hand), Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Disabled rows count as well, but the period cutoff has already cleared their selection.
        ''' </summary>
        Public Sub SetIsAnySelected()

            'No items loaded
            If TrendDataList Is Nothing OrElse TrendDataList.Count = 0 Then
                Me.IsAnyItemSelected = False
                Return
            End If

            ' Returns True if at least one row, enabled or not, is selected.
            Me.IsAnyItemSelected = Me.TrendDataList.Any(Function(t) t.Selected)
        End Sub

        ''' <summary>
        ''' Clearing the flag stops the IsAllSelected setter from pushing the computed value back
        ''' onto every row. The result is True when no enabled row is unselected, which includes an
        ''' empty list or one where every row is disabled.
        ''' </summary>
        Public Sub SetIsAllSelected()

            'to avoid infinite loop due to ToggleAllSelection
            _allowIsAllToggle = False
            Me.IsAllSelected = Not Me.TrendDataList.Any(Function(t) t.Enabled AndAlso Not t.Selected)
            _allowIsAllToggle = True

        End Sub

        ''' <summary>
        ''' Each item.Selected assignment runs SetIsAllSelected again, which holds the flag False
        ''' while it updates IsAllSelected, so the loop does not recurse. Disabled rows keep their
        ''' state.
        ''' </summary>
        Private Sub ToggleAllSelection(isChecked As Boolean)

            For Each item In Me.TrendDataList.Where(Function(t) t.Enabled)
                item.Selected = isChecked
            Next

        End Sub

        Public Sub UpdateHiddenItemCountText()
            ' Counts every unselected row, including rows disabled by the period cutoff.
            HiddenItemCountText = Me.TrendDataList.Where(Function(t) Not t.Selected).Count.ToString & " items hidden."
        End Sub

    End Class

    ''' <summary>
    ''' Persisted list of rows for one report. TrendDataViewModel writes it when the window closes
    ''' and reads it back through SettingsBase's Read to restore choices.
    ''' </summary>
    <DataContract(Name:="TrendDataSettings")>
    Public Class TrendDataSettings
        Inherits SettingsBase

        <DataMember(Name:="TrendDataList", Order:=1)>
        Public Property TrendDataList As List(Of TrendData)

        ''' <summary>
        ''' Makes sure reportPeriod is present and selected. It starts a new list when the list is
        ''' empty, appends an entry when the period is missing, and otherwise marks every entry with
        ''' that period selected. In that last case the existing FullFileName is left as it was.
        ''' </summary>
        Public Sub SetPeriodSelectionDefault(reportPeriod As String,
                                             trendFullFileName As String)
            If Me.TrendDataList Is Nothing OrElse
               Me.TrendDataList.Count = 0 Then
                Me.TrendDataList = New List(Of TrendData) From {
                                        New TrendData With {
                                            .Period = reportPeriod,
                                            .Selected = True,
                                            .FullFileName = trendFullFileName
                                        }
                                    }
            ElseIf Not Me.TrendDataList.Any(Function(td) td.Period = reportPeriod) Then
                Me.TrendDataList.Add(New TrendData With {
                                        .Period = reportPeriod,
                                        .Selected = True,
                                        .FullFileName = trendFullFileName
                                    })
            Else
                For Each td In Me.TrendDataList
                    If td.Period = reportPeriod Then
                        td.Selected = True
                    End If
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One snapshot row: a file, its period and its selection. Only the DataMember properties are
    ''' persisted.
    ''' </summary>
    <DataContract(Name:="TrendData")>
    Public Class TrendData
        Inherits ObservableObject

        Private _selected As Boolean

        <IgnoreDataMember>
        Public Property ViewModel As TrendDataViewModel

        <DataMember(Name:="Selected", Order:=1)>
        Public Property Selected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                _selected = value
                ' Visible always mirrors Selected, so a row the user deselects becomes a hidden
                ' item.
                Me.Visible = value

                ' Rows read back from settings or created by SetPeriodSelectionDefault have no
                ' view model, so the setter only raises change notifications for them.
                If Not Me.ViewModel Is Nothing Then
                    Me.ViewModel.SetIsAllSelected()
                    Me.ViewModel.SetIsAnySelected()
                    Me.ViewModel.UpdateHiddenItemCountText()
                End If

                OnPropertyChanged("Selected")
                OnPropertyChanged("Visible")
            End Set
        End Property

        <DataMember(Name:="FullFileName", Order:=2)>
        Public Property FullFileName As String
        <DataMember(Name:="Period", Order:=3)>
        Public Property Period As String
        <DataMember(Name:="ModifiedDate", Order:=4)>
        Public Property ModifiedDate As Date

        <DataMember(Name:="CurrentStatusDate", Order:=5)>
        Public Property CurrentStatusDate As Date?
        <DataMember(Name:="PriorStatusDate", Order:=6)>
        Public Property PriorStatusDate As Date?

        <IgnoreDataMember>
        Public Property Enabled As Boolean
        <IgnoreDataMember>
        Public Property Visible As Boolean

        ''' <summary>
        ''' Maps a period to a number that orders weeks and months together. Week digits follow the
        ''' YYYYMM, and a month gets 99 so it sorts after all of its own weeks. An empty or
        ''' non-numeric period gives 0.
        ''' </summary>
        <IgnoreDataMember>
        Public ReadOnly Property SortKey As Long
            Get
                If String.IsNullOrEmpty(Me.Period) OrElse Not IsNumeric(Me.Period.Replace("-W", "")) Then
                    Return 0 'invalid value gets 0
                End If
                If Me.Period.Contains("-W") Then
                    ' Length 9 means a single-digit week, and the inserted 0 pads it: 202203-W2
                    ' becomes 20220302, while 202203-W12 becomes 20220312.
                    If Me.Period.Length = 9 Then
                        ' The string result is converted implicitly to Long by the property's
                        ' return type.
                        Return Me.Period.Replace("-W", "0")
                    Else
                        Return Me.Period.Replace("-W", "")
                    End If
                Else
                    ' Example: 202203 becomes 20220399, above every week of March and below
                    ' 202204-W1 (20220401).
                    Return Me.Period & "99" 'Append "99" for monthly data
                End If
            End Get
        End Property

    End Class

End Namespace
