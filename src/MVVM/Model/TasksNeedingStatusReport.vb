' Builds an Excel worksheet that lists Microsoft Project tasks due for status as of the project's
' status date. It can also add tasks that start within a look-ahead window after that date. The
' settings (summaries, input columns, custom field columns, look-ahead duration and unit) are
' bound properties, and ValidateSettings turns the duration text into a LookAheadInterval, which
' SetReportData then reads whenever look-ahead is on. SetReportData filters the supplied task list
' into StatusTaskData rows held in Data, and RunReport needs that Data. RunReport finds the
' template sheet and table, has PrepareReportFormatting delete, extend or move column blocks, and
' writes the rows through a column map that must match that final layout. Custom fields found in
' the schedule are offered in LeftCustomCols, and those in RightCustomCols become extra report
' columns.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core.ExcelHelper
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.View
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel.ReportsViewModel
Imports Microsoft.Office.Interop
Imports System.Collections.ObjectModel


Namespace MVVM.Model
    ''' <summary>
    ''' Of the members declared here, only those marked DataMember are written by the data contract
    ''' serializer. Report data, the look-ahead interval and the UI selection lists are rebuilt
    ''' rather than persisted.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(False)>
    <Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
    <DataContract(Name:="TasksNeedingStatusReport")>
    Public Class TasksNeedingStatusReport
        Inherits Report(Of TasksNeedingStatusData)
        Private Const CUSTOMCOL_DEFAULTNUM As Integer = 2
        Private Const CUSTOMCOL_START As Integer = 9
        ''' <summary>
        ''' Name of the template table that RunReport requires on the report sheet; if it is missing
        ''' the report stops without writing data.
        ''' </summary>
        Public Const TABLENAME_NEEDSTAT As String = "TasksNeedingStatus"
        ''' <summary>
        ''' Optional named range holding the input columns. If input columns are off it is deleted;
        ''' otherwise it is placed to the right of the resized table.
        ''' </summary>
        Private Const RANGENAME_STATINPUT As String = "StatusInput"

        ''' <summary>
        ''' Reported to the base class through StepCount.
        ''' </summary>
        Private Const STEPS As Integer = 3

        Private _Data As TasksNeedingStatusData

        ''' <summary>
        ''' SetReportData drops any task whose exclude field contains this text when
        ''' excludeExclusions is True; the constructor sets it to "{TNS}".
        ''' </summary>
        Private _ExclusionTag As String
        Private _includeSummaries As Boolean
        Private _includeInputColumns As Boolean
        Private _includeCustomCols As Boolean
        Private _includeLookAhead As Boolean
        Private _removeCustomCols As Boolean
        Private _removeInputCols As Boolean
        ''' <summary>
        ''' Raw text typed for the look-ahead length; ValidateSettings parses it into
        ''' LookAheadDuration.
        ''' </summary>
        Private _durationText As String
        ''' <summary>
        ''' Follows SelectedDuration through its setter and is not serialized itself.
        ''' </summary>
        Private _lookAheadUom As Microsoft.Office.Interop.MSProject.PjUnit
        Private _leftCustomCols As ObservableCollection(Of ProjFieldData)
        Private _rightCustomCols As ObservableCollection(Of ProjFieldData)
        Private _selectedLeftCustomCols As ObservableCollection(Of ProjFieldData)
        Private _selectedRightCustomCols As ObservableCollection(Of ProjFieldData)
        Private _durations As ObservableCollection(Of String)
        Private _selectedDuration As String
        ''' <summary>
        ''' Receives the schedule's task fields from ProjFieldDataList, which are then copied into
        ''' LeftCustomCols.
        ''' </summary>
        Private _customList As List(Of ProjFieldData)
        ''' <summary>
        ''' Both look-ahead fields are written only by ValidateSettings.
        ''' </summary>
        Private _lookAheadDuration As Long
        Private _lookAheadInterval As LookAheadInterval

        <IgnoreDataMember>
        Public Overrides Property Data As TasksNeedingStatusData
            Get
                Return Me._Data
            End Get
            Set(value As TasksNeedingStatusData)
                Me._Data = value
            End Set
        End Property

        <IgnoreDataMember>
        Protected Overrides ReadOnly Property StepCount As Integer
            Get
                Return STEPS
            End Get
        End Property

        Public Overrides Property ExclusionTag As String
            Get
                Return Me._ExclusionTag
            End Get
            Set(value As String)
                Me._ExclusionTag = value
            End Set
        End Property

        <DataMember(Name:="IncludeSummaries", Order:=1)>
        Public Property IncludeSummaries As Boolean
            Get
                Return Me._includeSummaries
            End Get
            Set(value As Boolean)
                Me._includeSummaries = value
                OnPropertyChanged("IncludeSummaries")
            End Set
        End Property

        <DataMember(Name:="IncludeInputColumns", Order:=2)>
        Public Property IncludeInputColumns As Boolean
            Get
                Return Me._includeInputColumns
            End Get
            Set(value As Boolean)
                Me._includeInputColumns = value
                OnPropertyChanged("IncludeInputColumns")
            End Set
        End Property

        <DataMember(Name:="IncludeCustomCols", Order:=3)>
        Public Property IncludeCustomCols As Boolean
            Get
                Return Me._includeCustomCols
            End Get
            Set(value As Boolean)
                Me._includeCustomCols = value
                OnPropertyChanged("IncludeCustomCols")
            End Set
        End Property


        <DataMember(Name:="IncludeLookAhead", Order:=4)>
        Public Property IncludeLookAhead As Boolean
            Get
                Return Me._includeLookAhead
            End Get
            Set(value As Boolean)
                Me._includeLookAhead = value
                OnPropertyChanged("IncludeLookAhead")
            End Set
        End Property

        <DataMember(Name:="DurationText", Order:=5)>
        Public Property DurationText As String
            Get
                Return Me._durationText
            End Get
            Set(value As String)
                Me._durationText = value
                OnPropertyChanged("DurationText")
            End Set
        End Property


        <IgnoreDataMember>
        Public Property Durations As ObservableCollection(Of String)
            Get
                ' Created on first read so bindings never see Nothing; the custom column getters
                ' below follow the same pattern.
                If Me._durations Is Nothing Then
                    Me._durations = New ObservableCollection(Of String)
                End If
                Return Me._durations
            End Get
            Set(value As ObservableCollection(Of String))
                Me._durations = value
                OnPropertyChanged("Durations")
            End Set
        End Property

        <DataMember(Name:="SelectedDuration", Order:=6)>
        Public Property SelectedDuration As String
            Get
                Return Me._selectedDuration
            End Get
            Set(value As String)
                Me._selectedDuration = value

                ' Only "days", "weeks" and "months" change the unit; any other string leaves
                ' LookAheadUom at its previous value. ValidateSettings converts to days using the
                ' same three strings, so a new unit has to be added in both places.
                Select Case value
                    Case "days"
                        Me.LookAheadUom = MSProject.PjUnit.pjDay
                    Case "weeks"
                        Me.LookAheadUom = MSProject.PjUnit.pjWeek
                    Case "months"
                        Me.LookAheadUom = MSProject.PjUnit.pjMonthUnit
                End Select

                OnPropertyChanged("SelectedDuration")
            End Set
        End Property

        <IgnoreDataMember>
        Public Property LookAheadUom As Microsoft.Office.Interop.MSProject.PjUnit
            Get
                Return Me._lookAheadUom
            End Get
            Set(value As Microsoft.Office.Interop.MSProject.PjUnit)
                Me._lookAheadUom = value
                OnPropertyChanged("LookAheadUom")
            End Set
        End Property

        ''' <summary>
        ''' Fields offered for selection; RightCustomCols holds the chosen fields, whose order
        ''' becomes the order of the extra report columns.
        ''' </summary>
        <DataMember(Name:="LeftCustomCols", Order:=7)>
        Public Property LeftCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If Me._leftCustomCols Is Nothing Then
                    Me._leftCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return Me._leftCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                Me._leftCustomCols = value
                OnPropertyChanged("LeftCustomCols")
            End Set
        End Property

        ''' <summary>
        ''' Holds the current list-box selection for moving fields between the left and right lists;
        ''' it is never serialized.
        ''' </summary>
        <IgnoreDataMember>
        Public Property SelectedLeftCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If Me._selectedLeftCustomCols Is Nothing Then
                    Me._selectedLeftCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return Me._selectedLeftCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                Me._selectedLeftCustomCols = value
                OnPropertyChanged("SelectedLeftCustomCols")
            End Set
        End Property

        <DataMember(Name:="RightCustomCols", Order:=8)>
        Public Property RightCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If Me._rightCustomCols Is Nothing Then
                    Me._rightCustomCols = New ObservableCollection(Of ProjFieldData)
                End If
                Return Me._rightCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                Me._rightCustomCols = value
                OnPropertyChanged("RightCustomCols")
            End Set
        End Property

        <IgnoreDataMember>
        Public Property SelectedRightCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If Me._selectedRightCustomCols Is Nothing Then
                    Me._selectedRightCustomCols = New ObservableCollection(Of ProjFieldData)

                End If
                Return Me._selectedRightCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                Me._selectedRightCustomCols = value
                OnPropertyChanged("SelectedRightCustomCols")
            End Set
        End Property

        ''' <summary>
        ''' Has no change notification; Long.TryParse in ValidateSettings writes it directly and
        ''' leaves 0 when parsing fails.
        ''' </summary>
        <IgnoreDataMember>
        Public Property LookAheadDuration As Long
            Get
                Return Me._lookAheadDuration
            End Get
            Set(value As Long)
                Me._lookAheadDuration = value
            End Set
        End Property

        <IgnoreDataMember>
        Public Property LookAheadInterval As LookAheadInterval
            Get
                Return Me._lookAheadInterval
            End Get
            Set(value As LookAheadInterval)
                Me._lookAheadInterval = value
            End Set
        End Property
        ''' <summary>
        ''' The base constructor runs first because GetCustomColumnsFromSchedule reads ProjectApp.
        ''' LeftCustomCols is replaced with an empty list before the schedule's fields are loaded
        ''' into it. InitializeStaticProperties sets SelectedDuration to "days", which also sets
        ''' LookAheadUom to pjDay.
        ''' </summary>
        Public Sub New(projectApp As MSProject.Application, profileName As String, viewWindow As ReportsView)
            MyBase.New(projectApp, profileName, viewWindow)
            Name = "Tasks Needing Status"
            ExclusionTag = "{TNS}"
            LeftCustomCols = New ObservableCollection(Of ProjFieldData)
            RightCustomCols = New ObservableCollection(Of ProjFieldData)
            GetCustomColumnsFromSchedule()
            InitializeStaticProperties()
        End Sub

        ''' <summary>
        ''' Asks each field in both lists to re-read its display name from the current ProjectApp,
        ''' so names shown for restored selections reflect the open schedule.
        ''' </summary>
        Public Sub RefreshCustomColumnDisplayNames()
            Dim colLists As New List(Of ObservableCollection(Of ProjFieldData)) From {LeftCustomCols, RightCustomCols}

            For Each colList In colLists
                For Each col In colList
                    col.RefreshDisplayName(ProjectApp)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Re-running this resets the unit to "days" and overwrites any SelectedDuration restored
        ''' from saved settings.
        ''' </summary>
        Public Sub InitializeStaticProperties()
            Name = "Tasks Needing Status"
            Durations = New ObservableCollection(Of String) From {"days", "weeks", "months"}
            SelectedDuration = "days"
        End Sub

        Private Sub GetCustomColumnsFromSchedule()
            _customList = New List(Of ProjFieldData)
            ' The pattern is paired with _customList in the dictionary given to ProjFieldDataList,
            ' so fields whose constant names begin with pjTask are collected into that list.
            Dim taskRegExp As New Regex("^pjTask")
            Dim reDict As New Dictionary(Of Regex, List(Of ProjFieldData)) From {
              {taskRegExp, _customList}}
            Dim projFieldDataList As New ProjFieldDataList(ProjectApp, reDict)

            projFieldDataList.GetDisplayNames()
            ' The fields are appended to LeftCustomCols, adding to whatever it already holds.
            For Each fld In _customList
                LeftCustomCols.Add(fld)
            Next
        End Sub
        ''' <summary>
        ''' The checks run in sequence and each failure replaces result, so the message returned is
        ''' the one from the last failing check. For example, "2.5" fails both parses, the failed
        ''' Long parse leaves LookAheadDuration at 0, and the "greater than zero" message is
        ''' returned. For "-3" the UInt32 parse fails, the Long parse gives -3, and the same last
        ''' message wins.
        ''' </summary>
        Public Overrides Function ValidateSettings() As ValidationResult


            Dim result As ValidationResult = ValidationResult.Success

            If IncludeLookAhead = True Then
                Dim test As UInt32
                ' Uses the invariant culture and accepts group separators, but rejects a decimal
                ' point or sign.
                If Not UInt32.TryParse(DurationText, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, test) Then
                    result = ValidationResult.Failure("You must enter the Interval Duration as a whole number. Fractional durations are not allowed.")
                End If

                ' Uses the current culture with default integer styles and stores the parsed value
                ' straight into LookAheadDuration.
                If Not Long.TryParse(DurationText, LookAheadDuration) Then
                    result = ValidationResult.Failure(Name & ": The Look Ahead Duration must be a whole number.")
                End If

                If LookAheadDuration <= 0 Then
                    result = ValidationResult.Failure(Name & ": The Look Ahead Duration must be a whole number greater than zero.")
                End If


                ' The range check keeps CUInt from overflowing. When the value is out of range,
                ' the previous LookAheadInterval is left in place.
                If LookAheadDuration > 0 AndAlso LookAheadDuration <= UInt32.MaxValue Then
                    LookAheadInterval = New LookAheadInterval With {
                        .Name = "TasksNeedingStatus_LookAhead",
                        .Duration = CUInt(LookAheadDuration),
                        .DurationUom = SelectedDuration}
                    'Fancy methods of adding TimeSpans with differing units of measure do
                    'not work consistently in VB.NET. Therefore, we will just manually
                    'convert everything to days here.
                    Select Case SelectedDuration
                        ' Months count as 30 days and weeks as 7; for example, Duration 3 with
                        ' "months" gives ElapsedDays 90, and 2 "weeks" gives 14.
                        Case "days"
                            LookAheadInterval.ElapsedDays = LookAheadInterval.Duration
                        Case "weeks"
                            LookAheadInterval.ElapsedDays = CUInt(LookAheadInterval.Duration * 7)
                        Case "months"
                            LookAheadInterval.ElapsedDays = CUInt(LookAheadInterval.Duration * 30)
                    End Select
                End If
            End If

            ' With custom columns switched on, at least one field must be chosen on the right.
            If Me.IncludeCustomCols = True Then
                If Me.RightCustomCols Is Nothing OrElse Me.RightCustomCols.Count = 0 Then
                    result = ValidationResult.Failure(FailureMessages(8))
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Replaces Data with status rows built from allTasks. If the project's StatusDate does not
        ''' convert to a date, it returns early and leaves Data as it was.
        ''' </summary>
        Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)
            Dim statDate As Date
            Dim tasks As List(Of ReportTaskData)
            Dim incompleteStatusableTasks As List(Of ReportTaskData)
            Dim statusTasks As List(Of ReportTaskData)
            Dim statusTask As StatusTaskData
            Dim statusTasksColl As List(Of StatusTaskData)
            Dim mergedTasks As List(Of ReportTaskData)

            Try

                If Not Date.TryParse(CStr(ThisProject.StatusDate), statDate) Then
                    Exit Sub
                End If

                tasks = allTasks
                ' STEP 1
                If Not Me.IncludeSummaries Then
                    ' Summary rows are removed unless IncludeSummaries is set; those kept get a
                    ' blank Required value later.
                    tasks = tasks.Where(Function(t) t.Summary = False).ToList()
                End If

                If excludeExclusions = True Then
                    ' Contains makes this a substring match, so the tag can appear anywhere in the
                    ' exclude field text.
                    tasks = tasks.Where(Function(t) Not t.ExcludeFieldValue.Contains(Me.ExclusionTag)).ToList()
                End If

                ' STEP 2
                incompleteStatusableTasks = tasks.Where(Function(t)
                                                            ' A task with no actual start is due when it was
                                                            ' planned to start on or before the status date. A
                                                            ' started, unfinished task is due when its planned
                                                            ' finish is on or before the status date, and
                                                            ' finished tasks are skipped. For example, with a
                                                            ' status date of the 10th, an unstarted task
                                                            ' starting the 8th is included, while a started task
                                                            ' finishing the 12th is not.
                                                            If t.ActualStart Is Nothing Then
                                                                Return t.Start <= statDate
                                                            ElseIf t.ActualFinish Is Nothing Then
                                                                Return t.Finish <= statDate
                                                            Else
                                                                Return False
                                                            End If
                                                        End Function).ToList()

                ' The list is copied so that look-ahead tasks appended below do not change
                ' incompleteStatusableTasks.
                mergedTasks = New List(Of ReportTaskData)(incompleteStatusableTasks)

                statusTasksColl = New List(Of StatusTaskData)

                ' STEP 3
                If Me.IncludeLookAhead = True Then
                    Dim endDate As Date

                    ' The window ends ElapsedDays after the status date; for example, a status
                    ' date of 1 March plus 14 days gives 15 March. The round trip through
                    ' ToShortDateString drops the time of day, so EndDate is midnight.
                    endDate = DateAdd(DateInterval.Day, Me.LookAheadInterval.ElapsedDays, statDate)
                    Me.LookAheadInterval.EndDate = CDate(endDate.ToShortDateString())

                    ' Every task in this set starts after the status date. Tasks picked in step 2
                    ' start on or before it, provided Start is not later than Finish, so the two
                    ' sets do not overlap.
                    statusTasks = tasks.Where(Function(t) Not t.ActualFinish.HasValue AndAlso t.Start > statDate AndAlso t.Start <= Me.LookAheadInterval.EndDate).ToList()

                    mergedTasks.AddRange(statusTasks)
                End If

                ' STEP 4
                For Each statusTaskBase In mergedTasks


                    statusTask = StatusTaskData.CreateFromBase(statusTaskBase)

                    ' The look-ahead test is repeated here so each row can be marked "No" for
                    ' upcoming work or "Yes" for work already due; summary rows always get an
                    ' empty string.
                    If Me.IncludeLookAhead = True Then
                        If statusTaskBase.ActualFinish Is Nothing AndAlso statusTaskBase.Start > statDate AndAlso statusTaskBase.Start <= Me.LookAheadInterval.EndDate Then
                            statusTask.Required = If(statusTask.Summary = True, "", "No")
                        Else
                            statusTask.Required = If(statusTask.Summary = True, "", "Yes")
                        End If
                    Else
                        statusTask.Required = If(statusTask.Summary = True, "", "Yes")
                    End If

                    statusTasksColl.Add(statusTask)
                Next
                ' STEP 5
                If Me.IncludeCustomCols = True Then
                    ' The chosen custom fields are read from ThisProject for each status row, in
                    ' RightCustomCols order.
                    Dim customColsList = Me.RightCustomCols.ToList()

                    For Each t In statusTasksColl
                        t.SetAdditionalProperties(Me.ThisProject, customColsList)
                    Next
                End If

                ' BaseTasks keeps the source records in the same order as the status rows built
                ' from them.
                Me.Data = New TasksNeedingStatusData
                Me.Data.Tasks = statusTasksColl
                Me.Data.BaseTasks = mergedTasks

            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Expects SetReportData to have filled Data. A missing report sheet or table makes it
        ''' return without writing, and the COM objects it obtained are released in Finally.
        ''' </summary>
        Public Overrides Sub RunReport(reportWorkbook As Excel.Workbook, reportProgress As Action(Of String, Boolean))
            Dim reportSheet As Excel.Worksheet = Nothing
            Dim reportTables As List(Of Excel.ListObject) = Nothing
            Dim statusTable As Excel.ListObject = Nothing
            Dim statusInputRange As Excel.Range = Nothing

            Try

                reportProgress(String.Format("{0} - Gathering template sheets and ranges...", Me.Name), True)
                ' True when there are no status rows at all, not only when summaries are absent.
                Dim noSummaries As Boolean = (Me.Data Is Nothing OrElse Me.Data.Tasks Is Nothing OrElse Me.Data.Tasks.Count = 0)

                reportSheet = Me.GetReportSheet(reportWorkbook)

                If reportSheet Is Nothing Then
                    Exit Sub
                End If
                If noSummaries Then
                    ' Cell B4 receives the notice, and no table is filled.
                    reportSheet.Cells(4, 2).value = "There were no tasks needing status found in the schedule."
                    Exit Sub
                End If

                Dim tableNames As New List(Of String) From {TABLENAME_NEEDSTAT}
                reportTables = Me.GetReportTables(reportSheet, tableNames)

                ' Every requested table must be found, otherwise the report stops quietly.
                If reportTables Is Nothing OrElse reportTables.Count <> tableNames.Count Then
                    Exit Sub
                End If

                statusTable = reportTables(0)

                If RangeExists(reportSheet, RANGENAME_STATINPUT) Then
                    statusInputRange = reportSheet.Range(RANGENAME_STATINPUT)
                End If

                ' Deleting the whole columns shifts everything to their right one block left on
                ' the sheet.
                If Not Me.IncludeInputColumns AndAlso statusInputRange IsNot Nothing Then
                    statusInputRange.EntireColumn.Delete()
                End If

                ' STEP 6
                reportProgress(String.Format("{0} - Formatting the report sheet... This may take a minute for large reports...", Me.Name), True)

                ' The map depends on the same IncludeLookAhead and IncludeCustomCols flags that
                ' PrepareReportFormatting uses, so both must see the same settings for the values
                ' to land under the right headers.
                Dim colMap As List(Of ReportColumnMapping) = Me.GetReportColumnMapping
                Dim fullRange As Excel.Range = Nothing

                fullRange = Me.PrepareReportFormatting(statusTable, statusInputRange, colMap)
                reportProgress(String.Format("{0} - Inserting the report data...", Me.Name), True)

                Dim tableArray(,) As Object
                ' Rows of Data.Tasks become a two-dimensional array laid out by colMap, then
                ' written into the table over fullRange.
                tableArray = ConvertListToArray(Of StatusTaskData)(Me.Data.Tasks, colMap)
                Me.PopulateTableData(statusTable, tableArray, reportSheet, fullRange)

                reportProgress(String.Empty, False)
            Catch ex As Exception
                Throw

            Finally
                ' Each interop reference is released explicitly so Excel objects are not kept
                ' alive by this report.
                If statusTable IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(statusTable)
                If statusInputRange IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(statusInputRange)
                If reportSheet IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
                If reportTables IsNot Nothing Then
                    For tbl = 0 To reportTables.Count - 1
                        If reportTables(tbl) IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(reportTables(tbl))
                    Next
                End If

            End Try
        End Sub

        ''' <summary>
        ''' With look-ahead and custom columns both on, Required is column 1, UID 2 through Comments
        ''' 8, and CustomValues 9. With look-ahead off, UID starts at 1 and CustomValues falls at 8.
        ''' This matches firstCustDataCol in PrepareReportFormatting.
        ''' </summary>
        Private Function GetReportColumnMapping() As List(Of ReportColumnMapping)
            Dim map As New List(Of ReportColumnMapping)

            Dim currColIndex As Integer = 1

            ' for the input columns
            If Me.IncludeLookAhead = True Then
                map.Add(New ReportColumnMapping("Required", currColIndex))
                currColIndex += 1
            End If

            ' these first data columns are always included on this report.
            Dim dataCols As List(Of String) = New List(Of String) From {"UID", "TotalSlackDisplay", "Name", "Start", "Finish", "ActualStart", "Comments"}

            For Each col As String In dataCols
                map.Add(New ReportColumnMapping(col, currColIndex))
                currColIndex += 1
            Next

            If Me.IncludeCustomCols = True Then
                ' All selected custom fields share this one entry, starting at the column after
                ' Comments.
                map.Add(New ReportColumnMapping("CustomValues", currColIndex))
            End If

            Return map
        End Function

        ''' <summary>
        ''' The template table is assumed to begin with the Required column and end with two custom
        ''' field columns. This method deletes or extends those blocks, resizes the table to cover
        ''' one row per task, and returns the covered range.
        ''' </summary>
        Private Function PrepareReportFormatting(reportTable As Excel.ListObject, inputRange As Excel.Range, colMap As List(Of ReportColumnMapping)) As Excel.Range
            Dim reportSheet As Excel.Worksheet = Nothing
            Dim inputsDelRange As Excel.Range = Nothing
            Dim FullRange As Excel.Range = Nothing
            Dim insertCustomCols As Boolean

            Try
                Dim lastTblCol As Long, lastRangeCol As Long, lastColOffset As Integer = 0

                If Me.IncludeLookAhead = False Then
                    ' Without look-ahead the Required column is removed and the title is written
                    ' into the cell just above the table's top-left corner.
                    reportTable.ListColumns(1).Range.EntireColumn.Delete()
                    reportTable.Range.Cells(1, 1).Offset(-1, 0).Value = "Tasks Needing Status"
                End If

                ' ListColumns.Add AND ListColumns.Delete do not work with the Custom Fields, so
                ' I move the input range to empty columns that are separated by one column from the last table column.
                insertCustomCols = Me.IncludeCustomCols = False OrElse Me.RightCustomCols Is Nothing OrElse Me.RightCustomCols.Count = 0

                ' insertCustomCols is True when no custom columns are wanted, so both template
                ' custom columns are deleted. One chosen field removes one column, two keep both,
                ' and more than two extend the range by Count minus 2 columns.
                If insertCustomCols = True Then
                    reportTable.ListColumns(reportTable.ListColumns.Count).Range.EntireColumn.Delete()
                    reportTable.ListColumns(reportTable.ListColumns.Count).Range.EntireColumn.Delete()
                Else
                    If Me.RightCustomCols.Count = 1 Then
                        reportTable.ListColumns(reportTable.ListColumns.Count).Range.EntireColumn.Delete()
                    Else
                        If Me.RightCustomCols.Count > 2 Then ' because 1 column is already present in the report.
                            lastColOffset = Me.RightCustomCols.Count - 2
                        End If
                    End If
                End If

                ' Since the custom fields are always part of the end of the table, they must exist already for the report.
                ' Therefore, the last column in the report will indicate what the last custom field header column will be.
                reportSheet = CType(reportTable.Parent, Excel.Worksheet)
                With reportSheet
                    ' For example, a table left with 9 columns and 4 chosen fields gives
                    ' lastColOffset 2 and lastTblCol 11.
                    lastTblCol = reportTable.ListColumns.Count + lastColOffset
                    ' Spans the header row plus one row per task, from the table's first column
                    ' across lastTblCol columns.
                    FullRange = .Range(.Cells(reportTable.Range.Row, reportTable.Range.Column), .Cells(reportTable.Range.Row + Me.Data.Tasks.Count, reportTable.Range.Column + lastTblCol - 1))

                End With

                If Me.IncludeInputColumns = True Then
                    ' The first column after FullRange, where the input block is placed.
                    lastRangeCol = FullRange.Column + FullRange.Columns.Count

                    With reportSheet
                        inputsDelRange = .Range(.Cells(inputRange.Row, lastRangeCol), .Cells((inputRange.Row + inputRange.Rows.Count - 1), lastRangeCol + inputRange.Columns.Count - 1))
                        ' The block is moved only when its current column differs from the target,
                        ' so a block already in place stays put.
                        If inputsDelRange.Column <> inputRange.Column Then
                            ' If these columns have already been filled, as in the case of a version change,
                            ' the PaintFormatting function will NOT move them....Therefore move them here.
                            MoveRange(inputRange, inputsDelRange, True)
                        End If

                        Dim DataRange As Excel.Range, lastRangeRow As Integer
                        ' The last row of the input block is the formatting template;
                        ' PaintFormatting copies it down over one row per task, starting at that
                        ' same row.
                        lastRangeRow = inputsDelRange.Row + inputsDelRange.Rows.Count - 1
                        Dim formatSourceRange As Excel.Range = .Range(.Cells(lastRangeRow, inputsDelRange.Column), .Cells(lastRangeRow, inputsDelRange.Column + inputsDelRange.Columns.Count - 1))
                        DataRange = .Range(.Cells(lastRangeRow, inputsDelRange.Column), .Cells(lastRangeRow + Me.Data.Tasks.Count - 1, inputsDelRange.Column + inputsDelRange.Columns.Count - 1))
                        PaintFormatting(formatSourceRange, DataRange)
                    End With
                End If
                ' Resizing takes in any extra custom columns beyond the template, so the table and
                ' FullRange match.
                reportTable.Resize(FullRange)

                If insertCustomCols = True Then
                    Return FullRange
                End If

                Dim firstCustDataCol As Long

                If Me.IncludeLookAhead = False Then
                    ' The first custom column is 8 without the Required column and 9 with it, the
                    ' same positions GetReportColumnMapping gives CustomValues.
                    firstCustDataCol = 8
                Else
                    firstCustDataCol = 9
                End If

                ' Headers for the chosen fields are written in RightCustomCols order, starting at
                ' firstCustDataCol.
                PopulateCustomHeaders(reportTable, Me.RightCustomCols.ToList(), CInt(firstCustDataCol))
                Return FullRange

            Catch ex As Exception
                Throw

            Finally
                ' The sheet and the ranges created here are released before returning.
                If reportSheet IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
                If inputsDelRange IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(inputsDelRange)
                If FullRange IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(FullRange)
            End Try
        End Function


    End Class


End Namespace
