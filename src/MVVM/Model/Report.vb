Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.ViewModel.CalendarMgmtViewModel
Imports ScheduleAssistant.MVVM.ViewModel.ReportsViewModel
Imports ScheduleAssistant.MVVM.ViewModel.SettingsViewModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports System.Windows.Forms

Namespace MVVM.Model
''' <summary>
''' Only IsSelected and Name are data members. Their names and the contract name "Report" must stay
''' the same for saved selections to load.
''' </summary>
<ComVisible(False), ClassInterface(ClassInterfaceType.None), DataContract(Name:="Report")>
Public MustInherit Class Report(Of T)
    Inherits ScheduleAssistant.Core.ObservableObject
    Implements IReport
#Region "Constructor"

    Public Sub New(projectApp As MSProject.Application, profileName As String, viewWindow As ReportsView)
        ' Setting IsEnabled here selects nothing, because IsSelected and the remembered flag both
        ' start False.
        Me.IsEnabled = True
        Me.ProjectApp = projectApp
        ' The active project is captured once, and a different project becoming active later does
        ' not change ThisProject.
        Me.ThisProject = projectApp.ActiveProject
        Me.ProfileName = profileName
        Me.ViewWindow = viewWindow
    End Sub
#End Region

#Region "Fields"

    ''' <summary>
    ''' Local backing Field for the <see cref="IsSelected"/> Property
    ''' </summary>
    Private _isSelected As Boolean

    ''' <summary>
    ''' Local backing Field for the <see cref="IsEnabled"/> Property
    ''' </summary>
    Private _isEnabled As Boolean

    ''' <summary>
    ''' Local backing field for the WasSelectedBeforeDisable Property
    ''' </summary>
    Private _WasSelectedBeforeDisable As Boolean

    ''' <summary>
    ''' Local backing field for the Name Property
    ''' </summary>
    Private _Name As String

    ''' <summary>
    '''Local backing field for the ProjectApp Property
    ''' </summary>
    Private _ProjectApp As MSProject.Application

    ''' <summary>
    ''' Local backing field for the ThisProject Property
    ''' </summary>
    Private _ThisProject As Project

    ''' <summary>
    ''' Local backing field for the ProfileName Property
    ''' </summary>
    Private _ProfileName As String

    ''' <summary>
    ''' Local backing field for the ReportsSettings Property
    ''' </summary>
    Private _ReportsSettings As ReportsViewModel.ReportsSettings

    ''' <summary>
    ''' Local backing field for the SettingsProfile Property
    ''' </summary>
    Private _SettingsProfile As SettingsProfile

    ''' <summary>
    ''' Local backing field for the ViewWindow Property
    ''' </summary>
    Private _ViewWindow As ReportsView

    ''' <summary>
    ''' Local backing field for the ReportPeriod Property
    ''' </summary>
    Private _ReportPeriod As String

    ''' <summary>
    ''' Local backing field for the PriorReportPeriod Property
    ''' </summary>
    Private _PriorReportPeriod As String

#End Region

#Region "Properties"
#Region "Serialized"

    ''' <summary>
    ''' Whether this Report is selected
    ''' </summary>
    ''' <remarks>This Property IS serialized</remarks>
    <DataMember(Name:="IsSelected", Order:=1)>
    Public Property IsSelected() As Boolean Implements IReport.IsSelected
        Get
            Return Me._isSelected
        End Get
        Set(value As Boolean)
            Me._isSelected = value
            ' Raised on every set, even when the value does not change.
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    ''' <summary>
    ''' The Report's name.
    ''' </summary>
    ''' <remarks>This Property IS serialized</remarks>
    <DataMember(Name:="Name", Order:=2)>
    Public Property Name() As String Implements IReport.Name
        Get
            Return Me._Name
        End Get
        Set(value As String)
            ' Unlike IsSelected and IsEnabled, a change of Name raises no notification.
            Me._Name = value
        End Set
    End Property

#End Region

#Region "Unserialized"
    ''' <summary>
    ''' Whether this Report is enabled.
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property IsEnabled() As Boolean Implements IReport.IsEnabled
        Get
            Return Me._isEnabled
        End Get
        Set(value As Boolean)
            ' Disabling a selected report deselects it and remembers that it was selected.
            ' Enabling it again restores the selection once and clears the flag. A report that was
            ' unselected when disabled stays unselected. The flag is not serialized, so it lasts
            ' only for this instance.
            Me._isEnabled = value

            ' Select this report and/or save the selected state based on enabled
            If value = False And Me.IsSelected = True Then

                ' Set WasSelectedBeforeDisable to resave the selection state when the Report is selected again
                Me.WasSelectedBeforeDisable = True
                ' Deselect the Report
                Me.IsSelected = False
            ElseIf value = True And Me.IsSelected = False And Me.WasSelectedBeforeDisable = True Then

                ' Select the Report
                Me.IsSelected = True
                ' Reset WasSelectedBeforeDisable
                Me.WasSelectedBeforeDisable = False
            End If

            ' IsSelected has already raised its own notification before this one.
            OnPropertyChanged("IsEnabled")
        End Set
    End Property

    ''' <summary>
    ''' Whether this Report was selected before it was disabled
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Private Property WasSelectedBeforeDisable() As Boolean
        Get
            Return Me._WasSelectedBeforeDisable
        End Get
        Set(value As Boolean)
            Me._WasSelectedBeforeDisable = value
        End Set
    End Property

    ''' <summary>
    ''' The MS Project application of this instance
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property ProjectApp() As MSProject.Application Implements IReport.ProjectApp
        Get
            Return Me._ProjectApp
        End Get
        Set(value As MSProject.Application)
            Me._ProjectApp = value
        End Set
    End Property

    ''' <summary>
    ''' The Project of this instance
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property ThisProject() As Project Implements IReport.ThisProject
        Get
            Return Me._ThisProject
        End Get
        Set(value As Project)
            Me._ThisProject = value
        End Set
    End Property

    ''' <summary>
    ''' The name of the Settings Profile of this instance
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property ProfileName() As String Implements IReport.ProfileName
        Get
            Return Me._ProfileName
        End Get
        Set(value As String)
            Me._ProfileName = value
        End Set
    End Property

    ''' <summary>
    ''' The ReportsSettings Model of this instance
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property ReportsSettings() As ReportsSettings Implements IReport.ReportsSettings
        Get
            Return Me._ReportsSettings
        End Get
        Set(value As ReportsSettings)
            Me._ReportsSettings = value
        End Set
    End Property

    ''' <summary>
    ''' The SettingsProfile Model of this instance
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property SettingsProfile() As SettingsProfile Implements IReport.SettingsProfile
        Get
            Return Me._SettingsProfile
        End Get
        Set(value As SettingsProfile)
            Me._SettingsProfile = value
        End Set
    End Property

    ''' <summary>
    ''' The ReportsView of this instance
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property ViewWindow() As ReportsView Implements IReport.ViewWindow
        Get
            Return Me._ViewWindow
        End Get
        Set(value As ReportsView)
            Me._ViewWindow = value
        End Set
    End Property

    ''' <summary>
    ''' The unique identifier of the report period
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property ReportPeriod() As String Implements IReport.ReportPeriod
        Get
            Return Me._ReportPeriod
        End Get
        Set(value As String)
            Me._ReportPeriod = value
        End Set
    End Property

    ''' <summary>
    ''' The unique identifier of the prior report period
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public Property PriorReportPeriod() As String Implements IReport.PriorReportPeriod
        Get
            Return Me._PriorReportPeriod
        End Get
        Set(value As String)
            Me._PriorReportPeriod = value
        End Set
    End Property

    ''' <summary>
    ''' Whether this Report has Data to fill a report with
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public ReadOnly Property HasData As Boolean Implements IReport.HasData
        Get
            ' For a value-type T this is always True, since a value type is never Nothing.
            Return Data IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The unique identifier of the report period, suitable for sorting or comparison
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Public ReadOnly Property ReportPeriodSortKey As Long
        Get
            ' Set the default value as 0
            Dim SortKey As Long = 0

            ' Check that the ReportPeriod isn't empty and when the Weeks indicator is
            ' removed from the string it can be converted to a Long
            If Not String.IsNullOrEmpty(Me.ReportPeriod) AndAlso
                    IsNumeric(Me.ReportPeriod.Replace("-W", "")) Then

                ' Check if the ReportPeriod includes the "-W"
                If Me.ReportPeriod.Contains("-W") Then

                    ' A value with no "-W" gets 99 appended, so it sorts after every weekly value
                    ' with the same numeric prefix, whose last two digits hold a week number. For
                    ' example, "202403-W1" gives 20240301, "202403-W12" gives 20240312 and
                    ' "202403" gives 20240399.
                    Select Case Me.ReportPeriod.Length

                        ' If it includes a week but only has one digit,
                        ' add a zero before it so that it sorts correctly
                        Case 9

                            ' A 9-character value has a single week digit. Replacing "-W" with "0"
                            ' pads it to two digits, so "202403-W1" becomes 20240301 and sorts
                            ' before "202403-W12" (20240312).
                            SortKey = CLng(Me.ReportPeriod.Replace("-W", "0"))

                        ' Other lengths just drop the marker, which leaves two-digit weeks as the
                        ' last two digits.
                        Case Else

                            ' Default behavior: if it includes weeks
                            ' Cast as a long and assign
                            SortKey = CLng(Me.ReportPeriod.Replace("-W", ""))

                    End Select
                Else

                    ' If it doesn't include weeks:
                    ' Add 99 as a suffix so that ISO dates sort correctly
                    SortKey = CLng(Me.ReportPeriod & "99")
                End If
            End If

            ' The key is 0 when ReportPeriod is empty or is not numeric once "-W" is removed, so
            ' such periods sort ahead of every valid one.
            Return SortKey
        End Get
    End Property

#End Region
#End Region

#Region "Methods"
    ''' <summary>
    ''' Resizes the table to its header row plus one row per data row, then writes data below the
    ''' header. If table or data is Nothing, or data has no elements, nothing is changed and
    ''' newRange keeps the value it came in with. Example: a table whose header starts at B3, given
    ''' 5×4 data, becomes B3:E8 and the data goes to B4:E8. A smaller data set shrinks the table the
    ''' same way.
    ''' </summary>
    Public Sub PopulateTableData(table As Excel.ListObject, data As Object(,), parentSheet As Excel.Worksheet, ByRef newRange As Excel.Range)
        ' Check inputs aren't nothing
        If table IsNot Nothing AndAlso
           data IsNot Nothing AndAlso
           data.Length > 0 Then

            ' Assign shortnames for dimensions
            Dim RowCount As Integer = data.GetLength(0)
            Dim ColumnCount As Integer = data.GetLength(1)

            ' Build the range to match the data
            newRange = parentSheet.Range(parentSheet.Cells(table.Range.Row, table.Range.Column),
                                         parentSheet.Cells(table.Range.Row + RowCount, table.Range.Column + ColumnCount - 1))

            ' Add rows to the table
            table.Resize(newRange)

            ' Add data to the table
            table.Range.Offset(1, 0).Resize(RowCount, ColumnCount).Value = data

        End If

    End Sub

    ''' <summary>
    ''' Gets the failure message for a failure of this Report
    ''' </summary>
    ''' <param name="failureType">The <see cref="FailureTypes"/> of this failure.</param>
    ''' <returns>The failure message, prefixed with the Report's name</returns>
    Public Function FailureMessages(failureType As Integer) As String
        ' Members without a case here, and integers outside FailureTypes, fall through to the
        ' generic message at the end.
        Select Case failureType

            Case FailureTypes.PriorFileNotGiven
                Return Me.Name + ": The Prior File must be provided on the 'Report Settings' page."

            Case FailureTypes.PriorFileDoesNotExist
                Return Me.Name + ": The selected prior file is invalid. " +
                       "It may have been moved, renamed, or deleted. " +
                       "Please use the Browse button to select a new file."

            Case FailureTypes.InvalidPriorFileExtension
                Return Me.Name + ": The selected prior file is invalid. " +
                       "It is not a Microsoft Project file. " +
                       "Please use the Browse button to select a new file."

            Case FailureTypes.InvalidPriorDateFieldSettings
                Return Me.Name + ": The Settings Profile does not have valid Prior Start or Prior Finish fields set. " +
                       "Please open the Schedule Assistant Settings and verify your Settings Profile."

            Case FailureTypes.MissingMainSettingsFile
                Return Me.Name + ": The Settings Profile could not be found. " +
                       "Please open the Schedule Assistant Settings and verify your Settings Profile."

            Case FailureTypes.NoCustomColumnsSelected
                Return Me.Name + ": A custom column must be selected to include if requested."

            Case FailureTypes.InvalidCalendarData
                Return Me.Name + ": The calendar data file could not be accessed. Please try importing a new calendar."

            Case FailureTypes.InvalidStatusDate
                Return Me.Name + ": The Status Date of this file is not valid. Please try setting one."

            Case FailureTypes.CalendarNotWideEnough
                Return Me.Name + ": The calendar data does not cover the full range of this project's dates. " +
                       "Please try importing a new calendar with a wider date range."

            Case Else ' Something else broke.
                Return Me.Name + ": The report could not be run."
        End Select

    End Function

    ''' <summary>
    ''' Members are numbered from 0 in declaration order, and FailureMessages receives them as
    ''' Integer.
    ''' </summary>
    Protected Enum FailureTypes
        PriorFileNotGiven
        PriorFileDoesNotExist
        InvalidPriorFileExtension
        MissingMainSettingsFile
        InvalidPriorDateFieldSettings
        StartLessThanFinish
        MissingStatusDate
        FuturePeriodsNotConsecutive
        NoCustomColumnsSelected
        InvalidCalendarData
        InvalidStatusDate
        CalendarNotWideEnough
    End Enum

    Public Function ValidateStatus() As ValidationResult
        ' Validates that the project Status Date is a valid date
        Dim Result As ValidationResult = ValidationResult.Success

        ' Check that the status date can be parsed to a valid date
        Dim ValidStatusDate As Date
        ' StatusDate is turned into text and parsed with the current culture, so any value whose
        ' text is not a date fails.
        If Not Date.TryParse(CStr(Me.ThisProject.StatusDate), ValidStatusDate) Then

            Result = ValidationResult.Failure(FailureMessages(FailureTypes.InvalidStatusDate))

        End If

        Return Result
    End Function

    Public Function ValidatePriorFile(priorFileText As String) As ValidationResult
        Dim Result As ValidationResult = ValidationResult.Success()

        ' The checks run in order (blank, missing, wrong extension), and only the first failure is
        ' returned.
        If String.IsNullOrWhiteSpace(priorFileText) Then
            Result = ValidationResult.Failure(FailureMessages(FailureTypes.PriorFileNotGiven))
            Return Result
        ElseIf Not File.Exists(priorFileText) Then
            Result = ValidationResult.Failure(FailureMessages(FailureTypes.PriorFileDoesNotExist))
            Return Result
        Else
            Try
                ' Takes the extension from the path: "C:\plans\a.mpp" gives ".mpp".
                Dim PriorExtension As String = Path.GetExtension(priorFileText)
                ' Lower-casing first means ".MPP" is accepted as well.
                If PriorExtension.ToLower <> ".mpp" Then
                    Result = ValidationResult.Failure(FailureMessages(FailureTypes.InvalidPriorFileExtension))
                    Return Result
                End If
            Catch ex As Exception
                ' Any exception while working out the extension is reported as a missing file
                ' rather than as a wrong extension.
                Result = ValidationResult.Failure(FailureMessages(FailureTypes.PriorFileDoesNotExist))
                Return Result
            End Try
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Validates the calendar file
    ''' </summary>
    ''' <param name="projectStart">Earliest date in the vis_Task table</param>
    ''' <param name="projectFinish">Latest date in the vis_Task table</param>
    ''' <returns></returns>
    Public Function ValidateUserCalendar(projectStart As Date, projectFinish As Date) As ValidationResult

        Dim Result As ValidationResult = ValidationResult.Success()

        ' Read the calendar data file
        Dim CalendarDataFile As FileInfo
        Try
            ' Path.Combine throws when ProfileName is Nothing or the path has invalid characters,
            ' and that is reported as unreadable calendar data.
            CalendarDataFile = New FileInfo(Path.Combine(Common.AppDataBasePath, ProfileName, "7.xml"))
        Catch ex As Exception
            Result = ValidationResult.Failure(FailureMessages(FailureTypes.InvalidCalendarData))
            Return Result
        End Try

        Dim CalendarSettings As New CalendarSettings
        Try
            ' Any failure to read or parse the file gives the same InvalidCalendarData result.
            CalendarSettings = CalendarSettings.Read(CalendarDataFile)
            ' Read gives Nothing when no calendar has been imported.
            If CalendarSettings Is Nothing Then Return ValidationResult.Failure(FailureMessages(FailureTypes.InvalidCalendarData))
        Catch ex As Exception
            Result = ValidationResult.Failure(FailureMessages(FailureTypes.InvalidCalendarData))
            Return Result
        End Try

        ' Takes the Start of the first monthly entry whose range contains the project start,
        ' comparing dates without the time of day. When no entry matches, FirstOrDefault yields
        ' Date.MinValue, not Nothing.
        Dim MinDate As Object = (From cal As CalendarDataMonthly In CalendarSettings.CalendarMonthly
                                 Where cal.Start.Date <= projectStart.Date And cal.Finish.Date >= projectStart.Date
                                 Select cal.Start).FirstOrDefault

        ' Does the same for the project finish date. Only the entries containing the two end dates
        ' are examined.
        Dim MaxDate As Object = (From cal As CalendarDataMonthly In CalendarSettings.CalendarMonthly
                                 Where cal.Start.Date <= projectFinish.Date And cal.Finish.Date >= projectFinish.Date
                                 Select cal.Finish).FirstOrDefault

        ' The Nothing checks guard the Object variables. The Date.MinValue checks catch the case
        ' where no entry matched.
        If MinDate Is Nothing OrElse
            MaxDate Is Nothing OrElse
            MinDate = Date.MinValue OrElse
            MaxDate = Date.MinValue Then

            Result = ValidationResult.Failure(FailureMessages(FailureTypes.CalendarNotWideEnough))
        End If

        ' The settings are stored even when validation failed. The base UserCalendarSettings
        ' setter discards them, so only an override keeps the value.
        Me.UserCalendarSettings = CalendarSettings

        Return Result

    End Function

    ''' <summary>
    ''' Gets the worksheet of the report template which this report fills
    ''' </summary>
    ''' <param name="reportWorkbook">The loaded instance of the report workbook template.</param>
    ''' <returns>The report worksheet, or nothing, if the template does not contain this report</returns>
    Public Function GetReportSheet(reportWorkbook As Excel.Workbook) As Excel.Worksheet Implements IReport.GetReportSheet
        ' Any failure, including a missing sheet or a Nothing workbook, shows a warning and
        ' returns Nothing, so callers must check for Nothing before using the result.
        Try
            Dim ReportSheet As String
            ' A name containing both "/" and "Variances" maps to the single "Variances" sheet.
            ' Every other report uses the sheet with its own name.
            If Me.Name.Contains("/") And Me.Name.Contains("Variances") Then

                ' Specific block for the Variances report
                ReportSheet = "Variances"
            Else

                ' Default behavior
                ReportSheet = Me.Name
            End If

            ' Get the report worksheet
            Return DirectCast(reportWorkbook.Sheets(ReportSheet), Excel.Worksheet)

        Catch ex As Exception

            ' Report sheet not found, show a message to the user, then skip.
            ScheduleAssistant.Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The template worksheet for the '{0}' report was not found. " +
                                "The report will not be run.",
                                Me.Name),
                                "OBTEREL Schedule Assistant",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning), Nothing)

            ' Skip to the next Report
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Gets the List objects for each table requested for the report
    ''' </summary>
    ''' <param name="reportSheet">The worksheet where a report's tables live.</param>
    ''' <param name="tableNames">The list of tables to retrieve from a report worksheet</param>
    ''' <returns>The list of loaded tables, or Nothing, if the table names are invalid or the reportsheet doesn't contain them</returns>
    Public Function GetReportTables(reportSheet As Excel.Worksheet, tableNames As List(Of String)) As List(Of Excel.ListObject) Implements IReport.GetReportTables
        ' First, check that the report sheet and the table names aren't Nothing
        ' And actually has a length

        ' Check ObjectInput for validity
        If (reportSheet Is Nothing) OrElse
            (reportSheet.ListObjects Is Nothing) OrElse
            (reportSheet.ListObjects.Count = 0) OrElse
            (tableNames Is Nothing) OrElse
            (tableNames.Count = 0) Then

            ' Nothing is returned here without a message, unlike the missing-table case below.
            Return Nothing
        End If

        ' Create list object for output.
        Dim Output As New List(Of Excel.ListObject)

        ' Loop through each name, adding the List Objects one by one to the output list.
        For Each tableName As String In tableNames
            Try
                ' Tables are returned in tableNames order, and a repeated name adds the same table
                ' twice. The first missing name discards any tables already found.
                Output.Add(reportSheet.ListObjects.Item(tableName))
            Catch ex As Exception
                ' Table not found, show a message to the user, then skip.
                ScheduleAssistant.Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The template's table for the '{0}' report was not found. ",
                                    Me.Name) + String.Format("The '{0}' sheet should have a table named '{1}'. ", Me.Name, tableName) +
                                    "The report will not be run.",
                                    "OBTEREL Schedule Assistant",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning), Nothing)

                ' Kill the loop at the first failure
                Return Nothing
            End Try
        Next

        ' Return the resulting list object
        Return Output

    End Function

    ''' <summary>
    ''' Gets the charts for a report
    ''' </summary>
    ''' <param name="reportSheet">The worksheet where a report's charts live.</param>
    ''' <param name="chartNames">The list of charts to retrieve from a report worksheet.</param>
    ''' <returns>The list of loaded charts, or Nothing, if the chart names are invalid or do not exist in the report sheet.</returns>
    Public Function GetReportCharts(reportSheet As Excel.Worksheet, chartNames As List(Of String)) As List(Of Excel.Chart)
        ' First, check that the report sheet and the chart names aren't Nothing
        ' And actually has a length

        ' Check ObjectInput for validity
        If (reportSheet Is Nothing) OrElse
            (reportSheet.ChartObjects Is Nothing) OrElse
            (reportSheet.ChartObjects.Count = 0) OrElse
            (chartNames Is Nothing) OrElse
            (chartNames.Count = 0) Then

            ' Nothing is returned here without a message, unlike the missing-chart case below.
            Return Nothing
        End If

        ' Create list object for output.
        Dim Output As New List(Of Excel.Chart)

        ' Loop through each name, adding the charts one by one to the output list.
        For Each chartName As String In chartNames
            Try
                ' Adds the Chart inside each ChartObject, in chartNames order. The first missing
                ' name discards any charts already found.
                Output.Add(reportSheet.ChartObjects(chartName).Chart)
            Catch ex As Exception
                ' Chart not found, show a message to the user, then skip.
                ScheduleAssistant.Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The template's chart for the '{0}' report was not found. ",
                                    Me.Name) + String.Format("The '{0}' sheet should have a chart named '{1}'. ", Me.Name, chartName) +
                                    "The report will not be run.",
                                    "OBTEREL Schedule Assistant",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning), Nothing)

                ' Kill the loop at the first failure
                Return Nothing
            End Try
        Next

        ' Return the resulting list object
        Return Output

    End Function

#End Region
#Region "MustOverrides"

    ''' <summary>
    ''' Validates the Report Settings page
    ''' </summary>
    ''' <returns>The result of the validation, with the error messages if it fails.</returns>
    Public MustOverride Function ValidateSettings() As ValidationResult Implements IReport.ValidateSettings

    ''' <summary>
    ''' Runs the report on the MS Project file
    ''' </summary>
    ''' <param name="reportWorkbook">The loaded instance of the report workbook template.</param>
    ''' <param name="reportProgress">The method which handles incrementing progress bars and showing the statuses.</param>
    Public MustOverride Sub RunReport(reportWorkbook As Excel.Workbook, reportProgress As Action(Of String, Boolean)) Implements IReport.RunReport

    ''' <summary>
    ''' The data to fill the report with
    ''' </summary>
    Public MustOverride Property Data() As T

    ''' <summary>
    ''' Assigns values from the full list of ReportTaskData
    ''' to the ReportData portion of a Report
    ''' </summary>
    ''' <param name="allTasks">The values from which to assign
    ''' values.</param>
    ''' <param name="excludeExclusions">Whether this report should exclude
    ''' tasks at the end of the chain from the results.</param>
    Public MustOverride Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean) Implements IReport.SetReportData

    ''' <summary>
    ''' The Exclusion Tag of the Project's sub-folder.
    ''' </summary>
    Public MustOverride Property ExclusionTag() As String Implements IReport.ExclusionTag


#End Region

#Region "Virtuals"

    ''' <summary>
    ''' The number of progress steps this report adds to a run. Each report overrides it.
    ''' </summary>
    <IgnoreDataMember>
    Protected Overridable ReadOnly Property StepCount As Integer Implements IReport.StepCount
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The user calendar settings
    ''' </summary>
    Public Overridable Property UserCalendarSettings As CalendarSettings Implements IReport.UserCalendarSettings
        Get
            ' The base class stores nothing, so a derived report must override this to keep
            ' calendar settings, including those assigned by ValidateUserCalendar.
            Return Nothing
        End Get
        Set(value As CalendarSettings)
        End Set
    End Property

    ''' <summary>
    ''' The Prior MS Project file for this report
    ''' </summary>
    ''' <remarks>This Property is NOT serialized</remarks>
    <IgnoreDataMember>
    Protected Overridable Property PriorProject As Project Implements IReport.PriorProject
        Get
            ' The base always returns Nothing and ignores assignments.
            Return Nothing
        End Get
        Set
        End Set
    End Property

#End Region

End Class
End Namespace
