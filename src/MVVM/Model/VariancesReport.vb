' Builds a period and baseline variance report. It chooses which comparisons to include, checks
' those settings, computes per-task date differences from Microsoft Project data and writes them
' into three named Excel tables. Construction loads the candidate baseline start and finish fields
' from the open schedule and fills in default field IDs. SetReportData must run before RunReport,
' because RunReport reads the Data that SetReportData fills and stops if it holds no tasks. Both
' methods release the COM objects they keep in variables inside Finally blocks.
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View

Namespace MVVM.Model
''' <summary>
''' Report whose Data holds one VariancesTaskData per reported task, alongside the source
''' ReportTaskData rows in the same order. Only settings marked DataMember are serialized, in the
''' listed Order; the field lists and computed data are not.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<DataContract(Name:="VariancesReport")>
Public Class VariancesReport
    Inherits Model.Report(Of Model.VariancesData)

    ''' <summary>
    ''' Names passed to GetReportTables. Their order must match the results list in RunReport: index
    ''' 0 is info, 1 is period and 2 is baseline.
    ''' </summary>
    Public Const TABLENAME_INFO As String = "Variances_Info"
    Public Const TABLENAME_PERIOD As String = "Variances_Period"
    Public Const TABLENAME_BASELINE As String = "Variances_Baseline"

    'Variances report specific default/consts
    Private Const VARCOL_START As Integer = 5 '2 offset for misc data columns on left side of data

    ''' <summary>
    ''' Returned through StepCount to the base Report class.
    ''' </summary>
    Private Const STEPS As Integer = 3

    <IgnoreDataMember>
    Protected Overrides ReadOnly Property StepCount As Integer
        Get
            Return STEPS
        End Get
    End Property

    ''' <summary>
    ''' Replaced with a new instance on every SetReportData call and marked IgnoreDataMember, so
    ''' computed results never persist with the settings.
    ''' </summary>
    Private _Data As VariancesData
    <IgnoreDataMember>
    Public Overrides Property Data As Model.VariancesData
        Get
            Return _Data
        End Get
        Set(value As Model.VariancesData)
            _Data = value
        End Set
    End Property

    ''' <summary>
    ''' Text matched as a substring of each task's ExcludeFieldValue when exclusions are applied;
    ''' the constructor sets it.
    ''' </summary>
    Private _ExclusionTag As String
    <IgnoreDataMember>
    Public Overrides Property ExclusionTag As String
        Get
            Return _ExclusionTag
        End Get
        Set(value As String)
            _ExclusionTag = value
        End Set
    End Property

    ''' <summary>
    ''' Turning period variances off also clears IsPriorFileAvailable, whose setter then clears
    ''' UsePriorFile, so no file-based choice stays selected. PriorFileRadioEnabled is raised
    ''' because it is computed from this flag.
    ''' </summary>
    Private _includePrior As Boolean
    <DataMember(Name:="IncludePrior", Order:=1)>
    Public Property IncludePrior As Boolean
        Get
            Return _includePrior
        End Get
        Set(ByVal value As Boolean)
            _includePrior = value
            If value = False Then IsPriorFileAvailable = False
            OnPropertyChanged("IncludePrior")
            OnPropertyChanged("PriorFileRadioEnabled")
        End Set
    End Property

    Private _includeBaseline As Boolean
    <DataMember(Name:="IncludeBaseline", Order:=2)>
    Public Property IncludeBaseline As Boolean
        Get
            Return _includeBaseline
        End Get
        Set(ByVal value As Boolean)
            _includeBaseline = value
            OnPropertyChanged("IncludeBaseline")
        End Set
    End Property

    ''' <summary>
    ''' When set, prior dates come from PriorProject's task Start and Finish. SetReportData checks
    ''' it before UsePriorFields, so if both are set the file supplies the values.
    ''' </summary>
    Private _usePriorFile As Boolean
    <DataMember(Name:="UsePriorFile", Order:=3)>
    Public Property UsePriorFile As Boolean
        Get
            Return _usePriorFile
        End Get
        Set(ByVal value As Boolean)
            _usePriorFile = value
            OnPropertyChanged("UsePriorFile")
        End Set
    End Property

    ''' <summary>
    ''' When set, and UsePriorFile is not, prior dates are read from the current schedule using the
    ''' prior field IDs in SettingsProfile.
    ''' </summary>
    Private _usePriorFields As Boolean
    <DataMember(Name:="UsePriorFields", Order:=4)>
    Public Property UsePriorFields As Boolean
        Get
            Return _usePriorFields
        End Get
        Set(ByVal value As Boolean)
            _usePriorFields = value
            OnPropertyChanged("UsePriorFields")
        End Set
    End Property

    Private _useBaselineFields As Boolean

    ''' <summary>
    ''' Passed to ValidatePriorFile only when UsePriorFile is on.
    ''' </summary>
    Private _priorFileText As String
    <DataMember(Name:="PriorFileText", Order:=5)>
    Public Property PriorFileText As String
        Get
            Return _priorFileText
        End Get
        Set(ByVal value As String)
            _priorFileText = value
            OnPropertyChanged("PriorFileText")
        End Set
    End Property

    ''' <summary>
    ''' Filled from the matching lists below. Created on first access to the public properties.
    ''' </summary>
    Private _baselineStartFields As ObjectModel.ObservableCollection(Of ProjFieldData)
    Private _baselineFinishFields As ObjectModel.ObservableCollection(Of ProjFieldData)

    ''' <summary>
    ''' Rebuilt in each GetFieldDataFromSchedule call and used as the targets of the regex map
    ''' handed to ProjFieldDataList.
    ''' </summary>
    Private _baselineStartList As List(Of ProjFieldData)
    Private _baselineFinishList As List(Of ProjFieldData)

    'Baseline Start/Finish Field IDs
    Private _baselineStartFieldID As Long
    ''' <summary>
    ''' Passed directly to Task.GetField in SetReportData. A value of zero or less counts as
    ''' unselected and fails validation when IncludeBaseline is on.
    ''' </summary>
    <DataMember(Name:="BaselineStartFieldID", Order:=6)>
    Public Property BaselineStartFieldID As Long
        Get
            Return _baselineStartFieldID
        End Get
        Set(value As Long)
            _baselineStartFieldID = value
            OnPropertyChanged("BaselineStartFieldID")
        End Set
    End Property

    Private _baselineFinishFieldID As Long
    <DataMember(Name:="BaselineFinishFieldID", Order:=7)>
    Public Property BaselineFinishFieldID As Long
        Get
            Return _baselineFinishFieldID
        End Get
        Set(value As Long)
            _baselineFinishFieldID = value
            OnPropertyChanged("BaselineFinishFieldID")
        End Set
    End Property

    ''' <summary>
    ''' Drops tasks whose ActualFinish has a value; the constructor turns it on by default.
    ''' </summary>
    Private _excludeCompleted As Boolean
    <DataMember(Name:="ExcludeCompleted", Order:=8)>
    Public Property ExcludeCompleted As Boolean
        Get
            Return _excludeCompleted
        End Get
        Set(value As Boolean)
            _excludeCompleted = value
            OnPropertyChanged("ExcludeCompleted")
        End Set
    End Property

    ''' <summary>
    ''' Drops tasks whose Summary flag is true.
    ''' </summary>
    Private _excludeSummaries As Boolean
    <DataMember(Name:="ExcludeSummaries", Order:=9)>
    Public Property ExcludeSummaries As Boolean
        Get
            Return _excludeSummaries
        End Get
        Set(value As Boolean)
            _excludeSummaries = value
            OnPropertyChanged("ExcludeSummaries")
        End Set
    End Property

    ''' <summary>
    ''' Makes RunReport apply outline formatting to the first (info) table using Data.BaseTasks.
    ''' </summary>
    Private _applyOutlineFormatting As Boolean
    <DataMember(Name:="ApplyOutlineFormatting", Order:=10)>
    Public Property ApplyOutlineFormatting As Boolean
        Get
            Return _applyOutlineFormatting
        End Get
        Set(value As Boolean)
            _applyOutlineFormatting = value
            OnPropertyChanged("ApplyOutlineFormatting")
        End Set
    End Property

    <IgnoreDataMember>
    Public Property BaselineStartFields As ObjectModel.ObservableCollection(Of ProjFieldData)
        Get
            ' Lazy creation means GetFieldDataFromSchedule can Add without a null check. It also
            ' covers instances built by DataContractSerializer, which does not run constructors or
            ' field initializers.
            If _baselineStartFields Is Nothing Then
                _baselineStartFields = New ObjectModel.ObservableCollection(Of ProjFieldData)
            End If
            Return _baselineStartFields
        End Get
        Set(value As ObjectModel.ObservableCollection(Of ProjFieldData))
            _baselineStartFields = value
            OnPropertyChanged("BaselineStartFields")
        End Set
    End Property

    <IgnoreDataMember>
    Public Property BaselineFinishFields As ObjectModel.ObservableCollection(Of ProjFieldData)
        Get
            If _baselineFinishFields Is Nothing Then
                _baselineFinishFields = New ObjectModel.ObservableCollection(Of ProjFieldData)
            End If
            Return _baselineFinishFields
        End Get
        Set(value As ObjectModel.ObservableCollection(Of ProjFieldData))
            _baselineFinishFields = value
            OnPropertyChanged("BaselineFinishFields")
        End Set
    End Property

    <IgnoreDataMember>
    Private _isPriorFileAvailable As Boolean
    ''' <summary>
    ''' Clearing this forces UsePriorFile off, so a file source cannot stay chosen once no file is
    ''' available.
    ''' </summary>
    Public Property IsPriorFileAvailable As Boolean
        Get
            Return _isPriorFileAvailable
        End Get
        Set(ByVal value As Boolean)
            _isPriorFileAvailable = value
            If value = False Then UsePriorFile = False
            OnPropertyChanged("IsPriorFileAvailable")
            OnPropertyChanged("PriorFileRadioEnabled")
        End Set
    End Property
    ''' <summary>
    ''' True only when period variances are included and a prior file is available. It has no
    ''' setter, so both source setters raise its change notification.
    ''' </summary>
    <IgnoreDataMember>
    Public ReadOnly Property PriorFileRadioEnabled As Boolean
        Get
            Return _includePrior AndAlso
                _isPriorFileAvailable
        End Get
    End Property

    ''' <summary>
    ''' The comparison project read by SetReportData when UsePriorFile is on. It must be assigned
    ''' before that method runs in file mode.
    ''' </summary>
    Private _priorProject As MSProject.Project 'Contains the project file for comparison when using a file for prior dates
    Protected Overrides Property PriorProject As MSProject.Project
        Get
            Return _priorProject
        End Get
        Set(value As MSProject.Project)
            _priorProject = value
        End Set
    End Property

    ''' <summary>
    ''' Sets report defaults and then loads the baseline field choices from the running Project
    ''' application.
    ''' </summary>
    Public Sub New(projectApp As Microsoft.Office.Interop.MSProject.Application, profileName As String,
                   viewWindow As ReportsView)

        MyBase.New(projectApp, profileName, viewWindow)

        Name = "Period/Baseline Variances"
        ExclusionTag = "{PBV}"
        ExcludeCompleted = True

        ' Must be assigned before GetFieldDataFromSchedule, which passes ProjectApp to
        ' ProjFieldDataList.
        Me.ProjectApp = projectApp

        GetFieldDataFromSchedule()

    End Sub

    ''' <summary>
    ''' Builds a map from regex to target list, with three regexes per side sharing one list. It
    ''' hands the map to ProjFieldDataList and calls GetDisplayNames. It then copies whatever the
    ''' lists hold into the observable collections and applies default IDs.
    ''' </summary>
    Public Sub GetFieldDataFromSchedule()

        Dim fieldList As New Dictionary(Of Regex, List(Of ProjFieldData))

        ' The pattern needs at least one digit, so pjTaskStart5 matches but pjTaskStart alone does
        ' not.
        Dim rBaselineStart As New Regex("^pjTaskStart[0-9]+$")
        Dim rBaselineFinish As New Regex("^pjTaskFinish[0-9]+$")
        Dim rDefaultBaselineStart As New Regex("^pjTaskBaselineStart$")
        Dim rDefaultBaselineFinish As New Regex("^pjTaskBaselineFinish$")
        ' Matches numbered baseline names such as pjTaskBaseline10Start. The plain
        ' pjTaskBaselineStart is matched by the pattern above.
        Dim rxBaselineStart As New Regex("^pjTaskBaseline[0-9]+Start$")
        Dim rxBaselineFinish As New Regex("^pjTaskBaseline[0-9]+Finish$")

        _baselineStartList = New List(Of ProjFieldData)
        _baselineFinishList = New List(Of ProjFieldData)

        fieldList.Add(rDefaultBaselineStart, _baselineStartList)
        fieldList.Add(rxBaselineStart, _baselineStartList)
        fieldList.Add(rBaselineStart, _baselineStartList)

        fieldList.Add(rDefaultBaselineFinish, _baselineFinishList)
        fieldList.Add(rxBaselineFinish, _baselineFinishList)
        fieldList.Add(rBaselineFinish, _baselineFinishList)

        Dim fields As New ProjFieldDataList(ProjectApp, fieldList)
        fields.GetDisplayNames()

        ' Added one at a time so each addition raises the collection's CollectionChanged
        ' notification.
        For Each pd In _baselineStartList
            BaselineStartFields.Add(pd)
        Next

        For Each pd In _baselineFinishList
            BaselineFinishFields.Add(pd)
        Next

        ' Must follow the copy, because the defaults are applied only when the collections are not
        ' empty.
        SetBaselineFieldDefaults()

    End Sub

    ''' <summary>
    ''' Assigns a default ID only when the current ID is unset (zero or less) and at least one
    ''' candidate field was found, so an ID restored from a profile is kept. It writes the backing
    ''' fields and raises the notifications by hand.
    ''' </summary>
    Private Sub SetBaselineFieldDefaults()
        'Start Field: Baseline, Finish Field: Baseline
        'Corresponds to both fields named "Baseline"
        If _baselineStartFieldID <= 0 AndAlso
            _baselineStartFields IsNot Nothing AndAlso
            _baselineStartFields.Count > 0 Then
            _baselineStartFieldID = 188743723
            OnPropertyChanged("BaselineStartFieldID")
        End If

        If _baselineFinishFieldID <= 0 AndAlso
                _baselineFinishFields IsNot Nothing AndAlso
                _baselineFinishFields.Count > 0 Then
            _baselineFinishFieldID = 188743724
            OnPropertyChanged("BaselineFinishFieldID")
        End If

    End Sub


    ''' <summary>
    ''' Returns the first failure in this order: no section chosen, no prior source chosen, prior
    ''' file check, prior field IDs, baseline field IDs. The function name doubles as the return
    ''' variable, so reaching End Function returns Success or the last valid result assigned. For
    ''' example, IncludePrior on with neither source chosen fails at the second check even if the
    ''' baseline settings are complete.
    ''' </summary>
    Public Overrides Function ValidateSettings() As ValidationResult

        ValidateSettings = ValidationResult.Success

        If IncludePrior = False And
            IncludeBaseline = False Then

            Return ValidationResult.Failure(
                $"{Name}: You must choose to include either Period or Baseline variances (or both) in the report.")

        End If

        If IncludePrior = True Then

            'Prior selected: must choose prior file or fields
            If UsePriorFile = False And
                UsePriorFields = False Then

                Return ValidationResult.Failure($"{Name}: You must choose whether the Period variance will use the " &
                                                     "prior file's forecast dates or the dates stored in this file's Prior Start/Finish fields.")

            End If

            If UsePriorFile = True Then

                ' The file check's result becomes the return value. When it is valid, the later
                ' checks still run and can replace it.
                ValidateSettings = ValidatePriorFile(PriorFileText)

                If ValidateSettings.IsValid = False Then
                    Exit Function
                End If

            End If

            If UsePriorFields = True Then

                ' Loads the profile on demand. SetReportData later reads the prior field IDs from
                ' it.
                If SettingsProfile Is Nothing Then SettingsProfile = Common.GetSettingsProfile()

                If SettingsProfile Is Nothing Then
                    ' The same message is used for a missing profile and for unset prior start or
                    ' finish field IDs.
                    ValidateSettings = ValidationResult.Failure(FailureMessages(4))
                ElseIf SettingsProfile.PriorStartFieldId <= 0 Or
                    SettingsProfile.PriorFinishFieldId <= 0 Then
                    ValidateSettings = ValidationResult.Failure(FailureMessages(4))
                End If

                If ValidateSettings.IsValid = False Then Exit Function

            End If

        End If

        If IncludeBaseline = True Then
            ' OrElse means either ID being zero or less fails. Both must be chosen because each
            ' variance pair needs both dates.
            If BaselineStartFieldID <= 0 OrElse BaselineFinishFieldID <= 0 Then
                Return ValidationResult.Failure($"{Name}: The Baseline Start and Baseline Finish fields must be selected.")
            End If

        End If

    End Function

    ''' <summary>
    ''' Filters the incoming rows, then for each task reads its current, baseline and prior dates
    ''' and truncates them to date only. It computes four day variances and appends the result and
    ''' its source row to Data.Tasks and Data.BaseTasks at matching positions.
    ''' </summary>
    Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)

        Dim oTask As MSProject.Task = Nothing
        Dim tCurrents As MSProject.Tasks = Nothing
        Dim oPrior As MSProject.Task = Nothing
        Dim tPriors As MSProject.Tasks = Nothing

        Try

            ' A fresh container on each call, so rerunning the report does not add to earlier
            ' results.
            Data = New VariancesData With {
                .Tasks = New List(Of VariancesTaskData),
                .BaseTasks = New List(Of Model.ReportTaskData)
            }

            ' The Tasks collections are fetched once outside the loop and released in Finally.
            If UsePriorFile Then
                tPriors = PriorProject.Tasks
            End If

            If UsePriorFields Then
                tCurrents = ThisProject.Tasks
            End If

            ' With no exclusion filter this is the caller's list itself. Each filter below builds
            ' a new list with ToList, so allTasks is never changed.
            Dim dataFiltered As List(Of ReportTaskData) = allTasks

            'Apply task filters from settings
            If excludeExclusions Then
                ' Substring test: a task whose exclusion field contains the tag anywhere is
                ' dropped.
                dataFiltered =
                    (From t As ReportTaskData In allTasks
                     Where Not t.ExcludeFieldValue.Contains(ExclusionTag)).ToList
            End If

            If ExcludeCompleted Then
                dataFiltered = dataFiltered.Where(Function(t) Not t.ActualFinish.HasValue).ToList()
            End If

            If ExcludeSummaries Then
                dataFiltered = dataFiltered.Where(Function(t) Not t.Summary).ToList()
            End If

            For Each row In dataFiltered

                Dim t1 As VariancesTaskData = VariancesTaskData.CreateFromBase(row)

                ' These stay Nothing when their section is off, which makes CalculateDateVariance
                ' return Nothing for those variances.
                Dim curPriorStart As Object = Nothing
                Dim curPriorFinish As Object = Nothing
                Dim t1BaselineStart As Object = Nothing
                Dim t1BaselineFinish As Object = Nothing

                'Current task object
                'set task dates to date only format for accurate comparison
                If Not IsDate(t1.Start) Then : t1.Start = Nothing
                Else : t1.Start = t1.Start.Date : End If

                ' Without truncation, times would give fractional variances. For example, 08:00
                ' against 17:00 on the same day would give -0.375 days instead of 0.
                If Not IsDate(t1.Finish) Then : t1.Finish = Nothing
                Else : t1.Finish = t1.Finish.Date : End If

                'Get current task - preliminary to getting baseline values
                If oTask IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oTask)
                ' The previous row's task object is released before the lookup. The Tasks
                ' collection is released right after the UniqueID lookup, so only oTask stays
                ' alive between rows.
                oTask = Nothing
                Dim rowTasks As MSProject.Tasks = ThisProject.Tasks
                oTask = rowTasks.UniqueID(CInt(t1.UID))
                Runtime.InteropServices.Marshal.ReleaseComObject(rowTasks)

                'Set the Baseline Start and Finish values
                If IncludeBaseline Then

                    ' Field values that are not dates become Nothing in the next step, so no
                    ' baseline variance is reported for them.
                    t1BaselineStart = oTask.GetField(BaselineStartFieldID)
                    t1BaselineFinish = oTask.GetField(BaselineFinishFieldID)

                    If Not IsDate(t1BaselineStart) Then : t1BaselineStart = Nothing
                    Else : t1BaselineStart = CDate(t1BaselineStart).Date : End If

                    If Not IsDate(t1BaselineFinish) Then : t1BaselineFinish = Nothing
                    Else : t1BaselineFinish = CDate(t1BaselineFinish).Date : End If

                End If

                If IncludePrior Then

                    ' Releases the previous row's prior task object so that a failed lookup below
                    ' cannot leave a stale task from an earlier row.
                    If oPrior IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oPrior)
                    oPrior = Nothing

                    'Set the Prior Start and Finish from either a file or prior fields
                    'Throwaway Try/Catch block in case prior ID doesn't exist
                    Try
                        ' If the lookup or a field read throws, for example when the UniqueID is
                        ' absent from the prior file, the Catch below swallows it. Prior values
                        ' not yet set stay Nothing, and the row is still reported.
                        If UsePriorFile Then
                            'Prior from prior file or prior project copy
                            oPrior = tPriors.UniqueID(CInt(t1.UID))

                            curPriorStart = oPrior.Start
                            curPriorFinish = oPrior.Finish

                        ElseIf UsePriorFields Then
                            'Prior from prior fields in current schedule
                            oPrior = tCurrents.UniqueID(CInt(t1.UID))

                            ' Uses the field IDs that ValidateSettings confirmed are positive.
                            curPriorStart = oPrior.GetField(SettingsProfile.PriorStartFieldId)
                            curPriorFinish = oPrior.GetField(SettingsProfile.PriorFinishFieldId)

                        End If

                        'When retrieving manual fields, missing data returns an empty string
                        If Not IsDate(curPriorStart) Then : curPriorStart = Nothing
                        Else : curPriorStart = CDate(curPriorStart).Date : End If

                        If Not IsDate(curPriorFinish) Then : curPriorFinish = Nothing
                        Else : curPriorFinish = CDate(curPriorFinish).Date : End If

                    Catch ex As Exception
                        If oPrior IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oPrior)
                        oPrior = Nothing
                    End Try

                End If

                'add value properties to task object
                t1.SetAdditionalProperties(curPriorStart, curPriorFinish, t1BaselineStart, t1BaselineFinish)

                ' Impact is computed against the current project using the min and max thresholds
                ' from ReportsSettings.
                t1.SetImpact(ThisProject,
                             ReportsSettings.TaskImpactMin,
                             ReportsSettings.TaskImpactMax)

                'Set variance property - compare current dates to prior/baseline dates
                t1.PriorStartVariance = CalculateDateVariance(t1.Start, t1.PriorStart)
                t1.PriorFinishVariance = CalculateDateVariance(t1.Finish, t1.PriorFinish)
                t1.BaselineStartVariance = CalculateDateVariance(t1.Start, t1.VarBaselineStart)
                t1.BaselineFinishVariance = CalculateDateVariance(t1.Finish, t1.VarBaselineFinish)

                ' Both lists grow together, so BaseTasks(i) is the source row of Tasks(i);
                ' SetOutlineFormatting relies on BaseTasks.
                Data.Tasks.Add(t1)
                Data.BaseTasks.Add(row)

            Next 'Data tasks/for loop

        Catch ex As Exception
            Throw
        Finally
            ' Releases the last row's task objects and the shared Tasks collections, whether the
            ' loop finished or threw.
            If oPrior IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oPrior)
            If tPriors IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(tPriors)
            If tCurrents IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(tCurrents)
            If oTask IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(oTask)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the report sheet and its three named tables and converts Data.Tasks into one
    ''' two-dimensional array per table. Excluded sections have their table's columns deleted. Each
    ''' remaining table is resized to the task count and filled, and then outline formatting is
    ''' applied if requested.
    ''' </summary>
    Public Overrides Sub RunReport(reportWorkbook As Excel.Workbook,
                       reportProgress As Action(Of String, Boolean))

        Dim rptWS As Excel.Worksheet = Nothing
        Dim rptTables As List(Of Excel.ListObject) = Nothing
        Dim rptRange As Excel.Range = Nothing

        Dim rngStartRow As Excel.Range = Nothing
        Dim rngStartCol As Excel.Range = Nothing
        Dim rngEndRow As Excel.Range = Nothing

        Try
            reportProgress.Invoke($"{Name} - Gathering template sheets and ranges...", True)

            ' Stops before touching the workbook when SetReportData produced no tasks.
            If Data Is Nothing OrElse
               Data.Tasks Is Nothing OrElse
               Data.Tasks.Count = 0 Then Exit Sub

            rptWS = GetReportSheet(reportWorkbook)
            If rptWS Is Nothing Then Exit Sub

            'new for lo naming
            Dim tableNames As New List(Of String)
            tableNames.Add(TABLENAME_INFO)
            tableNames.Add(TABLENAME_PERIOD)
            tableNames.Add(TABLENAME_BASELINE)

            ' All three tables must be found. Otherwise nothing is written, since the positional
            ' pairing with resultsSet depends on all three.
            rptTables = GetReportTables(rptWS, tableNames)
            If rptTables Is Nothing OrElse
                rptTables.Count <> tableNames.Count Then Exit Sub

            'Column lists: ReportColumnMapping(Property Name, Column Index)
            'Starting column index in the resultset and table can vary

            'Column index explaination:
            '1-based, so UID is equal to "Column 1 in the result array and/or on the report table

            'UID = Column 1
            'ID = Column 2
            'Total Slack = Column 3
            'Impact = Column 4
            'Table objects reflect the data columns in the table starting with the 5th column (UID, ID, TS, Imp
            'Table table result array is offset from the query column index by 2

            'Get common info table columns
            Dim infoColumns As New List(Of ReportColumnMapping)
            ' The integer is the column position in the array that ConvertListToArray builds from
            ' the named property.
            infoColumns.Add(New ReportColumnMapping("UID", 1))
            infoColumns.Add(New ReportColumnMapping("ID", 2))
            infoColumns.Add(New ReportColumnMapping("TotalSlackDisplay", 3))
            infoColumns.Add(New ReportColumnMapping("Impact", 4))
            infoColumns.Add(New ReportColumnMapping("Name", 5))
            infoColumns.Add(New ReportColumnMapping("DurationDisplay", 6))

            'get data to insert
            Dim resultsInfo(,) As Object
            Dim resultsPrior(,) As Object
            Dim resultsBaseline(,) As Object

            reportProgress.Invoke($"{Name} - Gathering contrast dates...", True)

            resultsInfo = Core.ExcelHelper.ConvertListToArray(Data.Tasks, infoColumns)

            If IncludePrior Then

                Dim priorColumns As New List(Of Model.ReportColumnMapping)

                priorColumns.Add(New ReportColumnMapping("Start", 1))
                priorColumns.Add(New ReportColumnMapping("Finish", 2))
                priorColumns.Add(New ReportColumnMapping("PriorStart", 3))
                priorColumns.Add(New ReportColumnMapping("PriorFinish", 4))
                priorColumns.Add(New ReportColumnMapping("PriorStartVariance", 5))
                priorColumns.Add(New ReportColumnMapping("PriorFinishVariance", 6))

                resultsPrior = Core.ExcelHelper.ConvertListToArray(Data.Tasks, priorColumns)

            Else

                resultsPrior = Nothing
                ' Deletes every sheet column the period table spans, which removes the table and
                ' anything else in those columns. The matching results entry stays Nothing, so the
                ' loop skips index 1.
                rptTables(1).Range.EntireColumn.Delete()

            End If

            If IncludeBaseline Then

                Dim baselineColumns As New List(Of Model.ReportColumnMapping)

                baselineColumns.Add(New ReportColumnMapping("Start", 1))
                baselineColumns.Add(New ReportColumnMapping("Finish", 2))
                baselineColumns.Add(New ReportColumnMapping("VarBaselineStart", 3))
                baselineColumns.Add(New ReportColumnMapping("VarBaselineFinish", 4))
                baselineColumns.Add(New ReportColumnMapping("BaselineStartVariance", 5))
                baselineColumns.Add(New ReportColumnMapping("BaselineFinishVariance", 6))

                resultsBaseline = Core.ExcelHelper.ConvertListToArray(Data.Tasks, baselineColumns)

            Else

                resultsBaseline = Nothing
                ' Deletes every sheet column the baseline table spans. Index 2 then holds Nothing
                ' and is skipped in the loop.
                rptTables(2).Range.EntireColumn.Delete()

            End If
            '/get data arrays


            reportProgress.Invoke($"{Name} - Inserting report data...", True)

            'populate tables with specific columns
            'Same order/number of tables as infoColumns, resultsPrior, and resultsBaseline
            'Prior table is omitted if IncludePrior False, Baseline table omitted if Baseline False, both in separate block above
            Dim resultsSet As New List(Of Object(,))
            ' Positions must match rptTables: Nothing at a position means that table was deleted
            ' above.
            resultsSet.Add(resultsInfo)
            resultsSet.Add(resultsPrior)
            resultsSet.Add(resultsBaseline)

            For i = 0 To rptTables.Count - 1

                If resultsSet(i) Is Nothing Then Continue For

                Dim rptTable As Excel.ListObject = rptTables(i)

                If rptRange IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rptRange)
                rptRange = Nothing
                ' Spans from the header row down one row per task, keeping the table's width. For
                ' example, a header in row 4 with 25 tasks and 6 columns starting at column 2
                ' gives rows 4 to 29 and columns 2 to 7.
                rptRange = rptWS.Range(rptWS.Cells(rptTable.Range.Row, rptTable.Range.Column),
                                       rptWS.Cells(rptTable.Range.Row + Data.Tasks.Count,
                                                   rptTable.Range.Column + rptTable.Range.Columns.Count - 1))

                ' The table is resized before PopulateTableData so that the target range is part
                ' of the table.
                rptTable.Resize(rptRange)
                PopulateTableData(rptTables(i), resultsSet(i), rptWS, rptRange)

                rptTable.Range.Columns.ColumnWidth = 150
                rptTable.Range.Columns.AutoFit()

                rptTable = Nothing

            Next

            'If Project Excel sheet is in outline formatting, add outline classes to matching task rows in the report table
            If ApplyOutlineFormatting Then
                ' The first table is the info table. Rows are matched through its "Task Name"
                ' column against Data.BaseTasks.
                Core.ExcelReportHelper.SetOutlineFormatting(rptTables.First, "Task Name", Data.BaseTasks)
            End If

            ' Sent with an empty message and False only after every table has been written.
            reportProgress.Invoke("", False)


        Catch ex As Exception
            Throw
        Finally
            ' Releases every range, table and sheet reference still held, including on the early
            ' Exit Sub paths, because Finally runs for those too.
            If rptRange IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rptRange)
            If rngStartRow IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rngStartRow)
            If rngStartCol IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rngStartCol)
            If rngEndRow IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rngEndRow)
            If rptTables IsNot Nothing Then
                For Each rptTable In rptTables
                    If rptTable IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(rptTable)
                    End If
                Next
            End If
            If rptWS IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(rptWS)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the signed day difference, or Nothing if either value is not a date. Because callers
    ''' pass date-only values, the result is whole. For example, a current date three days after the
    ''' comparison date gives 3, and one two days before gives -2.
    ''' </summary>
    Private Function CalculateDateVariance(currentDate As Object, compareDate As Object) As Object
        If Not IsDate(currentDate) OrElse
            Not IsDate(compareDate) Then Return Nothing
        Dim curDateBase As Date = currentDate
        Dim compareDateBase As Date = compareDate
        Return (curDateBase - compareDateBase).TotalDays
    End Function

End Class 'VariancesReport
End Namespace
