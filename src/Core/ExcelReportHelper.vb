' Fills a workbook's cover sheet, runs a report delegate, removes or hides report sheets and
' formats report tables. Most methods work on the inherited TargetBook and TargetSheets.
' RunReportMethod passes TargetBook and a progress callback to a caller-supplied delegate on a
' separate STA thread and blocks until it ends. Each Excel object fetched along the way is
' released with ReleaseComObject once it is used.
Imports Microsoft.Office.Interop
Imports ScheduleAssistant.MVVM

Namespace Core
Public Class ExcelReportHelper
    Inherits ExcelHelper

    Public Sub New(templateFileText As String)
        MyBase.New(templateFileText)
    End Sub

    ''' <summary>
    ''' This is the only style name ApplyTableStyles assigns, so it is looked up by name among
    ''' TargetBook's table styles.
    ''' </summary>
    Public Const TABLE_STYLE_NAME As String = "ScheduleAssistantReportTable"

    ''' <summary>
    ''' Does nothing unless a sheet named "Cover Sheet" exists, and skips any named range that is
    ''' absent, so a template can omit any of these fields.
    ''' </summary>
    Public Sub AddCoverSheet(coverSheetData As MVVM.Model.CoverSheetData)

        Dim coverSheetName As String = "Cover Sheet"

        If SheetExists(TargetBook, coverSheetName) Then
            Dim ws As Excel.Worksheet = TargetBook.Sheets.Item(coverSheetName)

            If RangeExists(ws, "ReportCreated") Then
                ws.Range("ReportCreated").Value = coverSheetData.ReportCreated
            End If

            If RangeExists(ws, "ProjectFileName") Then
                ws.Range("ProjectFileName").Value = coverSheetData.ProjectFileName
            End If

            If RangeExists(ws, "ProjectFileStatusDate") Then
                ws.Range("ProjectFileStatusDate").Value = coverSheetData.ProjectFileStatusDate
            End If

            If RangeExists(ws, "CalendarMonth") Then
                ws.Range("CalendarMonth").Value = coverSheetData.CalendarMonth
            End If

            ' The range names differ from the property names here: CalendarStartDate takes
            ' CalendarStart and CalendarFinishDate takes CalendarFinish.
            If RangeExists(ws, "CalendarStartDate") Then
                ws.Range("CalendarStartDate").Value = coverSheetData.CalendarStart
            End If

            If RangeExists(ws, "CalendarFinishDate") Then
                ws.Range("CalendarFinishDate").Value = coverSheetData.CalendarFinish
            End If

        End If
    End Sub

    ''' <summary>
    ''' The caller is blocked by Join until the delegate returns, so the worker never runs at the
    ''' same time as the calling thread.
    ''' </summary>
    Public Sub RunReportMethod(runMethod As Action(Of Excel.Workbook, Action(Of String, Boolean)), progressMethod As Action(Of String, Boolean))
        ' The report runs on its own thread so Excel stays
        ' responsive, at least on the first run after the
        ' application has been opened.
        Dim threadException As Exception = Nothing

        Dim workerThread As New Threading.Thread(
                Sub()
                    Try
                        runMethod.Invoke(TargetBook, progressMethod)
                    Catch ex As Exception
                        threadException = ex
                    End Try
                End Sub
        )

        ' The apartment state has to be set before Start, which is why this line comes first.
        workerThread.SetApartmentState(Threading.ApartmentState.STA)
        workerThread.Start()
        workerThread.Join()

        If threadException IsNot Nothing Then
            ' An exception on the worker would otherwise go unhandled on that thread, so it is
            ' captured in the closure variable and raised again on the caller's thread.
            Throw threadException
        End If
    End Sub

    Public Sub RemoveReportSheet(sheetName As String)
        If TargetBook IsNot Nothing AndAlso TargetSheets IsNot Nothing Then
            ' Maps the model report function name to the excel sheet name if there is no sheet with function name 
            If sheetName.Contains("/") AndAlso sheetName.Contains("Variances") Then
                sheetName = "Variances"
            End If
            If SheetExists(TargetBook, sheetName) Then
                Dim ws As Excel.Worksheet = TargetSheets.Item(sheetName)
                ws.Delete()
                Runtime.InteropServices.Marshal.ReleaseComObject(ws)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the sheet was found and hidden.
    ''' </summary>
    Public Function HideReportSheet(sheetName As String) As Boolean
        ' Returns False when there is no workbook or sheet collection, or when no sheet has that
        ' name.
        If TargetBook IsNot Nothing AndAlso TargetSheets IsNot Nothing Then
            If SheetExists(TargetBook, sheetName) Then
                Dim ws As Excel.Worksheet = TargetSheets.Item(sheetName)
                ws.Visible = Excel.XlSheetVisibility.xlSheetHidden
                Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gives every table in TargetBook the template's table style, except the tables on the sheets
    ''' named in excludeSheetNames (exact, case-sensitive match, as in AutoFitWorkbook).
    ''' </summary>
    Public Sub ApplyTableStyles(excludeSheetNames As List(Of String))
        If TargetBook Is Nothing Then Exit Sub

        For Each sheet As Excel.Worksheet In TargetBook.Worksheets
            ' A Nothing list styles every table. Each sheet is still released below, including
            ' excluded ones.
            If excludeSheetNames Is Nothing OrElse Not excludeSheetNames.Contains(sheet.Name) Then
                For Each table As Excel.ListObject In sheet.ListObjects
                    table.TableStyle = TABLE_STYLE_NAME
                    Runtime.InteropServices.Marshal.ReleaseComObject(table)
                Next
            End If
            Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
        Next
    End Sub

    ''' <summary>
    ''' The data rows of the table must follow the order of taskData: item i formats data row i of
    ''' the fieldName column.
    ''' </summary>
    Public Shared Sub SetOutlineFormatting(reportTable As Excel.ListObject, fieldName As String, taskData As List(Of MVVM.Model.ReportTaskData))
        Dim excelRow As Integer = 1
        Dim excelRange As Excel.Range = Nothing
        ' The column index is looked up before taskData is checked, so it depends only on
        ' reportTable.
        Dim excelColumn As Integer = If(reportTable IsNot Nothing, reportTable.ListColumns(fieldName).Index, 0)

        If reportTable IsNot Nothing AndAlso taskData IsNot Nothing AndAlso taskData.Count <> 0 Then
            Try
                For Each tdi In taskData
                    excelRange = reportTable.DataBodyRange.Cells(excelRow, excelColumn)
                    ' OutlineLevel 1 gives indent 0, and level 3 gives indent 2.
                    excelRange.IndentLevel = tdi.OutlineLevel - 1
                    If tdi.Summary Then
                        excelRange.Font.Bold = True
                    End If
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(excelRange)
                    ' Clearing the variable after release stops the Finally block from releasing
                    ' the same cell a second time.
                    excelRange = Nothing
                    excelRow += 1
                Next

            Catch ex As Exception
                Throw ex
            Finally
                ' This only happens when an exception stops the loop after a cell was fetched but
                ' before it was released.
                If excelRange IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(excelRange)
                End If
            End Try
        End If
    End Sub

End Class
End Namespace
