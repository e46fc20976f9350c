' Lets a user import a monthly calendar and an optional weekly calendar from an Excel workbook,
' validate them, keep them in bindable lists and persist them per profile, and export the held
' lists back into a new workbook. Import runs on a background STA thread: it opens the file in a
' separate Excel instance, validates and sorts the Monthly sheet, and loads it into
' CalendarMonthly. It then validates the Weekly sheet against that newly loaded monthly data
' before saving both. Export runs on the thread that executes its command, builds a workbook with
' headed Monthly and Weekly sheets, and leaves it open on success. LoadCalendar and SaveCalendar
' move the lists to and from a CalendarSettings data contract stored in the active profile's
' settings file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Windows.Forms
Imports ScheduleAssistant.Core
Imports Excel = Microsoft.Office.Interop.Excel

Namespace MVVM.ViewModel
Public Class CalendarMgmtViewModel
    Inherits ObservableObject

    ''' <summary>
    ''' Sheet names that import requires in the chosen workbook and that CreateWorkbook gives the
    ''' exported sheets; changing one changes both the accepted file layout and the exported one.
    ''' </summary>
    Private Const MONTHSHEET As String = "Monthly"
    Private Const WEEKSHEET As String = "Weekly"

    ''' <summary>
    ''' Used only as the caption of the message boxes this view model shows.
    ''' </summary>
    Private _title As String = "Calendar Management"
    Private _calendarMonthly As List(Of CalendarDataMonthly)
    Private _calendarWeekly As List(Of CalendarDataWeekly)
    Private _currentProfileName As String
    ''' <summary>
    ''' True when no monthly rows are held; set by LoadCalendar and cleared after a successful
    ''' import.
    ''' </summary>
    Private _calendarNotLoaded As Boolean
    ''' <summary>
    ''' Set to True before the import thread starts and reset by that thread, so it stays True for
    ''' the whole import, including failed runs.
    ''' </summary>
    Private _isImporting As Boolean
    Private _settings As CalendarSettings
    ''' <summary>
    ''' Holds the filter for the import or export in progress; each path creates and registers a new
    ''' one right after Excel starts and revokes it in its Finally block.
    ''' </summary>
    Private _messageFilter As ExcelOleMessageFilter
    Private _ViewWindow As View.CalendarMgmtView

    ''' <summary>
    ''' Reads the add-in's current profile on every access, so the folder follows the profile active
    ''' at the moment of a load or save, not the CurrentProfileName captured in the constructor.
    ''' </summary>
    Private Shared ReadOnly Property SettingsFilePath() As String
        Get
            Return Path.Combine(Common.AppDataBasePath, AddinModule.CurrentInstance.CurrentProfileName)
        End Get
    End Property

    Private Shared ReadOnly Property SettingsFileName() As String
        Get
            Return "7.xml"
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile() As FileInfo
        Get
            ' Built fresh on each access from the profile folder and the fixed file name;
            ' LoadCalendar reads this file and SaveCalendar writes it.
            Return New FileInfo(Path.Combine(CalendarMgmtViewModel.SettingsFilePath, CalendarMgmtViewModel.SettingsFileName))
        End Get
    End Property


    Public Property ViewWindow As View.CalendarMgmtView
        Get
            Return _ViewWindow
        End Get
        Set(value As View.CalendarMgmtView)
            _ViewWindow = value
        End Set
    End Property

    Public Property CalendarNotLoaded As Boolean
        Get
            Return _calendarNotLoaded
        End Get
        Set(value As Boolean)
            _calendarNotLoaded = value
            ' Raises change notification so the view can react when there is no monthly calendar
            ' to show.
            OnPropertyChanged("CalendarNotLoaded")
        End Set
    End Property

    Public Property CurrentProfileName As String
        Get
            Return _currentProfileName
        End Get
        Set(value As String)
            _currentProfileName = value
            OnPropertyChanged("CurrentProfileName")
        End Set
    End Property

    Public Property ImportCommand As RelayCommand

    Public Property ExportCommand As RelayCommand

    Public Property CalendarMonthly() As List(Of CalendarDataMonthly)
        Get
            Return _calendarMonthly
        End Get
        Set(ByVal value As List(Of CalendarDataMonthly))
            _calendarMonthly = value
            Me.OnPropertyChanged("CalendarMonthly")
        End Set
    End Property

    Public Property CalendarWeekly() As List(Of CalendarDataWeekly)
        Get
            Return _calendarWeekly
        End Get
        Set(ByVal value As List(Of CalendarDataWeekly))
            _calendarWeekly = value
            Me.OnPropertyChanged("CalendarWeekly")
        End Set
    End Property

    ''' <summary>
    ''' Set from the import thread as well as from the thread that runs the import command, since
    ''' ImportCalendar_Threaded clears it when it finishes.
    ''' </summary>
    Public Property IsImporting As Boolean
        Get
            Return _isImporting
        End Get
        Set(value As Boolean)
            _isImporting = value
            OnPropertyChanged("IsImporting")
        End Set
    End Property

    ''' <summary>
    ''' Loads the saved calendar before creating the commands, so CalendarMonthly, CalendarWeekly
    ''' and CalendarNotLoaded already hold the saved state when construction ends.
    ''' </summary>
    Public Sub New(viewWindow As View.CalendarMgmtView)

        Me.ViewWindow = viewWindow
        CurrentProfileName = AddinModule.CurrentInstance.CurrentProfileName
        LoadCalendar()

        ' Commands
        ImportCommand = New RelayCommand(Sub(calendar As Object) ImportCalendar())
        ' Both commands ignore their parameter; import hands its work to a new thread, while
        ' export runs on whichever thread executes the command.
        ExportCommand = New RelayCommand(Sub(calendar As Object) ExportCalendar())

    End Sub

#Region "Import"

    ''' <summary>
    ''' Asks for a workbook and starts the import only when the path is non-blank and the file
    ''' exists. Canceling the dialog or picking a missing file returns without touching IsImporting.
    ''' </summary>
    Private Sub ImportCalendar()

        Dim fileName As String = GetCalendarFileName()

        If String.IsNullOrWhiteSpace(fileName) OrElse Not File.Exists(fileName) Then Exit Sub

        IsImporting = True

        Dim thread As New Thread(Sub() ImportCalendar_Threaded(fileName))
        ' Office COM automation and OLE message filters work on single-threaded apartment threads,
        ' so the apartment must be set before Start.
        thread.SetApartmentState(ApartmentState.STA)
        ' A background thread does not keep the process alive if the application exits mid-import.
        thread.IsBackground = True
        thread.Start()

    End Sub

    ''' <summary>
    ''' Checks every data row of the Weekly sheet in the order the sheet has after being sorted
    ''' here, and returns the first failure or Success. It needs CalendarMonthly to hold the monthly
    ''' rows being imported, because each month's last week is compared with that list. The sort is
    ''' applied to the open workbook, which the importer then reads row by row, so the rows it loads
    ''' are in the order validated here.
    ''' </summary>
    Private Function ValidateWeeklySheetData(sheet As Excel.Worksheet) As ValidationResult

        Dim lastResult As ValidationResult = ValidationResult.Success
        ' Last non-empty cell in column A, found by jumping up from the sheet's bottom row; row 1
        ' is the header, so a value below 2 means no data rows.
        Dim lastRow As Long = sheet.Cells(sheet.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
        Dim columns As New Dictionary(Of String, Integer) From {
            {"YYYYMM", 1},
            {"Week", 2},
            {"Start", 3},
            {"Finish", 4}
        }
        Dim rowValue As Long
        Dim yyyymm As Long
        Dim strYYYYMM As String
        Dim strRowWeek As String
        Dim strStart As String
        Dim strFinish As String
        Dim currentWeek As Long
        Dim currentRowMonth As String = ""
        Dim nextRowMonth As String
        Dim priorRowMonth As String = ""
        Dim isMonthValue As Boolean = False
        Dim currentStartDate As Date
        Dim currentFinishDate As Date
        Dim nextStartDate As Date
        Dim nextFinishDate As Date?
        Dim lastFinishDate As Date
        ' Collects the parsed rows for the second pass, which checks continuity between weeks and
        ' against the monthly calendar.
        Dim weeklyDataList As New List(Of CalendarDataWeekly)
        Dim monthlyData As List(Of CalendarDataMonthly)
        Dim DataWeeklyRow As CalendarDataWeekly

        If lastRow < 2 Then
            lastResult = ValidationResult.Failure($"No calendar data was found on sheet '{sheet.Name}'. " &
                    "Please check the format and contents of the selected file and try again.")
            Return lastResult
        End If

        ' Sort by YYYYMM
        sheet.Sort.SortFields.Clear()
        ' The sort keys start at row 1, but Header is set to xlYes below, so the header row stays
        ' in place; rows are ordered by YYYYMM, then by Week within a month.
        sheet.Sort.SortFields.Add2(Key:=sheet.Range(sheet.Cells(1, columns("YYYYMM")), sheet.Cells(lastRow, columns("YYYYMM"))), SortOn:=Excel.XlSortOn.xlSortOnValues, Order:=Excel.XlSortOrder.xlAscending, DataOption:=Excel.XlSortDataOption.xlSortNormal)
        sheet.Sort.SortFields.Add2(Key:=sheet.Range(sheet.Cells(1, columns("Week")), sheet.Cells(lastRow, columns("Week"))), SortOn:=Excel.XlSortOn.xlSortOnValues, Order:=Excel.XlSortOrder.xlAscending, DataOption:=Excel.XlSortDataOption.xlSortNormal)

        With sheet.Sort
            ' Sorting the whole used range moves complete rows, keeping each row's Start and
            ' Finish with its period.
            .SetRange(sheet.UsedRange)
            .Header = Excel.XlYesNoGuess.xlYes
            .MatchCase = False
            .Orientation = Excel.XlSortOrientation.xlSortColumns
            .SortMethod = Excel.XlSortMethod.xlPinYin
            .Apply()
        End With

        For i As Long = 2 To lastRow

            ' priorRowMonth carries the previous row's month into this pass; on the first row it
            ' is still empty, so the month-change rules apply.
            If Not String.IsNullOrWhiteSpace(currentRowMonth) Then priorRowMonth = currentRowMonth
            ' rowValue takes the week parsed on the previous row; on the first row that is still
            ' zero.
            If Not String.IsNullOrWhiteSpace(currentWeek) Then rowValue = currentWeek

            strYYYYMM = sheet.Cells(i, columns("YYYYMM")).Value.ToString.Trim
            strRowWeek = sheet.Cells(i, columns("Week")).value.ToString.Trim
            strStart = sheet.Cells(i, columns("Start")).Value.ToString.Trim
            strFinish = sheet.Cells(i, columns("Finish")).Value.ToString.Trim

            ' All four cells must parse before any other rule runs; the first row that fails is
            ' reported by its sheet row number.
            If Not Long.TryParse(strYYYYMM, yyyymm) _
                OrElse Not Long.TryParse(strRowWeek, currentWeek) _
                OrElse Not Date.TryParse(strStart, currentStartDate) _
                OrElse Not Date.TryParse(strFinish, currentFinishDate) Then

                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{WEEKSHEET}'. " &
                    "The 'YYYYMM' and 'Week' values must be numeric and the Start/Finish values must be recognizable dates. " &
                    "Please check the format and contents of the selected file and try again.")
                Return lastResult
            End If

            If strYYYYMM.Length <> 6 Then
                isMonthValue = False
            Else
                ' Rearranges a six-character period into month/1/year text for IsDate, so 202401
                ' becomes 01/1/2024; a period of any other length fails the month rule.
                currentRowMonth = strYYYYMM.Substring(4, 2) & "/1/" & strYYYYMM.Substring(0, 4)
                isMonthValue = IsDate(currentRowMonth)
            End If

            If Not isMonthValue Then
                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i}. " &
                    "The 'YYYYMM' value must correspond to a valid month period (e.g. '202401' for 'January 2024').")
                Return lastResult
            End If

            ' Within one month weeks must step by one, so week 2 after week 1 of 202401 passes and
            ' week 3 after week 1 fails. When the month changes, the first week must be 1. A
            ' Finish equal to its Start is allowed here, unlike on the Monthly sheet.
            If priorRowMonth = currentRowMonth AndAlso currentWeek - rowValue <> 1 Then
                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i}. " &
                    "The 'Week' value must increment by one for each week in a month. " &
                    "Please check the format and contents of the selected file and try again.")
                Return lastResult
            ElseIf priorRowMonth <> currentRowMonth AndAlso currentWeek <> 1 Then
                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i}. " &
                    "The 'Week' value must start at 1 for each month. " &
                    "Please check the format and contents of the selected file and try again.")
                Return lastResult
            ElseIf currentFinishDate < currentStartDate Then
                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{WEEKSHEET}'. " &
                    "The Start date cannot be greater than the Finish date of a given period.")
                Return lastResult
            End If

            ' When the month changes it must advance exactly one calendar month: 202412 to 202501
            ' gives a DateDiff of 1 and passes, while 202401 to 202403 gives 2 and fails.
            If Not String.IsNullOrWhiteSpace(currentRowMonth) _
                AndAlso Not String.IsNullOrWhiteSpace(priorRowMonth) _
                AndAlso priorRowMonth <> currentRowMonth _
                AndAlso DateDiff(DateInterval.Month, CDate(priorRowMonth), CDate(currentRowMonth)) <> 1 Then

                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{WEEKSHEET}'. " &
                    "The 'YYYYMM' value must increment one monthly period at a time in order.")
                Return lastResult
            End If

            weeklyDataList.Add(New CalendarDataWeekly() With {
                .YYYYMM = yyyymm,
                .Week = currentWeek,
                .Start = currentStartDate,
                .Finish = currentFinishDate
            })

        Next

        ' The list holds at least one row here, because lastRow is at least 2 and any row that
        ' failed returned before being added.
        lastFinishDate = weeklyDataList.First.Finish

        ' Validate that the weekly calendar's monthly period and finish dates match the monthly calendar data
        For i As Integer = 1 To weeklyDataList.Count - 1

            ' Weeks must be contiguous: a week finishing on 1/7/2024 must be followed by one
            ' starting on 1/8/2024; a gap or overlap of any size fails.
            If (DateDiff(DateInterval.Day, lastFinishDate, weeklyDataList(i).Start) <> 1) Then

                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found for period " &
                    $"'{weeklyDataList(i).YYYYMM} - Week {weeklyDataList(i).Week}' on sheet '{WEEKSHEET}'. " &
                    $"The Finish date of {lastFinishDate} defined in the previous period must " &
                    $"be 1 day before the Start date of {weeklyDataList(i).Start}.")
                Return lastResult
            End If

            ' Marks the last week of a month, either the final row or a row whose next row has
            ' another period. Its Finish is compared with the row for the same YYYYMM in whatever
            ' CalendarMonthly holds at the time of the call.
            If i = weeklyDataList.Count - 1 OrElse weeklyDataList(i).YYYYMM <> weeklyDataList(i + 1).YYYYMM Then
                yyyymm = weeklyDataList(i).YYYYMM
                currentFinishDate = weeklyDataList(i).Finish
                monthlyData = CalendarMonthly
                nextFinishDate = monthlyData.FirstOrDefault(Function(t) t.YYYYMM = yyyymm)?.Finish

                ' A month missing from CalendarMonthly yields no value and is not checked, so
                ' weekly months outside the monthly calendar pass this rule.
                If nextFinishDate.HasValue AndAlso nextFinishDate <> currentFinishDate Then

                    lastResult = ValidationResult.Failure(
                        $"Invalid calendar data found for period " &
                        $"'{yyyymm} - Week {weeklyDataList(i).Week}' on sheet {WEEKSHEET}. " &
                        "The finish date defined for the final week of this period does " &
                        $"not match the finish date defined for the same period on '{MONTHSHEET}'.")
                    Return lastResult

                End If

            End If

            lastFinishDate = weeklyDataList(i).Finish

        Next

        Return lastResult

    End Function


    ''' <summary>
    ''' Checks every data row of the Monthly sheet after sorting the sheet by period, and returns
    ''' the first failure or Success. Periods must be six-digit months that advance one month at a
    ''' time, each Finish must be later than its Start, and each Start must be one day after the
    ''' prior Finish. As with the weekly check, the sort changes the open workbook that the importer
    ''' reads afterwards.
    ''' </summary>
    Private Function ValidateMonthlySheetData(sheet As Excel.Worksheet) As ValidationResult

        Dim lastResult As ValidationResult = ValidationResult.Success

        Dim lastRow As Long = sheet.Cells(sheet.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
        Dim columns As New Dictionary(Of String, Integer) From {
            {"YYYYMM", 1},
            {"Start", 2},
            {"Finish", 3}
        }
        Dim currentRowMonth As String = ""
        Dim priorRowMonth As String = ""
        Dim strYYYYMM As String
        Dim strStart As String
        Dim strFinish As String
        Dim yyyymm As Long
        Dim monthStart As Date
        Dim monthFinish As Date
        Dim lastFinishDate As Date
        Dim isMonthValue As Boolean
        Dim dataList As New List(Of CalendarDataMonthly)

        If lastRow < 2 Then
            lastResult = ValidationResult.Failure($"No calendar data was found on sheet '{sheet.Name}'. " &
                    "Please check the format and contents of the selected file and try again.")
            Return lastResult
        End If

        ' Sort by YYYYMM
        sheet.Sort.SortFields.Clear()
        sheet.Sort.SortFields.Add2(Key:=sheet.Range(sheet.Cells(1, columns("YYYYMM")), sheet.Cells(lastRow, columns("YYYYMM"))), SortOn:=Excel.XlSortOn.xlSortOnValues, Order:=Excel.XlSortOrder.xlAscending, DataOption:=Excel.XlSortDataOption.xlSortNormal)

        With sheet.Sort
            .SetRange(sheet.UsedRange)
            .Header = Excel.XlYesNoGuess.xlYes
            .MatchCase = False
            .Orientation = Excel.XlSortOrientation.xlSortColumns
            .SortMethod = Excel.XlSortMethod.xlPinYin
            .Apply()
        End With

        For i As Long = 2 To lastRow

            If Not String.IsNullOrWhiteSpace(currentRowMonth) Then priorRowMonth = currentRowMonth

            strYYYYMM = sheet.Cells(i, columns("YYYYMM")).Value.ToString.Trim
            strStart = sheet.Cells(i, columns("Start")).Value.ToString.Trim
            strFinish = sheet.Cells(i, columns("Finish")).Value.ToString.Trim

            ' The length check runs before any parsing, so a period that is not six characters is
            ' reported with the column A message rather than the numeric one.
            isMonthValue = Not String.IsNullOrWhiteSpace(strYYYYMM) AndAlso strYYYYMM.Length = 6

            If isMonthValue Then
                currentRowMonth = strYYYYMM.Substring(4, 2) & "/1/" & strYYYYMM.Substring(0, 4)
                isMonthValue = IsDate(currentRowMonth)
            End If

            If Not isMonthValue Then
                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{MONTHSHEET}'. " &
                    "Column A must contain the YYYYMM period (e.g. '202401' for January 2024).")
                Return lastResult
            End If

            If Not Long.TryParse(strYYYYMM, yyyymm) OrElse Not Date.TryParse(strStart, monthStart) OrElse Not Date.TryParse(strFinish, monthFinish) Then

                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{MONTHSHEET}'. " &
                    "The 'YYYYMM' value must be numeric and the Start/Finish values must be recognizable dates. " &
                    "Please check the format and contents of the selected file and try again.")
                Return lastResult
            End If

            ' Unlike weekly rows, a Finish equal to its Start fails here.
            If monthFinish <= monthStart Then

                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{MONTHSHEET}'. " &
                    "The Start date cannot be greater than or equal to the Finish date of a given period.")
                Return lastResult
            End If

            ' If the two month values are valid, make sure they are consecutive (we don't want to skip a month)
            If Not String.IsNullOrWhiteSpace(currentRowMonth) _
                AndAlso Not String.IsNullOrWhiteSpace(priorRowMonth) _
                AndAlso DateDiff(DateInterval.Month, CDate(priorRowMonth), CDate(currentRowMonth)) <> 1 Then

                ' This rule has no same-month exemption, so a repeated period gives a DateDiff of
                ' 0 and fails; each month may appear only once.
                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found on row {i} on sheet '{MONTHSHEET}'. " &
                    "The 'YYYYMM' value must increment one monthly period at a time in order.")
                Return lastResult
            End If

            dataList.Add(New CalendarDataMonthly() With {
                .YYYYMM = yyyymm,
                .Start = monthStart,
                .Finish = monthFinish
            })

        Next

        ' The sheet sort already ordered the rows; the parsed list is also ordered by period
        ' before the continuity pass.
        dataList = dataList.OrderBy(Function(t) t.YYYYMM).ToList

        lastFinishDate = dataList.First.Finish

        ' Validate that the period start and finish dates are consecutive
        For i As Integer = 1 To dataList.Count - 1

            ' A month finishing on 1/28/2024 must be followed by one starting on 1/29/2024, so
            ' consecutive periods have no gap and no overlap.
            If (DateDiff(DateInterval.Day, lastFinishDate, dataList(i).Start) <> 1) Then

                lastResult = ValidationResult.Failure(
                    $"Invalid calendar data found for period '{dataList(i).YYYYMM}' on sheet '{MONTHSHEET}'. " &
                    $"The Finish date of {lastFinishDate} defined in the previous period must " &
                    $"be 1 day before the Start date of {dataList(i).Start}.")
                Return lastResult
            End If
            lastFinishDate = dataList(i).Finish

        Next

        Return lastResult

    End Function

    ''' <summary>
    ''' Returns whatever path the shared file dialog yields for an Excel file; ImportCalendar treats
    ''' a blank result as a cancel.
    ''' </summary>
    Private Function GetCalendarFileName() As String

        Dim filterText As String = "Microsoft Excel Files (*.xls*)|*.xls*"
        Dim dialogTitle As String = "Please select the Calendar file to import."
        GetCalendarFileName = Core.Message.GetUserFile(Me.ViewWindow, dialogTitle, filterText, 1, "")

    End Function


    ''' <summary>
    ''' Runs on the STA import thread. Every exit after Excel starts, including the early exits for
    ''' a missing Monthly sheet or failed validation, passes through the Finally block. That block
    ''' closes the workbook without saving, quits Excel, revokes the filter, releases the COM
    ''' objects and clears IsImporting; only a run that reaches the end shows the success message.
    ''' </summary>
    Private Sub ImportCalendar_Threaded(fileName As String)

        ' Starts a separate Excel instance for this import, which the Finally block quits.
        Dim excelApp As Excel.Application = CreateObject("Excel.Application")

        Dim excelWorkbook As Excel.Workbook = Nothing
        Dim excelWorkbooks As Excel.Workbooks = Nothing
        Dim excelSheets As Excel.Sheets = Nothing
        Dim excelSheet As Excel.Worksheet = Nothing

        Dim Success As Boolean = False
        Dim hasWeeklySheet As Boolean = False

        If excelApp Is Nothing Then

            Dim msg As String = "Microsoft Excel is not installed or otherwise unaccessible. " &
                "Please ensure Excel is available and try again."
            ' This exit comes before the Try block, so IsImporting is cleared here rather than in
            ' the Finally block.
            Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, Me._title, MessageBoxButtons.OK, MessageBoxIcon.Warning), Me.ViewWindow)
            IsImporting = False
            Exit Sub

        End If

        ' Registered before the first workbook call and revoked in the Finally block.
        _messageFilter = New ExcelOleMessageFilter(excelApp)
        _messageFilter.Register()

        ' The lists held before the import, used to restore memory when weekly validation fails or
        ' an exception occurs.
        Dim previousMonthly As List(Of CalendarDataMonthly) = CalendarMonthly
        Dim previousWeekly As List(Of CalendarDataWeekly) = CalendarWeekly
        Try
            excelWorkbooks = excelApp.Workbooks
            excelWorkbook = excelWorkbooks.Open(fileName)

            ' A workbook without a Monthly sheet is rejected before any data is read; the Finally
            ' block still closes it.
            If Not ExcelHelper.SheetExists(excelWorkbook, MONTHSHEET) Then

                Dim msg As String = String.Format("The Excel file you selected did not have the required sheet named '{0}'. " &
                "Please check that you selected the right file and try again.", MONTHSHEET)
                Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, Me._title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), Me.ViewWindow)
                Exit Sub

            End If

            ' A Weekly sheet whose used range spans one row or fewer counts as absent. The weekly
            ' calendar is then set to Nothing and saved that way, replacing any saved weekly data.
            hasWeeklySheet = ExcelHelper.SheetExists(excelWorkbook, WEEKSHEET) AndAlso
                (excelWorkbook.Sheets(WEEKSHEET).UsedRange.Rows.Count > 1)

            excelSheets = excelWorkbook.Sheets
            excelSheet = CType(excelSheets.Item(MONTHSHEET), Excel.Worksheet)

            ' Validation sorts the Monthly sheet in place, so the loop below reads the rows in
            ' sorted order.
            Dim result As ValidationResult = ValidateMonthlySheetData(excelSheet)
            If Not result.IsValid Then

                ' Shows the first validation failure; CalendarMonthly has not been changed yet at
                ' this point.
                result.Show(Me.ViewWindow, Me._title)
                Exit Sub

            End If

            Dim monthlyList As New List(Of CalendarDataMonthly)
            With excelSheet

                ' Finds the last row again by the same column A rule the validator used, so the
                ' same rows are read.
                Dim lastMonthlyRow As Long = .Cells(.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                Dim monthRow As Long = 2

                While monthRow <= lastMonthlyRow

                    Dim monthItem = New CalendarDataMonthly()

                    ' Cell values are converted implicitly to the property types; every row here
                    ' has already passed validation.
                    monthItem.YYYYMM = .Cells(monthRow, 1).Value
                    monthItem.Start = .Cells(monthRow, 2).Value
                    monthItem.Finish = .Cells(monthRow, 3).Value

                    monthlyList.Add(monthItem)

                    monthRow += 1

                End While

            End With
            ' Assigned before weekly validation, which compares month-end weeks against
            ' CalendarMonthly and therefore sees the newly imported rows rather than the saved
            ' ones.
            CalendarMonthly = monthlyList

            If hasWeeklySheet Then

                excelSheet = excelSheets.Item(WEEKSHEET)
                result = ValidateWeeklySheetData(excelSheet)

                ' If this fails, CalendarMonthly is set back to its previous rows and SaveCalendar
                ' is not reached, so memory and the settings file keep the previous calendar.
                If Not result.IsValid Then

                    CalendarMonthly = previousMonthly
                    result.Show(Me.ViewWindow, Me._title)
                    Exit Sub

                End If

                Dim weeklyList As New List(Of CalendarDataWeekly)
                With excelSheet

                    Dim lastWeeklyRow As Long = .Cells(.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                    Dim weekRow As Long = 2

                    While weekRow <= lastWeeklyRow

                        Dim weekItem = New CalendarDataWeekly()

                        weekItem.YYYYMM = .Cells(weekRow, 1).value
                        ' The Week cell is converted to the UInteger property; the validator has
                        ' already required it to be numeric and to start at 1 in each month.
                        weekItem.Week = .Cells(weekRow, 2).value
                        weekItem.Start = .Cells(weekRow, 3).value
                        weekItem.Finish = .Cells(weekRow, 4).value
                        weeklyList.Add(weekItem)

                        weekRow += 1

                    End While

                End With
                CalendarWeekly = weeklyList

            Else

                ' Without usable weekly data the weekly calendar is cleared, and SaveCalendar then
                ' stores it that way.
                CalendarWeekly = Nothing

            End If

            ' Reached only after both sheets pass validation; every earlier exit leaves the
            ' settings file as it was.
            SaveCalendar()
            CalendarNotLoaded = False

            Success = True

        Catch ex As Exception
            ' An exception, including one from SaveCalendar, restores both in-memory lists; the
            ' settings file is not rewritten here.
            CalendarMonthly = previousMonthly
            CalendarWeekly = previousWeekly
            Dim errLogger As New ErrorLogger(Me.ViewWindow)
            errLogger.LogException(ex, False)
        Finally

            ' Closing with False means the in-place sort done during validation is never saved to
            ' the chosen file.
            If excelWorkbook IsNot Nothing Then excelWorkbook.Close(False)
            If excelApp IsNot Nothing Then excelApp.Quit()
            _messageFilter.Revoke()

            ' Releases run in reverse order of acquisition, children before the application,
            ' dropping this code's references to the Excel objects it obtained.
            If excelSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelSheet)
            If excelSheets IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelSheets)
            If excelWorkbook IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbook)
            If excelWorkbooks IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbooks)
            If excelApp IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelApp)

            IsImporting = False

            If Success Then

                Dim msg As String = "Calendar imported successfully!"
                Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, Me._title, MessageBoxButtons.OK, MessageBoxIcon.Information), Me.ViewWindow)

            End If

        End Try

    End Sub

#End Region


#Region "Export"

    ''' <summary>
    ''' On success the new workbook and its Excel instance stay open for the user; on failure the
    ''' workbook is closed unsaved and Excel is quit. An empty monthly calendar still counts as
    ''' success and leaves a workbook that holds only headers.
    ''' </summary>
    Private Sub ExportCalendar()

        Dim excelApp As Excel.Application = CreateObject("Excel.Application")

        Dim excelWorkbook As Excel.Workbook = Nothing
        Dim excelSheets As Excel.Sheets = Nothing
        Dim excelSheet As Excel.Worksheet = Nothing

        Dim Success As Boolean = False

        ' The busy cursor is reset to the arrow in the Finally block.
        Me.ViewWindow.Cursor = System.Windows.Input.Cursors.AppStarting

        If excelApp Is Nothing Then

            Dim msg As String = "Microsoft Excel is not installed or otherwise unaccessible. " &
                "Please ensure Excel is available and try again."

            Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, Me._title, MessageBoxButtons.OK, MessageBoxIcon.Warning), Me.ViewWindow)
            Exit Sub

        End If

        _messageFilter = New ExcelOleMessageFilter(excelApp)
        _messageFilter.Register()

        ' A failure while preparing the new instance is reported as Excel being unavailable.
        Try
            Common.ToggleExcelAuto(False, excelApp)
        Catch ex As Exception

            Dim msg As String = "Microsoft Excel is not installed or otherwise unaccessible. " &
                "Please ensure Excel is available and try again."

            Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, Me._title, MessageBoxButtons.OK, MessageBoxIcon.Warning), Me.ViewWindow)
            Exit Sub

        End Try

        Try

            excelWorkbook = CreateWorkbook(excelApp)

            ' CreateWorkbook either returns the workbook or throws, and a throw is caught below
            ' and logged as a failure.
            If excelWorkbook Is Nothing Then Exit Sub

            If CalendarMonthly Is Nothing OrElse CalendarMonthly.Count = 0 Then

                Success = True
                Exit Sub

            End If

            excelSheets = excelWorkbook.Sheets

            Try
                ' If this lookup throws IndexOutOfRangeException, exiting leaves Success False, so
                ' the Finally block closes the workbook and quits Excel.
                excelSheet = excelSheets.Item(MONTHSHEET)
            Catch ex As System.IndexOutOfRangeException
                Exit Sub
            End Try

            If CalendarMonthly IsNot Nothing AndAlso CalendarMonthly.Count > 0 Then

                Dim rowMonth As Long = 2
                With excelSheet
                    For Each calMonth In CalendarMonthly
                        .Cells(rowMonth, 1).value = calMonth.YYYYMM
                        ' Monthly dates are written as MM/dd/yyyy text, while weekly dates below
                        ' are written as Date values; the slash in the custom format is replaced
                        ' by the current culture's date separator.
                        .Cells(rowMonth, 2).value = calMonth.Start.ToString("MM/dd/yyyy")
                        .Cells(rowMonth, 3).value = calMonth.Finish.ToString("MM/dd/yyyy")
                        rowMonth += 1
                    Next
                End With

            End If

            ' Make Monthly sheet fields visible
            excelSheet.UsedRange.Columns.AutoFit()

            ' With no weekly data the Weekly sheet keeps only its header row.
            If CalendarWeekly IsNot Nothing AndAlso CalendarWeekly.Count > 0 Then

                Try
                    excelSheet = excelSheets.Item(WEEKSHEET)
                Catch ex As System.IndexOutOfRangeException
                    Exit Sub
                End Try

                Dim rowWeek As Long = 2
                With excelSheet
                    For Each calWeek In CalendarWeekly
                        .Cells(rowWeek, 1).value = calWeek.YYYYMM
                        .Cells(rowWeek, 2).value = calWeek.Week
                        .Cells(rowWeek, 3).value = calWeek.Start
                        .Cells(rowWeek, 4).value = calWeek.Finish
                        rowWeek += 1
                    Next

                End With

            End If

            Success = True

        Catch ex As Exception
            Dim errLogger As New ErrorLogger(Me.ViewWindow)
            errLogger.LogException(ex, False)
        Finally

            If Me.ViewWindow IsNot Nothing Then Me.ViewWindow.Cursor = System.Windows.Input.Cursors.Arrow

            ' On success ToggleExcelAuto is called with True, the reverse of the earlier call, and
            ' the workbook is activated; Excel is not quit, so the user receives the open
            ' workbook.
            If Success Then

                Common.ToggleExcelAuto(True, excelApp)
                excelWorkbook.Activate()

                Dim msg As String = "Calendar exported successfully!"
                Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, Me._title, MessageBoxButtons.OK, MessageBoxIcon.Information), Me.ViewWindow)

            Else

                If excelWorkbook IsNot Nothing Then excelWorkbook.Close(False)
                If excelApp IsNot Nothing Then excelApp.Quit()

            End If

            _messageFilter.Revoke()
            ' These releases only drop this code's references; on success the workbook itself
            ' stays open in Excel.
            If excelSheet IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelSheet)
            If excelSheets IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelSheets)
            If excelWorkbook IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelWorkbook)
            If excelApp IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(excelApp)

        End Try

    End Sub

    ''' <summary>
    ''' Builds a new workbook holding only a Monthly and a Weekly sheet, each with a formatted
    ''' header row, and with Monthly placed first. The caller owns the returned workbook; the other
    ''' COM objects acquired here are released in the Finally block.
    ''' </summary>
    Private Function CreateWorkbook(excelApp As Excel.Application) As Excel.Workbook

        Dim excelWorkbooks As Excel.Workbooks = excelApp.Workbooks
        Dim newWorkbook As Excel.Workbook = excelWorkbooks.Add(Type.Missing)
        Dim sheets As Excel.Sheets = newWorkbook.Sheets
        Dim monthlySheet As Excel.Worksheet = CType(sheets(1), Excel.Worksheet)
        ' Sheets.Add with no position inserts before the active sheet, so Weekly lands ahead of
        ' Monthly until the move at the end.
        Dim weeklySheet As Excel.Worksheet = CType(sheets.Add(), Excel.Worksheet)
        Dim formatRange As Excel.Range = Nothing

        Try

            monthlySheet.Name = MONTHSHEET
            weeklySheet.Name = WEEKSHEET

            ' Every sheet except the two calendar sheets is deleted, so the workbook holds only
            ' those two.
            For Each worksheet As Excel.Worksheet In sheets
                If worksheet.Name <> MONTHSHEET AndAlso worksheet.Name <> WEEKSHEET Then
                    worksheet.Delete()
                End If
            Next

            ' Create monthly sheet headers
            With monthlySheet

                .Cells(1, 1).value = "YYYYMM"
                .Cells(1, 2).value = "Start Date"
                .Cells(1, 3).value = "Finish Date"

                .Name = MONTHSHEET

                formatRange = .Range(.Cells(1, 1), .Cells(1, 3))

                ApplyYellowBoldFormatting(formatRange)
                ' The wide width is set first, and AutoFit then sizes each column to its header
                ' text.
                .UsedRange.Columns.ColumnWidth = 150
                .UsedRange.Columns.AutoFit()

            End With

            ' Create weekly sheet headers
            With weeklySheet

                .Cells(1, 1).value = "YYYYMM"
                .Cells(1, 2).Value = "Week"
                .Cells(1, 3).value = "Start Date"
                .Cells(1, 4).value = "Finish Date"

                .Name = WEEKSHEET

                formatRange = .Range(.Cells(1, 1), .Cells(1, 4))
                ApplyYellowBoldFormatting(formatRange)

                .UsedRange.Columns.ColumnWidth = 150
                .UsedRange.Columns.AutoFit()

            End With

            ' Reorder
            sheets(MONTHSHEET).Move(Before:=sheets(WEEKSHEET))

            Return newWorkbook

        Catch ex As Exception
            ' Passes the error to ExportCalendar, whose handler logs it; with Success still False,
            ' its Finally block quits Excel.
            Throw ex
        Finally

            If formatRange IsNot Nothing Then Marshal.ReleaseComObject(formatRange)
            If monthlySheet IsNot Nothing Then Marshal.ReleaseComObject(monthlySheet)
            If weeklySheet IsNot Nothing Then Marshal.ReleaseComObject(weeklySheet)
            If sheets IsNot Nothing Then Marshal.ReleaseComObject(sheets)
            If excelWorkbooks IsNot Nothing Then Marshal.ReleaseComObject(excelWorkbooks)

        End Try

    End Function

    ''' <summary>
    ''' Gives the header range a yellow fill, a bold font and thin continuous borders on every outer
    ''' edge and inner line.
    ''' </summary>
    Private Sub ApplyYellowBoldFormatting(formatRange As Excel.Range)

        With formatRange

            .Interior.Color = Excel.XlRgbColor.rgbYellow
            .Font.Bold = True

            ' Add borders
            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders.Weight = Excel.XlBorderWeight.xlThin

            .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
            .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous

        End With

    End Sub

#End Region

#Region "Save/Load"

    ''' <summary>
    ''' Reads the profile's settings file into a CalendarSettings instance. When Read yields
    ''' Nothing, both lists keep their previous values and the calendar is marked not loaded. Only
    ''' the monthly list decides CalendarNotLoaded, so weekly data alone does not count as a loaded
    ''' calendar.
    ''' </summary>
    Private Sub LoadCalendar()

        If _settings Is Nothing Then _settings = New CalendarSettings

        ' Read is called on an instance and its result is cast back, replacing the temporary
        ' instance created above.
        _settings = CType(_settings.Read(CalendarMgmtViewModel.SettingsFile), CalendarSettings)

        If _settings IsNot Nothing Then
            CalendarMonthly = _settings.CalendarMonthly
            CalendarWeekly = _settings.CalendarWeekly
            CalendarNotLoaded = (CalendarMonthly Is Nothing OrElse CalendarMonthly.Count = 0)
        Else
            CalendarNotLoaded = True
        End If

    End Sub

    ''' <summary>
    ''' Copies both current lists into the settings object, creating it if none exists, and writes
    ''' it to the file of the profile active now. A Nothing weekly list is written as-is, replacing
    ''' any saved weekly data.
    ''' </summary>
    Private Sub SaveCalendar()

        If _settings Is Nothing Then _settings = New CalendarSettings

        _settings.CalendarMonthly = CalendarMonthly
        _settings.CalendarWeekly = CalendarWeekly

        _settings.Save(CalendarMgmtViewModel.SettingsFile)

    End Sub

#End Region

#Region "Calendar Data Classes"

    ''' <summary>
    ''' Persisted as the settings file; the DataMember names and Order values fix the stored element
    ''' names and their order, so renaming them changes the stored format.
    ''' </summary>
    <DataContract(Name:="CalendarSettings")>
    Public Class CalendarSettings
        Inherits SettingsBase

        <DataMember(Name:="CalendarMonthly", Order:=1)>
        Public Property CalendarMonthly() As List(Of CalendarDataMonthly)

        <DataMember(Name:="CalendarWeekly", Order:=2)>
        Public Property CalendarWeekly() As List(Of CalendarDataWeekly)

        Public Function GetWeeklyDataFromDate(searchDate As Date) As CalendarDataWeekly

            ' Compares calendar dates only and includes both ends, so 1/15/2024 at 2:30 PM falls
            ' in a week from 1/15/2024 to 1/21/2024. Returns the first match in list order, or
            ' Nothing when the list is Nothing or no week covers the date.
            GetWeeklyDataFromDate = CalendarWeekly?.FirstOrDefault(Function(t) searchDate.Date >= t.Start.Date AndAlso searchDate.Date <= t.Finish.Date)

        End Function

        Public Function GetMonthlyDataFromDate(searchDate As Date) As CalendarDataMonthly

            ' Same rule for months: returns the first period whose Start and Finish dates include
            ' the date, ignoring time of day, or Nothing.
            GetMonthlyDataFromDate = CalendarMonthly?.FirstOrDefault(Function(t) searchDate.Date >= t.Start.Date AndAlso searchDate.Date <= t.Finish.Date)

        End Function

    End Class

    ''' <summary>
    ''' One monthly period as stored in settings; YYYYMM holds a number such as 202401.
    ''' </summary>
    <DataContract(Name:="CalendarDataMonthly")>
    Public Class CalendarDataMonthly

        <DataMember(Name:="YYYYMM", Order:=1)>
        Public Property YYYYMM() As Long

        <DataMember(Name:="Start", Order:=2)>
        Public Property Start() As Date

        <DataMember(Name:="Finish", Order:=3)>
        Public Property Finish() As Date

        ''' <summary>
        ''' Not serialized; period 202401 gives "202401".
        ''' </summary>
        <IgnoreDataMember>
        Public ReadOnly Property ReportPeriod() As String
            Get
                Return YYYYMM.ToString()
            End Get
        End Property

    End Class

    <DataContract(Name:="CalendarDataWeekly")>
    Public Class CalendarDataWeekly

        <DataMember(Name:="YYYYMM", Order:=1)>
        Public Property YYYYMM() As Long

        ''' <summary>
        ''' Week number within its month, which the import rules require to start at 1 and step by
        ''' one.
        ''' </summary>
        <DataMember(Name:="Week", Order:=2)>
        Public Property Week() As UInteger

        <DataMember(Name:="Start", Order:=3)>
        Public Property Start() As Date

        <DataMember(Name:="Finish", Order:=4)>
        Public Property Finish() As Date

        ''' <summary>
        ''' Not serialized; period 202401 week 2 gives "202401-W2".
        ''' </summary>
        <IgnoreDataMember>
        Public ReadOnly Property ReportPeriod() As String
            Get
                Return YYYYMM.ToString() & "-W" & Week.ToString()
            End Get
        End Property

    End Class

#End Region

End Class
End Namespace
