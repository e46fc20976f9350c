Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports MsProject = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel
Imports XlWorksheet = Microsoft.Office.Interop.Excel.Worksheet
Imports XlWorkbook = Microsoft.Office.Interop.Excel.Workbook
Imports XlListObject = Microsoft.Office.Interop.Excel.ListObject
Imports XlRange = Microsoft.Office.Interop.Excel.Range

Namespace MVVM.Model
    ''' <summary>
    ''' Represents the Look Ahead Report, inherits from Report(Of LookAheadData)
    ''' </summary>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.None)>
    <DataContract(Name:="LookAheadReport")>
    Public Class LookAheadReport
        Inherits Report(Of LookAheadData)

        ' The report's table on the "Look Ahead" sheet.
        Public Const TABLENAME As String = "LookAhead"
        ' The custom values follow the 12 fixed columns of the table.
        Private Const CUSTOMCOL_START As Integer = 13

        <IgnoreDataMember>
        Protected Overrides ReadOnly Property StepCount As Integer
            Get
                Return 3
            End Get
        End Property

        ''' <summary>
        ''' The field, not the property, is the serialized member.
        ''' </summary>
        <DataMember(Name:="Data", Order:=0)>
        Dim _Data As LookAheadData
        <IgnoreDataMember>
        Public Overrides Property Data As LookAheadData
            Get
                Return _Data
            End Get
            Set(value As LookAheadData)
                _Data = value
            End Set
        End Property

        <IgnoreDataMember>
        Public Overrides Property ExclusionTag As String

        Dim _includeCustomCols As Boolean
        ''' <summary>
        ''' If True, include custom columns as specified by the user on the Report landing Page
        ''' </summary>
        <DataMember(Name:="IncludeCustomCols", Order:=1)>
        Public Property IncludeCustomCols As Boolean
            Get
                Return _includeCustomCols
            End Get
            Set(value As Boolean)
                _includeCustomCols = value
                OnPropertyChanged("IncludeCustomCols")
            End Set
        End Property

        Dim _intervalName As String
        ''' <summary>
        ''' Name of the interval
        ''' </summary>
        <DataMember(Name:="IntervalName", Order:=2)>
        Public Property IntervalName As String
            Get
                Return _intervalName
            End Get
            Set(value As String)
                _intervalName = value
                OnPropertyChanged("IntervalName")
            End Set
        End Property

        Dim _durationText As String
        ''' <summary>
        ''' Value of the interval duration (e.g. "8")
        ''' </summary>
        <DataMember(Name:="DurationText", Order:=3)>
        Public Property DurationText As String
            Get
                Return _durationText
            End Get
            Set(value As String)
                _durationText = value
                OnPropertyChanged("DurationText")
            End Set
        End Property

        Dim _selectedDuration As String
        ''' <summary>
        ''' Value associated with the Durations dropdown
        ''' </summary>
        <DataMember(Name:="SelectedDuration", Order:=4)>
        Public Property SelectedDuration As String
            Get
                Return _selectedDuration
            End Get
            Set(value As String)
                _selectedDuration = value
                OnPropertyChanged("SelectedDuration")
            End Set
        End Property

        Dim _durations As New ObservableCollection(Of String) From {"days", "weeks", "months"}
        ''' <summary>
        ''' Is not populated by the user, used to populate the Durations dropdown
        ''' </summary>
        <IgnoreDataMember>
        Public Property Durations As ObservableCollection(Of String)
            Get
                ' The getter never returns Nothing, so bindings always receive a collection.
                If _durations Is Nothing Then
                    _durations = New ObservableCollection(Of String)()
                End If
                Return _durations
            End Get
            Set(value As ObservableCollection(Of String))
                _durations = value
                OnPropertyChanged("Durations")
            End Set
        End Property

        Dim _intervals As ObservableCollection(Of ReportsViewModel.LookAheadInterval)
        ''' <summary>
        ''' Collection of entered Intervals, populated by the user on the Report's landing page
        ''' </summary>
        <DataMember(Name:="Intervals", Order:=5)>
        Public Property Intervals As ObservableCollection(Of ReportsViewModel.LookAheadInterval)
            Get
                ' Never returns Nothing, so callers can iterate or call Where without a null
                ' check.
                If _intervals Is Nothing Then
                    _intervals = New ObservableCollection(Of ReportsViewModel.LookAheadInterval)()
                End If
                Return _intervals
            End Get
            Set(value As ObservableCollection(Of ReportsViewModel.LookAheadInterval))
                _intervals = value
                OnPropertyChanged("Intervals")
            End Set
        End Property

        Dim _leftCustomCols As ObservableCollection(Of ProjFieldData)
        ''' <summary>
        ''' Collection of custom MSP columns pulled from the schedule
        ''' </summary>
        <DataMember(Name:="LeftCustomCols", Order:=6)>
        Public Property LeftCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _leftCustomCols Is Nothing Then
                    _leftCustomCols = New ObservableCollection(Of ProjFieldData)()
                End If
                Return _leftCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _leftCustomCols = value
                OnPropertyChanged("LeftCustomCols")
            End Set
        End Property


        ''' <summary>
        ''' Selection state is not serialized and starts empty on each load.
        ''' </summary>
        Dim _selectedLeftCustomCols As ObservableCollection(Of ProjFieldData)
        ''' <summary>
        ''' Collection of left custom columns selected by the user on the report landing page
        ''' </summary>
        <IgnoreDataMember>
        Public Property SelectedLeftCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _selectedLeftCustomCols Is Nothing Then
                    _selectedLeftCustomCols = New ObservableCollection(Of ProjFieldData)()
                End If
                Return _selectedLeftCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _selectedLeftCustomCols = value
                OnPropertyChanged("SelectedLeftCustomCols")
            End Set
        End Property

        Dim _rightCustomCols As ObservableCollection(Of ProjFieldData)
        ''' <summary>
        ''' Collection of custom MSP columns pulled from the schedule
        ''' </summary>
        <DataMember(Name:="RightCustomCols", Order:=7)>
        Public Property RightCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _rightCustomCols Is Nothing Then
                    _rightCustomCols = New ObservableCollection(Of ProjFieldData)()
                End If
                Return _rightCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _rightCustomCols = value
                OnPropertyChanged("RightCustomCols")
            End Set
        End Property


        ''' <summary>
        ''' Selection state is not serialized and starts empty on each load.
        ''' </summary>
        Dim _selectedRightCustomCols As ObservableCollection(Of ProjFieldData)
        ''' <summary>
        ''' Collection of right custom columns selected by the user on the report landing page
        ''' </summary>
        <IgnoreDataMember>
        Public Property SelectedRightCustomCols As ObservableCollection(Of ProjFieldData)
            Get
                If _selectedRightCustomCols Is Nothing Then
                    _selectedRightCustomCols = New ObservableCollection(Of ProjFieldData)()
                End If
                Return _selectedRightCustomCols
            End Get
            Set(value As ObservableCollection(Of ProjFieldData))
                _selectedRightCustomCols = value
                OnPropertyChanged("SelectedRightCustomCols")
            End Set
        End Property

        Private _customList As List(Of ProjFieldData)

        ''' <summary>
        ''' Create a new instance of the Look Ahead Report
        ''' </summary>
        ''' <param name="projectApp">The instance of the running project application</param>
        ''' <param name="profileName">Name of the assocaited profile</param>
        ''' <param name="viewWindow"> Assocaited Reports View</param>
        Public Sub New(projectApp As MsProject.Application, profileName As String, viewWindow As ReportsView)
            MyBase.New(projectApp, profileName, viewWindow)

            Name = "Look Ahead"
            ExclusionTag = "{LOA}"
            ' The collections are replaced with new ones, and each setter raises PropertyChanged.
            LeftCustomCols = New ObservableCollection(Of ProjFieldData)()
            RightCustomCols = New ObservableCollection(Of ProjFieldData)()
            Intervals = New ObservableCollection(Of ReportsViewModel.LookAheadInterval)()

            ' Custom columns are loaded before the status date is read. This requires an active
            ' project, because ActiveProject is dereferenced.
            GetCustomColumnsFromSchedule()
            ' Intervals is still empty at construction, so only the duration defaults take effect
            ' here.
            InitializeStaticProperties(CType(projectApp.ActiveProject, MsProject._IProjectDoc).StatusDate)
        End Sub

        ''' <summary>
        '''Refreshes the DisplayName property for all populated CustomColumns's
        ''' </summary>
        Public Sub RefreshCustomColumnDisplayNames()
            Dim lists = New List(Of ObservableCollection(Of ProjFieldData)) _
                  From {LeftCustomCols,
                        RightCustomCols}

            For Each list In lists
                For Each fieldData In list
                    ' Display names are refreshed from the running project, since field names
                    ' there can change.
                    fieldData.RefreshDisplayName(ProjectApp)
                Next
            Next
        End Sub
        ''' <summary>
        ''' Populate the initial values for Intervals, CustomColumn's and set their initial state
        ''' </summary>
        ''' <param name="statusDate">The project status date</param>
        Public Sub InitializeStaticProperties(statusDate As Object)
            ' Every call resets the duration choices and sets SelectedDuration back to "days",
            ' overwriting any earlier choice.
            Durations = New ObservableCollection(Of String) From {"days", "weeks", "months"}
            SelectedDuration = "days"

            ' End dates are recomputed from the given status date, so they follow any change to
            ' it.
            For Each intv In Intervals
                intv.CalculateEndDate(statusDate)
            Next

        End Sub
        ''' <summary>
        ''' Iterates through the columns of a project schedule looking for custom columns assocaited to tasks
        ''' </summary>
        Private Sub GetCustomColumnsFromSchedule()

            _customList = New List(Of ProjFieldData)()

            Dim rgxTask As New Regex("^pjTask")

            Dim cusColDict As New Dictionary(Of Regex, List(Of ProjFieldData)) From {
                {rgxTask, _customList}
            }

            ' _customList is a reference held in the dictionary, so it is read back after
            ' GetDisplayNames.
            Dim myProjData As New ProjFieldDataList(ProjectApp, cusColDict)
            myProjData.GetDisplayNames()

            For Each f In _customList

                ' Every found field starts in the left (available) list. The right list, which is
                ' the exported one, starts empty.
                LeftCustomCols.Add(f)
            Next
        End Sub

        ''' <summary>
        ''' Make sure the user has entered all required propreties before we allow them to run the report. Also, success/failure messaging is sent to the front end.
        ''' </summary>
        ''' <returns>ValidationResult object, success includes no error messaging.</returns>
        Public Overrides Function ValidateSettings() As ValidationResult
            Dim result As ValidationResult = ValidationResult.Success()

            If Intervals Is Nothing OrElse Intervals.Count = 0 Then

                result = ValidationResult.Failure(Name & ": Intervals must be defined. " _
                                                  & "Define an interval by entering an Interval Name and Duration.")
            End If

            ' Each check replaces result rather than adding to it, so only the last failing
            ' check's message reaches the user. When Intervals is empty, this check also fails and
            ' its message replaces the one above.
            If Intervals.Where(Function(intv) intv.Selected = True).Count() = 0 Then
                result = ValidationResult.Failure(Name & ": You must select at least one interval to include in the report.")
            End If

            If IncludeCustomCols = True Then
                ' Only the right list is exported, so at least one column must have been moved
                ' into it.
                If RightCustomCols Is Nothing OrElse RightCustomCols.Count = 0 Then
                    result = ValidationResult.Failure(FailureMessages(8))
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Fill the Report's Data object with the tasks of each selected interval.
        ''' </summary>
        ''' <param name="allTasks">The list of tasks represented by ReportData objects.</param>
        Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)
            'get status date
            Dim statusDate As Date
            Dim prevInterval As Date

            ' If the status date can't be parsed, this returns without touching Data, so a later
            ' RunReport exports whatever Data already held.
            If Not Date.TryParse(ThisProject.StatusDate, statusDate) Then Exit Sub

            'set report data object - this is what will be populated and pushed out to the export
            Dim tasks As New List(Of LookAheadTaskData)

            'variable to store our list of custom columns that are to be exported (format is ProjFieldData)
            Dim selectedCustoms As List(Of ProjFieldData) = Nothing

            'Function for capturing tasks that are within the current period, these begin before the end of the interval, finish after or on the status
            'date, and are not currently complete
            Dim taskWithinPeriod As Func(Of ReportTaskData, Date, Date, Boolean) = Function(t, intervalFinish, statDate) _
                                  (t.ActualFinish Is Nothing) AndAlso (t.Summary = False) AndAlso
                                  (
                                      (
                                          t.ActualStart IsNot Nothing AndAlso
                                          t.Finish >= statDate AndAlso
                                          t.Finish <= intervalFinish
                                      ) OrElse
                                      (
                                          t.Start >= statDate AndAlso
                                          Not t.Start > intervalFinish
                                      )
                                  )

            'Function for capturing tasks that start within the interval, or are in progress and finish within it
            Dim tasksToVerify As Func(Of ReportTaskData, Date, Date, Boolean) = Function(t, intervalFinish, intervalStart) _
                                  (t.ActualFinish Is Nothing) AndAlso (t.Summary = False) AndAlso
                                  (
                                      (
                                          (t.Start > intervalStart And t.Start <= intervalFinish)
                                      ) OrElse
                                      (
                                          (t.ActualStart IsNot Nothing And t.Finish >= intervalStart And t.Finish <= intervalFinish)
                                      )
                                  )

            Try
                'get custom fields
                If IncludeCustomCols = True Then
                    ' selectedCustoms stays Nothing when custom columns are off, and is passed as
                    ' Nothing to SetAdditionalProperties.
                    selectedCustoms = RightCustomCols.ToList()
                End If

                'get tasks based on exclusion selected
                Dim filteredTasks As List(Of ReportTaskData)

                If excludeExclusions = True Then
                    'remove from the already filtered task list the milestones and task records whose name contains the exclusion
                    filteredTasks = allTasks.Where(Function(t) t.ExcludeFieldValue.Contains(ExclusionTag) = False).ToList()
                Else
                    ' The same list instance is used here, not a copy.
                    filteredTasks = allTasks
                End If

                Dim intervalCount As Integer = 0

                'filter and iterate through each interval and add to the tasks list
                Intervals = New ObservableCollection(Of ReportsViewModel.LookAheadInterval) _
                             (From intv In Intervals Order By intv.EndDate)

                Dim selectedTasks As IEnumerable(Of ReportTaskData)
                ' ToList evaluates each filter immediately, while currentInterval and prevInterval
                ' still hold this iteration's values.
                For Each currentInterval In Intervals.Where(Function(intv) intv.Selected = True)
                    If intervalCount = 0 Then
                        ' The first selected interval starts at the status date. Not-started tasks
                        ' qualify only when Start is on or after the status date.
                        selectedTasks = filteredTasks.Where(Function(t) taskWithinPeriod(t, currentInterval.EndDate, statusDate)).ToList()

                    Else
                        ' Later intervals start at the previous selected interval's end.
                        ' Unselected intervals are skipped and never move prevInterval. With
                        ' intervals ending on day 10, 20 and 30 after the status date and the
                        ' middle one unselected, the third covers from day 10 to day 30.
                        selectedTasks = filteredTasks.Where(Function(t) tasksToVerify(t, currentInterval.EndDate, prevInterval)).ToList()
                    End If

                    'add the task to the reports list
                    For Each reportTask In selectedTasks
                        Dim reportData As LookAheadTaskData = LookAheadTaskData.CreateFromBase(reportTask)
                        reportData.SetAdditionalProperties(ThisProject, currentInterval.Name, currentInterval.EndDate, ReportsSettings.TaskImpactMin, ReportsSettings.TaskImpactMax, selectedCustoms)

                        tasks.Add(reportData)
                    Next

                    prevInterval = currentInterval.EndDate
                    intervalCount += 1
                Next

                ' Rows are grouped by interval finish. ColorCodeIntervals starts a new colour
                ' whenever the first-column value changes, so each interval needs to form one
                ' contiguous block.
                tasks = tasks.OrderBy(Function(t) t.IntervalFinish).ThenBy(Function(t) t.Start).ToList()

                Me.Data = New LookAheadData() With {
                    .Tasks = tasks
                }
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Write the Excel output for the Report.
        ''' </summary>
        ''' <param name="reportWorkbook">The Excel Workbook running the Export.</param>
        ''' <param name="reportProgress">The current progress of the Export.</param>
        Public Overrides Sub RunReport(reportWorkbook As XlWorkbook, reportProgress As Action(Of String, Boolean))

            Dim reportSheet As XlWorksheet = Nothing
            Dim mainTable As XlListObject = Nothing
            Dim tableRange As XlRange = Nothing
            Dim mainHeaders As XlRange = Nothing
            Dim taskHeaders As XlRange = Nothing
            Dim firstRows As XlRange = Nothing

            Try
                reportProgress($"{Name} - Gathering template sheets and ranges...", True)

                ' No tasks means the sheet is left untouched, including its custom-column slots.
                ' The closing reportProgress call is also skipped on this and the other early
                ' exits.
                If Data Is Nothing OrElse Data.Tasks Is Nothing OrElse Data.Tasks.Count = 0 Then
                    Exit Sub
                End If

                reportSheet = GetReportSheet(reportWorkbook)
                If reportSheet Is Nothing Then Exit Sub

                'get the defined name of the first table in the report
                Dim tableNames As New List(Of String) From {TABLENAME}

                mainTable = GetReportTables(reportSheet, tableNames).FirstOrDefault()
                If mainTable Is Nothing Then Exit Sub

                Dim exportCusColCount As Integer = 0

                reportProgress($"{Name} - Formatting the report sheet...", True)

                'delete the custom columns that are not used
                If IncludeCustomCols = True AndAlso RightCustomCols IsNot Nothing AndAlso RightCustomCols.Count > 0 Then
                    exportCusColCount = RightCustomCols.Count

                    'adjust customCol counter based on number of fields to export
                    If exportCusColCount = 1 Then
                        'we have to special case when there is only ONE custom column selected to export
                        'in this case we delete that extra custom column
                        exportCusColCount = 0
                        mainTable.ListColumns(mainTable.ListColumns.Count).Range.EntireColumn.Delete()
                    Else
                        ' The template is treated as having two custom-column slots at the right
                        ' end of the table. One selected column removes a slot. N columns widen
                        ' the range by N-2: with 5 columns, 2 slots plus 3 extra gives 5.
                        exportCusColCount -= 2
                    End If
                Else
                    'delete the customcols horizontal table range for the TABLENAME table
                    mainTable.ListColumns(mainTable.ListColumns.Count).Range.EntireColumn.Delete()
                    mainTable.ListColumns(mainTable.ListColumns.Count).Range.EntireColumn.Delete()
                End If

                reportProgress($"{Name} - Inserting report data...", True)

                'register tables and create column/property mapping
                'mappings to export in order
                'base taskdata mappings
                Dim tableMappings As New List(Of ReportColumnMapping) From {
                    New ReportColumnMapping("IntervalName", 1),
                    New ReportColumnMapping("IntervalFinish", 2),
                    New ReportColumnMapping("UID", 3),
                    New ReportColumnMapping("ID", 4),
                    New ReportColumnMapping("TotalSlackDisplay", 5),
                    New ReportColumnMapping("Name", 6),
                    New ReportColumnMapping("Start", 7),
                    New ReportColumnMapping("Finish", 8),
                    New ReportColumnMapping("DurationDisplay", 9),
                    New ReportColumnMapping("Notes", 10),
                    New ReportColumnMapping("Impact", 11),
                    New ReportColumnMapping("Comments", 12)
                }
                If IncludeCustomCols = True Then tableMappings.Add(New ReportColumnMapping("CustomValues", CUSTOMCOL_START))

                'convert the task array
                Dim tableData(,) As Object = ExcelHelper.ConvertListToArray(Data.Tasks, tableMappings)

                'refine our data range based on rows
                tableRange = reportSheet.Range(reportSheet.Cells(mainTable.Range.Row, mainTable.Range.Column),
                        reportSheet.Cells(mainTable.Range.Row + Data.Tasks.Count,
                        (mainTable.Range.Column + mainTable.Range.Columns.Count - 1) + exportCusColCount))

                'after all pertinent ranges and tables are established, populate Main table on the reports sheet
                With mainTable
                    ' The ListObject is resized before population so that every data row falls
                    ' inside the table.
                    .Resize(tableRange)

                    PopulateTableData(mainTable, tableData, reportSheet, tableRange)

                End With

                If IncludeCustomCols = True AndAlso RightCustomCols IsNot Nothing AndAlso RightCustomCols.Count > 0 Then
                    ' Headers are written after population so that they land on the columns added
                    ' by the resize.
                    ExcelHelper.PopulateCustomHeaders(mainTable, RightCustomCols.ToList(), CUSTOMCOL_START)
                End If
                reportProgress("", False)
            Catch ex As Exception
                Throw
            Finally
                ' Each COM reference held here is released, whether the method succeeds or throws.
                If taskHeaders IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(taskHeaders)
                If firstRows IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(firstRows)
                If mainHeaders IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(mainHeaders)
                If tableRange IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(tableRange)
                If mainTable IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(mainTable)
                If reportSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
            End Try
        End Sub

        ''' <summary>
        ''' Color codes the cells in each interval group with a striped pattern.
        ''' </summary>
        ''' <param name="reportSheet">The Excel worksheet that contains the report data.</param>
        ''' <param name="dataRange">The Excel range that contains all of the data on the report sheet.</param>
        Public Sub ColorCodeIntervals(reportSheet As XlWorksheet, dataRange As XlRange)
            If reportSheet Is Nothing OrElse dataRange Is Nothing Then Exit Sub

            Dim firstRow As Long = dataRange.Row
            Dim lastRow As Long = dataRange.Row + dataRange.Rows.Count - 1
            Dim currentInterval As String = ""
            Dim checkInterval As String = ""
            Dim firstColumn As Long = dataRange.Column
            Dim colorCounter As Long = 0

            Dim colorList As List(Of Long) = New List(Of Long) From {13434828, 13224447, 16764108, 10079487, 16777164}

            For i As Long = firstRow To lastRow

                ' The cell value is read as a String, so the comparison is made on text.
                checkInterval = reportSheet.Cells(i, firstColumn).value

                ' An empty first cell equals the initial empty currentInterval, so leading blank
                ' rows keep colour index 0.
                If checkInterval <> currentInterval Then
                    currentInterval = checkInterval
                    ' colorCounter starts at 0 and is incremented on the first row, so the first
                    ' interval uses colorList(1). The sequence then runs 1, 2, 3, 4, 0, 1 and so
                    ' on.
                    colorCounter += 1

                    ' Resets to 0 once the counter passes the last index, cycling through all five
                    ' colours.
                    If colorCounter > colorList.Count - 1 Then colorCounter = 0
                End If

                Dim colorRange As XlRange =
                    reportSheet.Range(reportSheet.Cells(i, firstColumn), reportSheet.Cells(i, firstColumn + 1))

                ApplyIntervalColor(colorRange, colorList(colorCounter))
                Marshal.ReleaseComObject(colorRange)

            Next

        End Sub

        ''' <summary>
        ''' TintAndShade 0 keeps the colour exactly as given.
        ''' </summary>
        Private Sub ApplyIntervalColor(colorRange As XlRange, colorValue As Long)
            Dim colorInterior As Microsoft.Office.Interop.Excel.Interior = colorRange.Interior
            With colorInterior
                .Pattern = Microsoft.Office.Interop.Excel.XlPattern.xlPatternSolid
                .PatternColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic
                .Color = colorValue
                .TintAndShade = 0
                .PatternTintAndShade = 0
            End With
            Marshal.ReleaseComObject(colorInterior)
        End Sub

    End Class
End Namespace
