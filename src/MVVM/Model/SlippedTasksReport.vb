Imports Microsoft.Office.Interop
Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View

Namespace MVVM.Model
''' <summary>
''' Report class populating and inserting slipped task data into a report template.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<DataContract(Name:="SlippedTasksReport")>
Public Class SlippedTasksReport
    Inherits Report(Of SlippedTasksData)

    '   STATIC (SHARED) MEMBERS - report constants
    Public Const TABLENAME As String = "SlippedTasks"
    ''' <summary>
    ''' Matches the three progress messages RunReport sends with True (gathering, inserting, final
    ''' formatting), so keep it in step if stages are added or removed.
    ''' </summary>
    Const STEPS As Integer = 3

    '   CONSTRUCTORS
    Public Sub New(ByVal projectApp As Microsoft.Office.Interop.MSProject.Application, ByVal profileName As String, ByVal viewWindow As ReportsView)
        MyBase.New(projectApp, profileName, viewWindow)
        Name = "Slipped Tasks"
        ' Tasks whose exclude field contains this tag are left out of the report when exclusions
        ' are applied in SetReportData.
        ExclusionTag = "{SLT}"
    End Sub


    '   REPORT DATA PROPERTIES
    Private _Data As SlippedTasksData
    ''' <summary>
    ''' Kept out of the data contract, so slip data is never serialized with the report settings and
    ''' must be rebuilt by SetReportData before each run.
    ''' </summary>
    <IgnoreDataMember>
    Public Overrides Property Data() As SlippedTasksData
        Get
            Return _Data
        End Get
        Set(ByVal value As SlippedTasksData)
            _Data = value
        End Set
    End Property

    <IgnoreDataMember>
    Protected Overrides ReadOnly Property StepCount() As Integer
        Get
            Return STEPS
        End Get
    End Property


    '   SETTINGS VALIDATION
    Private _ExclusionTag As String
    Public Overrides Property ExclusionTag() As String
        Get
            Return _ExclusionTag
        End Get
        Set(ByVal value As String)
            _ExclusionTag = value
        End Set
    End Property

    Public Overrides Function ValidateSettings() As ValidationResult
        ' This report has no settings of its own to check. Its slip tests need the Status Date,
        ' without which SetReportData builds no data and the sheet would look like no task slipped.
        Return ValidateStatus()
    End Function


    '   COMPILE SLIPPED TASK DATA
    ''' <summary>
    ''' Identifies tasks through the project schedule that have slipped from the current project baseline
    ''' and stores relevant data to 'SlippedTasksData' object.
    ''' </summary>
    Public Overrides Sub SetReportData(ByVal allTasks As List(Of ReportTaskData), ByVal excludeExclusions As Boolean)

        Try
            'Get project data date
            Dim projectDatadate As Date
            ' StatusDate comes back as an Object and may not hold a date. When it does not parse,
            ' the method exits and Data keeps whatever it held before, so RunReport sees Nothing
            ' on a first run and inserts nothing.
            If Date.TryParse(ThisProject.StatusDate.ToString(), projectDatadate) = False Then

                Exit Sub
            End If

            'Restrict task data args to just workTasks
            Dim tasksOnly As List(Of ReportTaskData) = allTasks.Where(Function(t As ReportTaskData) t.Summary = False).ToList

            'Set to exclusion filtered tasks, else pass all tasks
            Dim exclusionFlteredTasks As List(Of ReportTaskData)
            If excludeExclusions Then
                ' The match is a case-sensitive substring test, so a field such as "Hold {SLT}" is
                ' excluded but "{slt}" is not.
                exclusionFlteredTasks = tasksOnly.Where(Function(t As ReportTaskData) Not t.ExcludeFieldValue.Contains(ExclusionTag)).ToList
            Else
                exclusionFlteredTasks = tasksOnly
            End If

            'Check for baselined tasks that either:
            '   - have not started, but were baselined to start by the data date
            '   - started later than their baseline start and have not finished
            '   - have not finished, but were baselined to finish by the data date
            Dim slippedTasks As List(Of ReportTaskData) = exclusionFlteredTasks.Where(Function(t As ReportTaskData) t.BaselineStart IsNot Nothing _
                                                     AndAlso t.BaselineFinish IsNot Nothing _
                                                     AndAlso ((t.BaselineStart <= projectDatadate AndAlso t.ActualStart Is Nothing) _
                                                             OrElse ((t.ActualStart IsNot Nothing AndAlso t.ActualStart > t.BaselineStart) AndAlso t.ActualFinish Is Nothing) _
                                                             OrElse (t.BaselineFinish <= projectDatadate AndAlso t.ActualFinish Is Nothing))).ToList
            'Set report data.
            Me.Data = New SlippedTasksData
            ' The list starts empty so RunReport's count check ends the run quietly when no task
            ' slipped.
            Me.Data.Slips = New List(Of SlipTaskData)

            'Set CAM percent complete field id (-1 if not set)
            Dim camValue As Integer = -1
            ' Only a positive field id is passed on. Otherwise -1 tells SetAdditionalProperties
            ' that no CAM percent complete field is configured.
            If Me.SettingsProfile IsNot Nothing AndAlso Me.SettingsProfile.CamPcFieldId > 0 Then camValue = CInt(Me.SettingsProfile.CamPcFieldId)


            For Each slippedTask As ReportTaskData In slippedTasks
                Dim slip As SlipTaskData = SlipTaskData.CreateFromBase(slippedTask)
                slip.SetAdditionalProperties(ThisProject, camValue, ReportsSettings.TasksAtRishThreshold, ReportsSettings.TaskImpactMin, ReportsSettings.TaskImpactMax)

                'Add to report data
                Me.Data.Slips.Add(slip)
            Next

        Catch ex As Exception

            Throw

        End Try

    End Sub


    '   INSERT and FORMAT REPORT DATA
    ''' <summary>
    ''' Runs tasks required to complete report. Populates provided 'reportWorkbook' with relevant data and formatting.
    ''' </summary>
    ''' <param name="reportWorkbook">The file or 'Workbook' object to which data will be inserted.</param>
    ''' <param name="reportProgress">'Action' to execute that provides information related to report function progress.</param>
    Public Overrides Sub RunReport(ByVal reportWorkbook As Microsoft.Office.Interop.Excel.Workbook, ByVal reportProgress As Action(Of String, Boolean))

        'Declare Ranges and other runtime variables
        Dim reportSheet As Excel.Worksheet = Nothing, reportTable As Excel.ListObject = Nothing, commentsColumn As Excel.Range = Nothing, datesColumn As Excel.Range = Nothing

        Try
            'Validate report data was obtained
            reportProgress.Invoke($"{Me.Name} - Gathering template sheets and ranges...", True)
            ' With no slips the template table is left exactly as it was, and the status bar is
            ' not reset.
            If Me.Data Is Nothing OrElse Me.Data.Slips Is Nothing OrElse Me.Data.Slips.Count = 0 Then Exit Sub

            'Get report sheet object from source workbook
            reportSheet = GetReportSheet(reportWorkbook)
            '   Exit sub if reportSheet is Nothing
            If reportSheet Is Nothing Then Exit Sub


            '   GET TABLE RANGE OBJECTS FROM SHEET
            'List of table names located on 'reportSheet' that will be returned.
            Dim tableNames As New List(Of String) From {SlippedTasksReport.TABLENAME}
            Dim tablesToSearch As List(Of Excel.ListObject) = GetReportTables(reportSheet, tableNames)

            '   Set report table
            reportTable = tablesToSearch.FirstOrDefault()
            '   Exit sub if 'data table object' is missing
            If reportTable Is Nothing Then Exit Sub


            '   INSERT REPORT DATA ARRAY INTO ROW
            '   Create array...must be formatted Object(,) as required by Excel
            Dim columnMapping As List(Of ReportColumnMapping) = New List(Of ReportColumnMapping) From {
                            New ReportColumnMapping("UID", 1),
                            New ReportColumnMapping("ID", 2),
                            New ReportColumnMapping("CoreIssue", 3),
                            New ReportColumnMapping("Name", 4),
                            New ReportColumnMapping("Start", 5),
                            New ReportColumnMapping("Finish", 6),
                            New ReportColumnMapping("BaselineStart", 7),
                            New ReportColumnMapping("BaselineFinish", 8),
                            New ReportColumnMapping("ActualStart", 9),
                            New ReportColumnMapping("ActualFinish", 10),
                            New ReportColumnMapping("TotalSlackDisplay", 11),
                            New ReportColumnMapping("Impact", 12),
                            New ReportColumnMapping("TaskAtRiskText", 13),
                            New ReportColumnMapping("SlipVariance", 14),
                            New ReportColumnMapping("SlipType", 15)
                        }

            reportProgress.Invoke($"{Me.Name} - Inserting report data...", True)
            ' The numbers in the mapping set each value's column in the array, so they must follow
            ' the column order of the template table.
            Dim dataArray As Object(,) = ExcelHelper.ConvertListToArray(Of SlipTaskData)(Me.Data.Slips, columnMapping)
            Dim rowCount As Long = dataArray.GetLength(0)
            Dim columnCount As Long = dataArray.GetLength(1)

            '   Resize table to fit data (plus header row) and insert data
            Dim tableRange As Excel.Range = reportTable.Range.Resize(rowCount + 1, columnCount)
            ' The resize is anchored at the table's current top-left cell. For example, 4 slips
            ' and 15 mapped columns give 5 rows (header plus data) by 15 columns.
            reportTable.Resize(tableRange)
            PopulateTableData(reportTable, dataArray, reportSheet, tableRange)
            reportTable.Range.Columns.ColumnWidth = 150
            reportTable.Range.Columns.AutoFit()

            'Final format adjustments
            reportProgress.Invoke($"{Me.Name} - Performing final report sheet formatting...", True)
            '   Format 'Comments' column contents (if 'Comments' column exists) for readability
            If ExcelHelper.RangeExists(reportSheet, "Comments") AndAlso reportTable.DataBodyRange IsNot Nothing Then
                ' The named range Comments is optional. Its last cell serves as the format source
                ' for the rows below it.
                commentsColumn = DirectCast(reportSheet.Range("Comments"), Excel.Range)
                'Get the bottom anchor cell thru indexing the 'Cells' object...ugly formatting but late binding doesn't support extension methods.
                datesColumn = CType(commentsColumn.Cells(commentsColumn.Cells.Count), Excel.Range)

                'Calculate last row of the table's data body
                Dim lastRow As Long = reportTable.DataBodyRange.Row + reportTable.DataBodyRange.Rows.Count - 1
                ' For example, a data body starting on row 5 with 4 rows gives lastRow = 8, so
                ' formatting is painted from the anchor cell down to row 8 in the same column.
                ExcelHelper.PaintFormatting(datesColumn, reportSheet.Range(datesColumn, reportSheet.Cells(lastRow, datesColumn.Column)))
            End If

            'Report complete. Resetting statusbar
            reportProgress.Invoke("", False)

        Catch ex As Exception

            ' Rethrowing keeps the original stack trace, and the Finally block still releases the
            ' COM references.
            Throw

        Finally
            'Release COM objects
            If commentsColumn IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(commentsColumn)
            ' Each reference is released only if it was obtained, since a failure can occur before
            ' any of them are assigned.
            If datesColumn IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(datesColumn)
            If reportTable IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportTable)
            If reportSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)

        End Try

    End Sub


End Class
End Namespace
