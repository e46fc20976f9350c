' Runs a two-list dialog where the user picks which task fields become custom export columns for
' one or more inspection checks, and stores that choice per check in an XML settings file. The
' constructor must call LoadSettings, then InitializeCollections, then AddHandlers. Loading
' assigns each check's saved columns, initializing fills the left list from the schedule and moves
' the shared saved columns to the right, and only then are the collections and the window's
' Closing event hooked. Commands move fields between the lists or reorder the right list by
' CustomSortID, and closing the window writes the right list back for every check.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.WPF

Namespace MVVM.ViewModel
Public Class InspectCustColViewModel
    Inherits ObservableObject

    Private Property ViewWindow As InspectCustColView

    Private _leftCustomCols As ObservableCollection(Of ProjFieldData)
    Private _leftSelectedCustomCols As ObservableCollection(Of ProjFieldData)
    Private _rightCustomCols As ObservableCollection(Of ProjFieldData)
    Private _rightSelectedCustomCols As ObservableCollection(Of ProjFieldData)
    Private _searchText As String
    Private _title As String = "Inspect Schedule: Custom Export Columns"

    Private _settings As CheckCustColSettings
    ''' <summary>
    ''' Kept in a field so RemoveHandler receives the same delegate instance that AddHandler
    ''' attached; writing a second lambda at removal time would not detach this one.
    ''' </summary>
    Private _viewClosingHandler As CancelEventHandler = Sub(sender, e) ViewWindowClosingCleanup()
    Private _projectApp As MSProject.Application

    ''' <summary>
    ''' Resolves the host Project application on first read and caches it; the setter lets a caller
    ''' replace the cached instance.
    ''' </summary>
    Private Property ProjectApp As MSProject.Application
        Get
            If _projectApp Is Nothing Then
                _projectApp = CType(AddinModule.CurrentInstance.HostApplication, MSProject.Application)
            End If
            Return _projectApp
        End Get
        Set(ByVal value As MSProject.Application)
            _projectApp = value
        End Set
    End Property

    Private Shared ReadOnly Property SettingsFilePath As String
        Get
            Return Path.Combine(Common.AppDataBasePath, AddinModule.CurrentInstance.CurrentProfileName)
        End Get
    End Property

    Private Shared ReadOnly Property SettingsFileName As String
        Get
            Return "8.xml"
        End Get
    End Property

    ''' <summary>
    ''' Built anew on each read from the current profile name, so a different active profile gives a
    ''' different file.
    ''' </summary>
    Public Shared ReadOnly Property SettingsFile As FileInfo
        Get
            Return New FileInfo(Path.Combine(SettingsFilePath, SettingsFileName))
        End Get
    End Property

    ''' <summary>
    ''' The selected checks; on save every one of them receives the same right-list columns.
    ''' </summary>
    Public Property Checks As List(Of InspectScheduleViewModel.InspectCheckData)

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(ByVal value As String)
            ' VB string inequality treats Nothing and "" as equal, so switching between them
            ' raises no notification and no refresh.
            If _searchText <> value Then
                _searchText = value
                OnPropertyChanged("SearchText")
                ' Re-runs FilterAvailableFields over the left view so it reflects the new text.
                CustColViewLeft.Refresh()
            End If
        End Set
    End Property

    Public Property MoveItemUpCommand As RelayCommand
    Public Property MoveItemDownCommand As RelayCommand
    Public Property MoveButtonCommand As RelayCommand

    Public ReadOnly Property CustColViewLeft As ICollectionView
        Get
            ' GetDefaultView hands back the same view for the same collection instance, so the
            ' sort and filter set in the constructor persist; assigning a new LeftCustomCols
            ' yields a view without them.
            Return CollectionViewSource.GetDefaultView(LeftCustomCols)
        End Get
    End Property

    Public ReadOnly Property CustColViewRight As ICollectionView
        Get
            Return CollectionViewSource.GetDefaultView(RightCustomCols)
        End Get
    End Property

    Public Property LeftCustomCols As ObservableCollection(Of ProjFieldData)
        Get
            Return _leftCustomCols
        End Get
        Set(ByVal value As ObservableCollection(Of ProjFieldData))
            _leftCustomCols = value
            OnPropertyChanged("LeftCustomCols")
        End Set
    End Property

    Public Property LeftSelectedCustomCols As ObservableCollection(Of ProjFieldData)
        Get
            Return _leftSelectedCustomCols
        End Get
        Set(ByVal value As ObservableCollection(Of ProjFieldData))
            _leftSelectedCustomCols = value
            OnPropertyChanged("LeftSelectedCustomCols")
        End Set
    End Property

    Public Property RightCustomCols As ObservableCollection(Of ProjFieldData)
        Get
            Return _rightCustomCols
        End Get
        Set(ByVal value As ObservableCollection(Of ProjFieldData))
            _rightCustomCols = value
            OnPropertyChanged("RightCustomCols")
        End Set
    End Property

    Public Property RightSelectedCustomCols As ObservableCollection(Of ProjFieldData)
        Get
            Return _rightSelectedCustomCols
        End Get
        Set(ByVal value As ObservableCollection(Of ProjFieldData))
            _rightSelectedCustomCols = value
            OnPropertyChanged("RightSelectedCustomCols")
        End Set
    End Property

    Public Sub New(viewWindow As InspectCustColView, applicableChecks As List(Of InspectScheduleViewModel.InspectCheckData))
        Me.ViewWindow = viewWindow
        Checks = applicableChecks
        ' Must come before InitializeCollections, which reads the CustomColumns that loading
        ' assigns to each check.
        LoadSettings()
        InitializeCollections()
        ' Runs after InitializeCollections because that step creates, and may replace, the
        ' collections being hooked here.
        AddHandlers()

        MoveButtonCommand = New RelayCommand(AddressOf MoveCustomCols)
        MoveItemUpCommand = New RelayCommand(Sub(parameter)
                                                 MoveCustColItemsUp()
                                             End Sub)

        MoveItemDownCommand = New RelayCommand(Sub(parameter)
                                                   MoveCustColItemsDown()
                                               End Sub)

        'Sorting
        With CustColViewLeft
            ' Clearing first leaves exactly one sort description on the shared default view.
            .SortDescriptions.Clear()

            .SortDescriptions.Add(New SortDescription("SortID", ListSortDirection.Ascending))

            ' Only the left list is filtered by SearchText; the right list always shows every
            ' chosen column.
            .Filter = AddressOf FilterAvailableFields
        End With

        With CustColViewRight
            .SortDescriptions.Clear()

            .SortDescriptions.Add(New SortDescription("CustomSortID", ListSortDirection.Ascending))
        End With
    End Sub

    Private Sub ViewWindowClosingCleanup()
        ' Detaching before saving means this cleanup and its save run once per window.
        RemoveHandler ViewWindow.Closing, _viewClosingHandler
        SaveSettings()
    End Sub

    Private Sub AddHandlers()
        AddHandler ViewWindow.Closing, _viewClosingHandler
        ' Re-raising the property name on content changes lets bindings that depend on the whole
        ' collection, such as counts, re-evaluate.
        AddHandler LeftCustomCols.CollectionChanged, New NotifyCollectionChangedEventHandler(AddressOf OnLeftCustomColsChanged)
        AddHandler RightCustomCols.CollectionChanged, New NotifyCollectionChangedEventHandler(AddressOf OnRightCustomColsChanged)
    End Sub

    ''' <summary>
    ''' Declared without parameters; VB's relaxed delegates let it serve as the CollectionChanged
    ''' handler.
    ''' </summary>
    Private Sub OnLeftCustomColsChanged()
        OnPropertyChanged("LeftCustomCols")
    End Sub

    Private Sub OnRightCustomColsChanged()
        OnPropertyChanged("RightCustomCols")
    End Sub

    Private Sub InitializeCollections()
        LeftCustomCols = New ObservableCollection(Of ProjFieldData)
        LeftSelectedCustomCols = New ObservableCollection(Of ProjFieldData)
        RightCustomCols = New ObservableCollection(Of ProjFieldData)
        RightSelectedCustomCols = New ObservableCollection(Of ProjFieldData)

        'get custom columns from schedule and add to observable collection
        GetCustomColumnsFromSchedule()

        Dim match As Boolean = True

        ' Checks must hold at least one entry; First throws on an empty list. The first check
        ' serves as the reference the others are compared against.
        Dim ref As InspectScheduleViewModel.InspectCheckData = Checks.First

        ' The null-conditional gives Nothing when the reference check has no CustomColumns, in
        ' which case the right list stays empty and every schedule field stays on the left.
        Dim refCols As List(Of Long) = ref.CustomColumns?.Select(Function(fld) fld.FieldID).ToList

        If refCols IsNot Nothing Then
            For Each otherCheck As InspectScheduleViewModel.InspectCheckData In Checks.Where(Function(chk) chk.UniqueID <> ref.UniqueID)
                Dim otherCols As List(Of Long) = otherCheck.CustomColumns.Select(Function(fld) fld.FieldID).ToList

                ' Compares field IDs as sets in both directions, ignoring order: IDs {1,2} and
                ' {2,1} match, while {1,2} and {1} differ because 2 is left over.
                If refCols.Except(otherCols).Any OrElse otherCols.Except(refCols).Any Then
                    match = False
                    Exit For
                End If
            Next

            If match = False Then
                Dim msg As String = "The checks you selected do not all have the same set of " _
                    & "'Included' custom columns. If you continue, you will overwrite " _
                    & "any previous custom column selections for all selected checks." & vbCrLf _
                    & vbCrLf & "Do you want to continue?"

                Dim args As New ShowMessageBoxArgs(msg, _title, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

                Message.ShowMessage(args, Nothing)

                If args.Result = DialogResult.No Then
                    ' This closes the window before AddHandlers has attached the Closing handler,
                    ' so no settings are saved on this path.
                    Me.Close()
                Else
                    ' On Yes the right list starts empty and all schedule fields stay on the left;
                    ' the Exit Sub below skips copying the reference columns.
                    RightCustomCols = New ObservableCollection(Of ProjFieldData)
                End If

                Exit Sub
            End If

            ' Adding in CustomSortID order keeps the saved column order. Remove matches by
            ' ProjFieldData equality; if no equal left item exists, the left list keeps its entry.
            For Each customCol In ref.CustomColumns.OrderBy(Function(col) col.CustomSortID)
                RightCustomCols.Add(customCol)
                LeftCustomCols.Remove(customCol)
            Next
        End If
    End Sub

    Private Sub GetCustomColumnsFromSchedule()
        Dim tCols As New List(Of ProjFieldData)

        ' Anchored at the start, so only field names beginning with pjTask are collected.
        Dim regex_t As New Regex("^pjTask")

        Dim dict As New Dictionary(Of Regex, List(Of ProjFieldData)) From {
          {regex_t, tCols}
        }

        ' tCols is filled only through the dictionary given to ProjFieldDataList; its contents are
        ' copied into the left list afterwards.
        Dim fieldList As New ProjFieldDataList(ProjectApp, dict)

        fieldList.GetDisplayNames()

        For Each Col In tCols
            LeftCustomCols.Add(Col)
        Next
    End Sub

    Private Sub Close()
        ViewWindow.Close()
    End Sub

    ''' <summary>
    ''' Items that are not ProjFieldData are hidden. A blank search shows everything; otherwise it
    ''' is a case-insensitive substring test, so "text" matches a display name "Text1".
    ''' </summary>
    Private Function FilterAvailableFields(item As Object) As Boolean
        Dim availField As ProjFieldData = TryCast(item, ProjFieldData)

        If availField Is Nothing Then
            Return False

        Else
            If String.IsNullOrWhiteSpace(SearchText) Then
                Return True

            Else
                Return availField.FieldDisplayName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0

            End If
        End If
    End Function

    ''' <summary>
    ''' Moves each run of selected right-list items up by one position by exchanging CustomSortIDs
    ''' with the unselected item just above the run, then refreshes the view.
    ''' </summary>
    Private Sub MoveCustColItemsUp()
        Dim list = RightCustomCols.OrderBy(Function(t) t.CustomSortID).ToList
        Dim selectedList = RightSelectedCustomCols.OrderBy(Function(t) t.CustomSortID).ToList
        Dim rightView As Object = CustColViewRight

        ' Positions of the selected items within the list sorted by CustomSortID.
        Dim selectedIndices = list _
            .Select(Function(item, idx) New With {.item = item, .Index = idx}) _
            .Where(Function(x) selectedList.Contains(x.item)) _
            .Select(Function(x) x.Index) _
            .ToList

        If selectedIndices.Any Then
            Dim blocks As New List(Of List(Of Int32))
            Dim currentBlock As New List(Of Int32)

            ' Groups consecutive indices into runs, e.g. selected indices 1, 2, 4 become blocks
            ' [1,2] and [4].
            For i As Int32 = 0 To selectedIndices.Count - 1
                If i = 0 OrElse selectedIndices(i) = selectedIndices(i - 1) + 1 Then
                    currentBlock.Add(selectedIndices(i))
                Else
                    ' A copy is stored because currentBlock is cleared and reused for the next
                    ' run.
                    blocks.Add(New List(Of Int32)(currentBlock))
                    currentBlock.Clear()
                    currentBlock.Add(selectedIndices(i))
                End If
            Next

            If currentBlock.Any Then
                blocks.Add(currentBlock)
            End If

            ' Working copy of the sort IDs, so every block reads the values pending from earlier
            ' blocks before anything is written to the items.
            Dim newSortIDs As New Dictionary(Of ProjFieldData, Long)

            For i As Int32 = 0 To list.Count - 1
                newSortIDs(list(i)) = list(i).CustomSortID
            Next

            For Each block In blocks
                Dim firstInBlock As Int32 = block.First

                ' A block already at the top stays where it is.
                If firstInBlock <> 0 AndAlso Not selectedList.Contains(list(firstInBlock - 1)) Then
                    Dim currentFirst As ProjFieldData = list(firstInBlock - 1)

                    ' With IDs A1 B2 C3 D4 and C, D selected, B takes D's 4 while C and D drop to
                    ' 2 and 3, giving A C D B. A clean swap needs neighbouring IDs that differ by
                    ' 1.
                    newSortIDs(currentFirst) = newSortIDs(list(block.Last))

                    For Each index In block
                        newSortIDs(list(index)) -= 1
                    Next
                End If
            Next

            For Each pair In newSortIDs
                pair.Key.CustomSortID = pair.Value
            Next

            ' Refreshing re-applies the CustomSortID sort so the changed IDs appear as a new
            ' order.
            rightView.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveCustColItemsUp: each selected run moves down one place by exchanging IDs with
    ''' the unselected item just below it.
    ''' </summary>
    Private Sub MoveCustColItemsDown()
        Dim list = RightCustomCols.OrderBy(Function(t) t.CustomSortID).ToList
        Dim selectedList = RightSelectedCustomCols.OrderBy(Function(t) t.CustomSortID).ToList
        Dim rightView As Object = CustColViewRight

        Dim selectedIndices = list _
            .Select(Function(item, idx) New With {.item = item, .Index = idx}) _
            .Where(Function(x) selectedList.Contains(x.item)) _
            .Select(Function(x) x.Index) _
            .ToList

        If selectedIndices.Any Then
            Dim blocks As New List(Of List(Of Int32))
            Dim currentBlock As New List(Of Int32)

            For i As Int32 = 0 To selectedIndices.Count - 1
                If i = 0 OrElse selectedIndices(i) = selectedIndices(i - 1) + 1 Then
                    currentBlock.Add(selectedIndices(i))
                Else
                    blocks.Add(New List(Of Int32)(currentBlock))
                    currentBlock.Clear()
                    currentBlock.Add(selectedIndices(i))
                End If
            Next

            If currentBlock.Any Then blocks.Add(currentBlock)

            Dim newSortIDs As New Dictionary(Of ProjFieldData, Long)
            For i As Int32 = 0 To list.Count - 1
                newSortIDs(list(i)) = list(i).CustomSortID
            Next

            ' Walks the blocks from bottom to top, so each block reads IDs that have not yet been
            ' changed by a block above it.
            For i As Int32 = blocks.Count - 1 To 0 Step -1
                Dim block = blocks(i)
                Dim lastInBlock As Int32 = block.Last

                ' A block already at the bottom stays where it is.
                If lastInBlock < list.Count - 1 AndAlso Not selectedList.Contains(list(lastInBlock + 1)) Then
                    Dim currentFirst As ProjFieldData = list(lastInBlock + 1)

                    ' With IDs A1 B2 C3 D4 and A, B selected, C takes A's 1 while A and B rise to
                    ' 2 and 3, giving C A B D.
                    newSortIDs(currentFirst) = newSortIDs(list(block.First))

                    For Each index In block
                        newSortIDs(list(index)) += 1
                    Next
                End If
            Next

            For Each pair In newSortIDs
                pair.Key.CustomSortID = pair.Value
            Next

            rightView.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Expects a four-item array with no Nothing entries: two collections, the current selection,
    ''' and a MoveButtonDirection. Any other shape, or a failed cast, returns without changes.
    ''' </summary>
    Private Sub MoveCustomCols(parameter As Object)
        Dim boxItems As Object() = TryCast(parameter, Object())

        If boxItems IsNot Nothing AndAlso boxItems.Count = 4 AndAlso Not boxItems.Any(Function(t) t Is Nothing) Then
            Dim fromLeft As ObservableCollection(Of ProjFieldData)
            Dim fromRight As ObservableCollection(Of ProjFieldData)
            Dim leftSelectedColumns As ObservableCollection(Of ProjFieldData)
            Dim direction As MoveButtonDirection

            Try

                fromLeft = CType(boxItems(0), ObservableCollection(Of ProjFieldData))
                fromRight = CType(boxItems(1), ObservableCollection(Of ProjFieldData))
                leftSelectedColumns = CType(boxItems(2), ObservableCollection(Of ProjFieldData))
                direction = CType(boxItems(3), MoveButtonDirection)

            Catch ex As InvalidCastException
                Exit Sub

            End Try

            ' Copying the items first means that removing them from their source collection never
            ' alters the sequence being enumerated.
            Dim toMove As New List(Of ProjFieldData)

            Dim fromWhere As ObservableCollection(Of ProjFieldData)
            Dim toWhere As ObservableCollection(Of ProjFieldData)

            ' Item 2 supplies the selection for both single-item directions. OneRight and AllRight
            ' add to item 1 and remove from item 0; OneLeft and AllLeft do the reverse.
            Select Case direction
                Case MoveButtonDirection.OneRight
                    toMove.AddRange(leftSelectedColumns)
                    fromWhere = fromRight
                    toWhere = fromLeft

                Case MoveButtonDirection.OneLeft
                    toMove.AddRange(leftSelectedColumns)
                    fromWhere = fromLeft
                    toWhere = fromRight

                Case MoveButtonDirection.AllRight
                    toMove.AddRange(fromLeft)
                    fromWhere = fromRight
                    toWhere = fromLeft

                Case MoveButtonDirection.AllLeft
                    toMove.AddRange(fromRight)
                    fromWhere = fromLeft
                    toWhere = fromRight

                Case Else
                    Exit Sub

            End Select

            ' Items are added before they are removed, and they keep their existing CustomSortID.
            For Each field In toMove
                fromWhere.Add(field)
            Next

            For Each field In toMove
                toWhere.Remove(field)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the current right list for every selected check into the settings dictionary and
    ''' saves it. Entries for checks not in Checks are kept.
    ''' </summary>
    Private Sub SaveSettings()
        'Creates and writes an XML file in the folder "%APPDATA%/ScheduleAssistant/<userProfile>/8.xml" 
        If _settings Is Nothing OrElse _settings.AllCheckCustCols Is Nothing Then
            _settings = New CheckCustColSettings
            _settings.AllCheckCustCols = New Dictionary(Of Long, List(Of ProjFieldData))
        End If

        For Each chk In Checks
            If _settings.AllCheckCustCols.ContainsKey(chk.UniqueID) Then
                ' ToList gives each check its own list, though all of the lists hold the same item
                ' objects.
                _settings.AllCheckCustCols(chk.UniqueID) = RightCustomCols.ToList
            Else
                _settings.AllCheckCustCols.Add(chk.UniqueID, RightCustomCols.ToList)
            End If
        Next

        Try
            ' A failed save is reported to the user and not rethrown, so the window still closes.
            _settings.Save(SettingsFile)

        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"The {_title} utility was not able to save your " _
                    & "settings. Your export's custom columns may not reflect your " _
                    & "latest changes.", _title, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns each selected check its saved columns from the profile's settings file.
    ''' </summary>
    Private Sub LoadSettings()
        'Checks for the existence the XML file in the folder "%APPDATA%/ScheduleAssistant/<userProfile>/8.xml" 

        'If file does not exist, define settings as nothing.
        If Not File.Exists(SettingsFile.FullName) Then
            ' Without a file, the checks' CustomColumns are left as they were.
            _settings = Nothing
            Exit Sub
        End If

        'If file does exist, create new settings instance and read from file.
        _settings = New CheckCustColSettings

        Try
            ' Read is called on an instance, and its result replaces that instance. If Read
            ' throws, _settings stays the empty instance, and SaveSettings later treats it as
            ' having no settings.
            _settings = CType(_settings.Read(SettingsFile), CheckCustColSettings)

        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"The {_title} utility was not able to load your " _
                    & "previously saved settings. Your previous custom column selection may " _
                    & "not load correctly.", _title, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
            Exit Sub
        End Try

        'Get Custom Columns from settings and set to each check object if the check exists in Settings.
        For Each chk In Checks
            ' Each check gets its saved list, or an empty one if it has no entry, so none is left
            ' without a list once the file has been read.
            If _settings.AllCheckCustCols.ContainsKey(chk.UniqueID) Then
                chk.CustomColumns = _settings.AllCheckCustCols(chk.UniqueID)
            Else
                chk.CustomColumns = New List(Of ProjFieldData)
            End If
        Next
    End Sub

    'For AllCheckCustCols, key is check's UniqueID and value is list of custom columns
    <DataContract(Name:="CheckCustColSettings")>
    Public Class CheckCustColSettings
        Inherits SettingsBase

        ''' <summary>
        ''' The explicit contract and member names fix the element names used in the XML file.
        ''' </summary>
        <DataMember(Name:="AllCheckCustCols", Order:=1)>
        Public Property AllCheckCustCols As Dictionary(Of Long, List(Of ProjFieldData))
    End Class
End Class
End Namespace
