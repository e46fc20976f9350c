Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Commands
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.Enums
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
Partial Public Class InspectScheduleModel
#Region "Fields"
#End Region
#Region "Export Methods"
    ''' <summary>
    ''' Runs the export to an Excel workbook
    ''' </summary>
    ''' <param name="cancelToken">Cancellation Token</param>
    Public Sub RunExport(ByVal cancelToken As CancellationToken)
        ' ---------------------------------------------------------------------------------------------------------------
        ' For each check, gather data on the out of scope programs
        ' ---------------------------------------------------------------------------------------------------------------

        ' Get the excel template path
        Dim excelTemplatePath As String = Path.Combine(GetAssemblyDir(), DEFAULT_TEMPLATE_FILENAME)
        Dim xlHelper As ExcelHelper = New ExcelHelper(excelTemplatePath)
        Dim excludeSheet As Excel.Worksheet = Nothing
        Dim summarySheet As Excel.Worksheet = Nothing
        Dim checkSheet As Excel.Worksheet = Nothing
        Dim custColSettings As New InspectCustColViewModel.CheckCustColSettings
        Dim selectedChecks As List(Of InspectScheduleViewModel.InspectCheckData) = Checks.Where(Function(chk As InspectScheduleViewModel.InspectCheckData) chk.Selected).ToList
        Dim CheckSheetName As Dictionary(Of Long, String)
        Dim special As SpecialExportOutput = Nothing
        Dim detailData As CheckDataSet
        Dim result As ValidationResult
        Dim exportSuccess As Boolean = False

        Try
#Region "Export Init"
            ' If none selected, inform the user
            If selectedChecks Is Nothing OrElse selectedChecks.Count = 0 Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs("You must select the check(s) to export.", _title,
                                                    MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)
                Return
            End If

            ' A selected check that has not run would be exported as a FAIL with a count of 0, so
            ' any such check blocks the export.
            If selectedChecks.Any(Function(chk As InspectScheduleViewModel.InspectCheckData) Not chk.CheckHasRun) Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs("All checks selected for export must be run first.", _title,
                                                    MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)
                Return
            End If

            ' The active project is captured here because InsertExclusionData walks its tasks
            ' after GetExcludedUIDs has changed the view.
            _imsCurr = ProjectApp.ActiveProject

            Dim progressReportCurrent As Integer = 1
            Dim progressReportMax As Integer = 0

            'Get the max step count, used for progress bar
            If UseExclusions Then
                ' Progress steps are two setup steps, one per check, two for exclusions and one
                ' for final formatting. With three selected checks the maximum is 9 with
                ' exclusions and 7 without.
                progressReportMax = selectedChecks.Count + 6
            Else
                progressReportMax = selectedChecks.Count + 4
            End If

            ' Step 1:
            ViewModel.UpdateProgress(progressReportCurrent, progressReportMax, "Connecting to Excel...")
            ' Throwing lands in the OperationCanceledException handler, so Finally still restores
            ' the project defaults and no success message is shown.
            If cancelToken.IsCancellationRequested Then
                cancelToken.ThrowIfCancellationRequested()
            End If

            ' Try to initialize Excel. If not success, it will state reason message box
            result = xlHelper.TryInitializeExcel()

            If Not result.IsValid Then
                result.Show(ViewWindow, _title)
                exportSuccess = False
                ' Returning inside Try still runs Finally. Project defaults are restored, and
                ' exportSuccess stays False, so the file is not presented.
                Return
            End If

            ' Step 2:
            progressReportCurrent += 1
            ViewModel.UpdateProgress(progressReportCurrent, progressReportMax, "Saving the export result...")
            If cancelToken.IsCancellationRequested Then
                cancelToken.ThrowIfCancellationRequested()
            End If

            ' Program Inspect Schedules might fail on a 2007 schedule due to the use of extended attributes. As such, it
            ' will not be possible to export for a 2007 schedule
            Dim saveLoc As String = xlHelper.CopyTemplateToUserLocation(ViewWindow)
            ' A blank path stops the export without a message from this method.
            If String.IsNullOrWhiteSpace(saveLoc) Then
                exportSuccess = False
                Return
            End If

            'Read the file path for the custom columns
            custColSettings = custColSettings.Read(InspectCustColViewModel.SettingsFile)

            ' The only sheet guaranteed to be there is the summary sheet. Check for it and fail if it doesn't exist.
            If Not ExcelHelper.SheetExists(xlHelper.TargetBook, SUMM_SHEET) Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs($"The export template did not have the '{SUMM_SHEET}' sheet. " &
                                                           $"Please check the template and try again.", _title,
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error), Nothing)
                Return
            End If

            ' Set up all the sheets we are going to use later
            summarySheet = xlHelper.TargetSheets(SUMM_SHEET)
            If Not UseExclusions Then
                ExcelHelper.DeleteSheet(xlHelper.TargetBook, EXCLUDE_SHEET)
                ' Column 9 of the summary sheet is removed only when exclusions are off, so the
                ' template must keep that column at index 9.
                summarySheet.Columns(9).Delete()
            Else
                If ExcelHelper.SheetExists(xlHelper.TargetBook, EXCLUDE_SHEET) Then
                    excludeSheet = xlHelper.TargetSheets(EXCLUDE_SHEET)
                Else
                    Core.Message.ShowMessage(New ShowMessageBoxArgs($"The export template did not have the '{EXCLUDE_SHEET}' " &
                                                               $"sheet. Please check the template and try again.", _title,
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error), Nothing)
                End If
            End If

            'Index the position for special export
            For Each ck In selectedChecks
                ' One SpecialExportOutput is built from the saved run data and shared by every
                ' special check, so the loop stops at the first match.
                If _specialDetailOutputChecks.Contains(ck.UniqueID) Then
                    special = New SpecialExportOutput(_savedRunData, ProjectApp)
                    Exit For
                End If
            Next

            'Read the check names
            CheckSheetName = GetCheckSheetNames()

            ' Remove unselected checks from the summary sheet
            For Each aCheck As KeyValuePair(Of Long, String) In CheckSheetName
                ' Only sheets whose key has no entry in Checks at all are removed here. Deselected
                ' checks are removed in the detail loop below.
                If Checks.FirstOrDefault(Function(chk)
                                             Return chk.UniqueID = aCheck.Key
                                         End Function) Is Nothing Then
                    ' This is an unselected check: delete the sheet
                    If ExcelHelper.SheetExists(xlHelper.TargetBook, CheckSheetName(aCheck.Key)) Then
                        ExcelHelper.DeleteSheet(xlHelper.TargetBook, CheckSheetName(aCheck.Key))
                    End If
                End If
            Next

#End Region

#Region "Export Detail Data"
            ' Loop through the checks to detail the sheets
            For Each ck In Checks
                ' If the check is deselected, remove its sheet and skip the run
                If ck.Selected = False AndAlso ExcelHelper.SheetExists(xlHelper.TargetBook, CheckSheetName(ck.UniqueID)) Then
                    ExcelHelper.DeleteSheet(xlHelper.TargetBook, CheckSheetName(ck.UniqueID))
                    Continue For
                End If

                If cancelToken.IsCancellationRequested Then
                    cancelToken.ThrowIfCancellationRequested()
                End If

                progressReportCurrent += 1
                ViewModel.UpdateProgress(progressReportCurrent, progressReportMax, $"Exporting Check: {ck.Name}")

                ' Report each check's details
                If ExcelHelper.SheetExists(xlHelper.TargetBook, CheckSheetName(ck.UniqueID)) Then
                    checkSheet = xlHelper.TargetSheets(CheckSheetName(ck.UniqueID))
                    Dim checkHasSpecialOutput As Boolean = _specialDetailOutputChecks.Contains(ck.UniqueID)

                    'Convert to CustomColumns
                    If custColSettings?.AllCheckCustCols?.ContainsKey(ck.UniqueID) Then
                        ' This is reached only when the settings file and an entry for this check
                        ' both exist. A null-conditional Nothing counts as False in the If.
                        ck.CustomColumns = custColSettings.AllCheckCustCols(ck.UniqueID)
                    End If

                    ' Special export Checks: CritPath, CPLI, BEI, Open Ends, Forecast, Out of Sequence
                    If checkHasSpecialOutput AndAlso special IsNot Nothing Then
                        ' Open Ends and Out of Sequence share ExportOosData and differ only by the
                        ' last flag. A special check not listed here gets no detail rows but still
                        ' gets its summary line.
                        Select Case ck.UniqueID
                            Case InspectCheckName.CriticalPathTest
                                special.ExportCritPathTestData(checkSheet, ck)
                            Case InspectCheckName.ConstrDateOOR
                                special.ExportCPLIData(checkSheet, ck, Settings.MajorEventFieldId)
                            Case InspectCheckName.BaselineExecutionIndex
                                special.ExportBeiData(checkSheet)
                            Case InspectCheckName.OpenEnds
                                special.ExportOosData(ck.Tag, checkSheet, EmptyTextFieldName, True)
                            Case InspectCheckName.ForecastDates
                                special.ExportForecastRideOutput(checkSheet, ck.Tag, EmptyTextFieldName)
                            Case InspectCheckName.OutOfSequence
                                special.ExportOosData(ck.Tag, checkSheet, EmptyTextFieldName, False)
                        End Select
                    Else
                        ' Regular Data Export
                        detailData = GetCheckDetail(ck, checkSheet)
                        ' GetCheckDetail may return Nothing; the summary line is still written
                        ' below.
                        If detailData IsNot Nothing Then
                            InsertCheckDetail(detailData.DetailData, checkSheet, detailData.CustomFieldIDs)
                        End If
                    End If

                    'The OBTEREL and WD checks Alt Text is only the count Field
                    If ck.GroupName.Contains("OBTEREL") Then ck.AltCountScore = (ck.Count = "0")

                    ' Report the once-liner summary
                    InsertCheckSummary(ck.GetSummaryData, checkSheet)
                End If
            Next
#End Region

#Region "Export Exclusion Data"
            ' ---------------------------------------------------------------------------------------------------------------
            ' Add exclusions data
            ' ---------------------------------------------------------------------------------------------------------------

            If UseExclusions Then
                progressReportCurrent += 1
                ViewModel.UpdateProgress(progressReportCurrent, progressReportMax, $"Gathering Exclusions data...")

                ' For data validation later, collect all unique IDs to their respective exclusion tag
                Dim exclusionData As Dictionary(Of Long, List(Of Long)) = New Dictionary(Of Long, List(Of Long))
                For Each chk In selectedChecks
                    ' The tag is prefixed with X- to view the exclusion variant of each check.
                    ' Dictionary.Add throws if two selected checks share a UniqueID.
                    exclusionData.Add(chk.UniqueID, GetExcludedUIDs($"{EXCLUDE_TAG}{chk.Tag}"))
                Next

                ' ===========================================================================================================
                ' Export based on the collected data
                ' ===========================================================================================================
                progressReportCurrent += 1
                ViewModel.UpdateProgress(progressReportCurrent, progressReportMax, $"Exporting Exclusions data...")

                InsertExclusionData(exclusionData, excludeSheet, selectedChecks)
            End If
#End Region

#Region "Export Final Formatting"
            ' ---------------------------------------------------------------------------------------------------------------
            ' Final formatting
            ' ---------------------------------------------------------------------------------------------------------------
            progressReportCurrent += 1
            ViewModel.UpdateProgress(progressReportCurrent, progressReportMax, $"Applying final formatting...")

            ' excludeSheet is Nothing when exclusions are off; RemoveUnselectedExclusionColumns
            ' handles that case.
            PerformFinalFormatting(xlHelper, summarySheet, excludeSheet)

            exportSuccess = True
#End Region

        Catch ex As OperationCanceledException
            exportSuccess = False
        Catch ex As Exception
            exportSuccess = False
            Dim logger As ErrorLogger = New ErrorLogger(ViewWindow)
            logger.LogException(ex, False)
        Finally
            ' restore the project app defaults
            Try
                ' A failure while restoring is swallowed so it cannot block the success message or
                ' the workbook presentation.
                RestoreProjAuto()
            Catch ex As Exception
                ' Exceptions here are too broad to filter beforehand. Exceptions are considered expected
            End Try

            ' The message and the workbook are shown only after every step completed. A cancel or
            ' an error leaves the copied file unopened.
            If exportSuccess = True Then
                Dim msg As String = $"Export complete! Please view your Inspect Schedule export now."
                Core.Message.ShowMessage(New ShowMessageBoxArgs(msg, _title,
                                                    MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)
                xlHelper.PresentFileToUser()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Performs formatting after an entire inspect schedule export
    ''' </summary>
    ''' <param name="xlHelper">Excel helper with reference to the excel file to format</param>
    ''' <param name="summarySheet">Summary sheet of the inspect report</param>
    ''' <param name="excludeSheet">Exclusions sheet of the inspect report, if applicable</param>
    ''' <remarks>Post-export formatting used to prepare the Inspect Schedule export for consultant review. May be 
    ''' extended in the future if necessary.</remarks>
    Private Sub PerformFinalFormatting(ByVal xlHelper As ExcelHelper,
                                       ByVal summarySheet As Excel.Worksheet,
                                       ByVal excludeSheet As Excel.Worksheet)
        InsertReportInformation(summarySheet)
        RemoveUnselectedCheckPlaceholders(summarySheet, excludeSheet)
        xlHelper.AutoFitWorkbook(New List(Of String) From {EXCLUDE_SHEET, "Check Template"})
    End Sub

    ''' <summary>
    ''' Removes the rows/columns on the template excel sheet associated with checks that were not selected. These checks
    ''' are identified by having their sheets removed from the template file.
    ''' </summary>
    ''' <param name="summarySheet">Summary Sheet of the Inspect Schedule result</param>
    ''' <param name="excludeSheet">Exclusions Sheet of the Inspect Schedule result</param>
    Private Sub RemoveUnselectedCheckPlaceholders(ByVal summarySheet As Excel.Worksheet,
                                                 ByVal excludeSheet As Excel.Worksheet)
        RemoveUnselectedSummaryRows(summarySheet)
        RemoveUnselectedExclusionColumns(excludeSheet)
    End Sub

    ''' <summary>
    ''' Given the summary sheet, removes the all rows associated with non-selected checks. The check sheet is used 
    ''' to determine selection
    ''' </summary>
    ''' <param name="summarySheet">Summary Sheet of the Inspect Schedule result</param>
    Private Sub RemoveUnselectedSummaryRows(ByVal summarySheet As Excel.Worksheet)
        ' Without the AllChecks named range, no summary rows are removed.
        If Not ExcelHelper.RangeExists(summarySheet, "AllChecks") Then Exit Sub

        Dim rngInput As Excel.Range = summarySheet.Range("AllChecks")
        Dim startCol As Long = rngInput.Column
        Dim startRow As Long = rngInput.Row
        Dim endRow As Long = startRow + rngInput.Rows.Count - 1

        ' The rows should correspond to the ordering of the inspect checks sheet
        Dim allChecks As List(Of InspectScheduleViewModel.InspectCheckData) = Checks.OrderBy(
            Function(chk As InspectScheduleViewModel.InspectCheckData)
                Return chk.UniqueID
            End Function).ToList

        ' Store the check names including deleted checks
        Dim checkSheetName As Dictionary(Of Long, String) = GetCheckSheetNames()

        ' Figure out which checks are not selected, and thus should be deleted from the template
        ' Note that summary sheet row headers (check index #) is essentially check index on the input sheet
        For cellRow As Long = endRow To startRow Step -1
            ' Row offset inside AllChecks is the check key. With AllChecks starting at row 5, row
            ' 7 belongs to check 3. Rows are walked bottom up so a deletion never shifts rows
            ' still to be visited.
            Dim checkIndex As Long = cellRow - startRow + 1
            ' A row is deleted when its key has no sheet name or its sheet was already removed.
            ' The summary therefore depends on the sheet deletions done during the export having
            ' happened first.
            If Not checkSheetName.ContainsKey(checkIndex) OrElse
                   Not ExcelHelper.SheetExists(summarySheet.Parent, checkSheetName(checkIndex)) Then
                ' The check is not there: delete its associated row from the summary sheet
                summarySheet.Rows(cellRow).Delete(Excel.XlDeleteShiftDirection.xlShiftUp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes all columns within the inspect schedule export associated with non-selected checks. These columns will
    ''' appear in the export template, but they should not span data.
    ''' </summary>
    ''' <param name="excludeSheet">Exclusions Sheet of the Inspect Schedule result</param>
    Private Sub RemoveUnselectedExclusionColumns(ByVal excludeSheet As Excel.Worksheet)
        If excludeSheet IsNot Nothing AndAlso ExcelHelper.RangeExists(excludeSheet, "AllChecks") Then
            Dim rngInput As Excel.Range = excludeSheet.Range("AllChecks")
            Dim startCol As Long = rngInput.Column
            Dim endCol As Long = startCol + rngInput.Columns.Count - 1

            ' Remove the check name from the selected check data list because the exclude sheet does not have the
            ' check names at the top in the template. The template serves every view, so its columns follow all
            ' the checks, not only the open view's Checks.
            Dim selectedChkData As List(Of InspectScheduleViewModel.InspectCheckData) =
                ViewModel.CheckGroups(ViewManagerViews.InspectScheduleView_All).Where(
                    Function(chk As InspectScheduleViewModel.InspectCheckData)
                        ' OBTEREL checks have no column in the exclusion table, so they are dropped
                        ' here the same way InsertExclusionData drops them.
                        Return Not chk.GroupName.Contains("OBTEREL")
                    End Function).OrderBy(
                        Function(chk As InspectScheduleViewModel.InspectCheckData)
                            Return chk.UniqueID
                        End Function).ToList

            ' For every column of the exclusions table (start column to end column), if its associated check is not
            ' selected, then remove the column
            For cellCol As Long = endCol To startCol Step -1
                ' Column offset maps to the same list order as InsertExclusionData uses: UniqueID
                ' order with OBTEREL checks left out. With AllChecks starting at column 5, column 7
                ' is the third such check. The AllChecks width must equal that list's length.
                ' Only the columns of the open view's selected checks stay.
                Dim selChkDataIdx As Integer = cellCol - startCol
                If Not selectedChkData(selChkDataIdx).Selected OrElse Not Checks.Contains(selectedChkData(selChkDataIdx)) Then
                    ' The check was not selected so its column should be deleted
                    excludeSheet.Columns(cellCol).Delete(Excel.XlDeleteShiftDirection.xlShiftToLeft)
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Switches the project view to the check result filtered by the given tag and returns the
    ''' unique IDs of the tasks shown. An empty or missing selection gives an empty list.
    ''' </summary>
    Private Function GetExcludedUIDs(ByVal checkTag As String) As List(Of Long)
        Dim finalExcludeData As List(Of Long) = New List(Of Long)
        Dim objTasks As MSProject.Tasks

        ' View the check to review exclusions
        ViewCheckResult(checkTag)

        ' Selecting the whole sheet makes ActiveSelection hold every task the filtered check view
        ' shows. Each shown task counts as an exclusion for that check.
        ProjectApp.SelectSheet()
        objTasks = ProjectApp.ActiveSelection.Tasks
        ' ActiveSelection.Tasks can be Nothing when the view shows no tasks, so that case is
        ' handled before iterating.
        If objTasks Is Nothing OrElse objTasks.Count = 0 Then Return finalExcludeData

        ' For each selected task, harvest the unique id
        For Each atask As MSProject.Task In objTasks
            finalExcludeData.Add(atask.UniqueID)
        Next

        Return finalExcludeData
    End Function

    Private Sub InsertExclusionData(exclusionData As Dictionary(Of Long, List(Of Long)),
                                    excludeSheet As Excel.Worksheet,
                                    selectedChecks As List(Of InspectScheduleViewModel.InspectCheckData))

        ' Without the ExclusionDataStart named range, nothing is written to the exclusions sheet.
        If Not ExcelHelper.RangeExists(excludeSheet, "ExclusionDataStart") Then Return

        Dim startRow As Long = excludeSheet.Range("ExclusionDataStart").Row
        Dim startColumn As Long = excludeSheet.Range("ExclusionDataStart").Column

        Dim chkColumnIndices As Dictionary(Of Long, Long) = New Dictionary(Of Long, Long)
        ' Check columns start at absolute column 5 whatever column ExclusionDataStart sits in.
        ' All checks (the template serves every view) are ordered by UniqueID and OBTEREL checks
        ' are skipped, so the third non-OBTEREL check lands in column 7. The name skipped actually
        ' counts the checks already placed.
        Dim IDCol As Long = 5
        Dim skipped As Integer = 0
        Dim finalCol As Long

        Dim rowIndex As Long = startRow
        For Each chkData In ViewModel.CheckGroups(ViewManagerViews.InspectScheduleView_All).OrderBy(
            Function(chk As InspectScheduleViewModel.InspectCheckData)
                Return chk.UniqueID
            End Function)

            If Not chkData.GroupName.Contains("OBTEREL") Then
                ' Dictionary.Add throws on a repeated UniqueID, so check IDs must be unique.
                chkColumnIndices.Add(chkData.UniqueID, IDCol + skipped)
                finalCol = IDCol + skipped
                skipped += 1
            End If
        Next

        ' Only active tasks get a row, and rowIndex advances only for rows written, so the table
        ' has no gaps.
        For Each tsk As MSProject.Task In _imsCurr.Tasks
            ' If the task is null or the task is inactive, it will be skipped
            If tsk Is Nothing OrElse Not tsk.Active Then Continue For

            ' The first three columns of each row hold UniqueID, ID and Name. Name is the column
            ' left-aligned as Columns(3) below.
            excludeSheet.Cells(rowIndex, startColumn).value = tsk.UniqueID
            excludeSheet.Cells(rowIndex, startColumn + 1).value = tsk.ID
            excludeSheet.Cells(rowIndex, startColumn + 2).value = tsk.Name

            For Each chkData In selectedChecks
                ' If the task in question was not harvested during a check, it doesn't need to be marked on the sheet 
                ' because it will remain blank. OBTEREL checks have no column, so they are skipped.
                If Not chkColumnIndices.ContainsKey(chkData.UniqueID) OrElse
                    Not exclusionData.ContainsKey(chkData.UniqueID) OrElse
                    Not exclusionData.Item(chkData.UniqueID).Contains(tsk.UniqueID) Then Continue For

                excludeSheet.Cells(rowIndex, chkColumnIndices(chkData.UniqueID)).Value = "X"
            Next

            rowIndex += 1
        Next

        'set centered data
        Dim rngDatablock As Excel.Range = Nothing
        ' The block spans from the first data row to the last row written, and from the ID column
        ' to the last check column.
        rngDatablock = excludeSheet.Range(excludeSheet.Cells(startRow, startColumn),
                                              excludeSheet.Cells(rowIndex - 1, finalCol))
        rngDatablock.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
        rngDatablock.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
        rngDatablock.Columns(3).HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
        ' The range reference is released explicitly so Excel is not held by a lingering COM
        ' reference.
        If rngDatablock IsNot Nothing Then Marshal.ReleaseComObject(rngDatablock)

    End Sub
#End Region
End Class
End Namespace
