' Builds a report of summary tasks whose baseline start or finish does not fall on the same
' calendar date as the earliest baseline start or latest baseline finish of their outline
' children, and writes it to an Excel sheet. SetReportData scans the task list, loads each
' summary's children from the open project and stores the misaligned summaries, the children that
' explain them and a per-summary misalignment type in Data. RunReport reads only that Data, so
' SetReportData must run first; if Data is empty RunReport writes nothing. Each summary row is
' followed by its flagged children, groups are separated by a blank row, and highlighting is
' applied after all rows are written.
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports Microsoft.Office.Interop

Namespace MVVM.Model
    ''' <summary>
    ''' Report over BaseAlignData: SetReportData fills Data from project tasks, and RunReport lays
    ''' that Data out on the workbook's report sheet.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(False)>
    <Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
    <Runtime.Serialization.DataContractAttribute(Name:="BaselineAlignmentReport")>
    Public Class BaselineAlignmentReport
        Inherits Report(Of BaseAlignData)

        ' Named ranges on the report sheet whose formatting is copied onto each summary row and
        ' each child row. The summary range also marks the first cell written.
        Private Const STYLERANGE_SUMM As String = "BaselineAlignmentSummaryStyle"
        Private Const STYLERANGE_CHILD As String = "BaselineAlignmentChildStyle"
        ''' <summary>
        ''' Baseline dates written as text use this month/day/year pattern without leading zeros.
        ''' </summary>
        Private Const DATE_FORMAT As String = "M/d/yyyy"

        ''' <summary>
        ''' Set to "{BSA}" in the constructor; SetReportData drops summaries whose exclude field
        ''' contains this text when exclusions are requested.
        ''' </summary>
        Public Overrides Property ExclusionTag As String

        Protected Overrides ReadOnly Property StepCount As Integer
            Get
                Return 2
            End Get
        End Property

        ''' <summary>
        ''' Replaced on every SetReportData call and read by RunReport; holds only misaligned
        ''' summaries and the children flagged under them.
        ''' </summary>
        Public Overrides Property Data As BaseAlignData

        Public Sub New(projectApp As Microsoft.Office.Interop.MSProject.Application, profileName As String, viewWindow As ReportsView)
            MyBase.New(projectApp, profileName, viewWindow)
            ' Name is used as the prefix of every progress message and in the missing-template
            ' warning.
            Name = "Baseline Summary Alignment"
            ExclusionTag = "{BSA}"
        End Sub

        ''' <summary>
        ''' No settings are checked, so validation always succeeds.
        ''' </summary>
        Public Overrides Function ValidateSettings() As ValidationResult
            Return ValidationResult.Success
        End Function

        ''' <summary>
        ''' Works only on summary tasks; for each one it decides alignment, collects the children
        ''' that cause a mismatch, and records one MisalignmentType per summary UID.
        ''' </summary>
        Public Overrides Sub SetReportData(allTasks As List(Of ReportTaskData), excludeExclusions As Boolean)
            Try

                Dim summaries As New List(Of ReportTaskData)
                Dim misalignedSummaries As New List(Of ReportTaskData)
                Dim misalignedChildren As New List(Of ReportTaskData)
                Dim summaryAlignmentMap As New Dictionary(Of Long, BaseAlignData.MisalignmentType)
                Dim commonBaselineStart As Date
                Dim commonBaselineFinish As Date
                Dim lessThanZeroMisalignmentType As BaseAlignData.MisalignmentType

                Dim startMisalign As Boolean
                Dim finishMisalign As Boolean

                Dim sumNoBLStart As Boolean = False
                Dim sumNoBLFinish As Boolean = False

                Dim projTasks As MSProject.Tasks
                Dim summTask As MSProject.Task

                ' Data is cleared first, so if a later step throws, RunReport sees Nothing and
                ' exits instead of reporting a stale result.
                If Not Data Is Nothing Then
                    Data = Nothing
                End If

                summaries = allTasks.Where(Function(t) t.Summary).ToList

                If excludeExclusions Then
                    summaries = summaries.Where(Function(t) Not t.ExcludeFieldValue.Contains(ExclusionTag)).ToList
                End If

                ' The live project's task collection is needed because outline children are
                ' resolved from the project task, not from allTasks.
                projTasks = ThisProject.Tasks

                For Each summ As ReportTaskData In summaries

                    summTask = projTasks.UniqueID(summ.UID)
                    ' OutlineChildren must be filled before SummaryIsMisaligned and the child
                    ' queries below read it.
                    summ.SetOutlineChildren(summTask)

                    ' Aligned summaries add nothing to Data, so only summaries reported as
                    ' misaligned reach the checks below.
                    If Not SummaryIsMisaligned(summ, summ.OutlineChildren) Then
                        Continue For
                    End If

                    misalignedSummaries.Add(summ)

                    ' The missing-baseline flags are reset per summary; startMisalign and
                    ' finishMisalign need no reset because both branches below assign them.
                    sumNoBLStart = False
                    sumNoBLFinish = False

                    ' Summary and Child baseline start alignment

                    If summ.OutlineChildren.All(Function(c) c.BaselineStart.HasValue) Then
                        ' The bound is checked against calendar dates only, as in
                        ' SummaryIsMisaligned.
                        commonBaselineStart = summ.OutlineChildren.Min(Function(c) c.BaselineStart.Value)
                        ' Example: children start at 8:00 on day 3 and on day 5, so the bound is
                        ' day 3 at 8:00; a summary baseline start of day 3 at 17:00 counts as
                        ' aligned.
                        startMisalign = Not summ.BaselineStart.HasValue OrElse summ.BaselineStart.Value.Date <> commonBaselineStart.Date
                    Else
                        ' If any child has no baseline start there is no common bound, so the
                        ' start side is marked misaligned and as missing.
                        startMisalign = True
                        sumNoBLStart = True
                    End If

                    If summ.OutlineChildren.All(Function(c) c.BaselineFinish.HasValue) Then
                        ' The finish bound is the latest child baseline finish, compared by
                        ' calendar date just like the start.
                        commonBaselineFinish = summ.OutlineChildren.Max(Function(c) c.BaselineFinish.Value)
                        finishMisalign = Not summ.BaselineFinish.HasValue OrElse summ.BaselineFinish.Value.Date <> commonBaselineFinish.Date
                    Else
                        finishMisalign = True
                        sumNoBLFinish = True
                    End If

                    If sumNoBLStart OrElse sumNoBLFinish Then
                        ' Children lacking either baseline date are listed; a child may be added
                        ' again by the checks below, but RunReport shows each child once per
                        ' summary.
                        misalignedChildren.AddRange(summ.OutlineChildren.Where(Function(c) Not c.BaselineStart.HasValue OrElse Not c.BaselineFinish.HasValue))
                    End If

                    ' The match here uses the full date and time, so only children at the exact
                    ' minimum timestamp are listed, not every child on that date.
                    If startMisalign AndAlso Not sumNoBLStart Then
                        ' summary baseline start differs from common minimum baseline start of children
                        misalignedChildren.AddRange(summ.OutlineChildren.Where(Function(c) c.BaselineStart = commonBaselineStart))
                    End If

                    ' As with the start, only children whose baseline finish equals the maximum
                    ' exactly are listed.
                    If finishMisalign AndAlso Not sumNoBLFinish Then
                        ' summary baseline Finish differs from common maximum baseline Finish of children
                        misalignedChildren.AddRange(summ.OutlineChildren.Where(Function(c) c.BaselineFinish = commonBaselineFinish))
                    End If

                    ' Add the misalignment type to the summary alignment map only if it hasn't already been set.

                    If Not summaryAlignmentMap.Keys.Contains(summ.UID) Then

                        ' Example: start off by a day and finish matching gives Start; both off
                        ' gives Both.
                        If startMisalign AndAlso finishMisalign Then
                            lessThanZeroMisalignmentType = BaseAlignData.MisalignmentType.Both
                        ElseIf startMisalign Then
                            lessThanZeroMisalignmentType = BaseAlignData.MisalignmentType.Start
                        ElseIf finishMisalign Then
                            lessThanZeroMisalignmentType = BaseAlignData.MisalignmentType.Finish
                        End If

                        ' Missing takes precedence: a summary with any child lacking a baseline
                        ' date is typed Missing even if Start, Finish or Both was just chosen.
                        If sumNoBLStart OrElse sumNoBLFinish Then
                            lessThanZeroMisalignmentType = BaseAlignData.MisalignmentType.Missing
                        End If

                        ' Keyed by UID so RunReport can look up the type for each summary row; if
                        ' a UID repeats, only its first type is kept.
                        summaryAlignmentMap.Add(summ.UID, lessThanZeroMisalignmentType)

                    End If

                Next

                ' Data is assigned only after every summary has been processed, so a partial
                ' result is never stored.
                Data = New BaseAlignData With {
                        .Children = misalignedChildren,
                        .Summaries = misalignedSummaries,
                        .SummaryAlignmentMap = summaryAlignmentMap
                        }
            Catch ex As Exception
                ' The exception is rethrown unchanged; Data stays Nothing from the reset above.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when exactly one of summary and children is fully baselined, False when
        ''' neither is, and otherwise compares calendar dates against the child bounds.
        ''' </summary>
        Private Function SummaryIsMisaligned(summ As ReportTaskData, summChildren As List(Of ReportTaskData))
            Dim summIsBaselined As Boolean = summ.BaselineStart.HasValue AndAlso summ.BaselineFinish.HasValue
            Dim summChildrenAreBaselined As Boolean = summChildren.All(Function(c) c.BaselineStart.HasValue AndAlso c.BaselineFinish.HasValue)

            ' Xor catches a baselined summary over a child without a baseline, and the reverse.
            If summIsBaselined Xor summChildrenAreBaselined Then
                Return True
            ElseIf Not summIsBaselined AndAlso Not summChildrenAreBaselined Then
                ' When neither the summary nor all children are fully baselined, the summary is
                ' not reported at all.
                Return False
            Else
                Dim minStartBoundary As Date = summChildren.Min(Function(c) c.BaselineStart.Value)
                Dim maxFinishBoundary As Date = summChildren.Max(Function(c) c.BaselineFinish.Value)

                ' Example: child starts on days 2 and 4, finishes on days 6 and 9; a summary
                ' baselined day 2 to day 8 fails the finish test and returns True.
                Return (summ.BaselineStart.Value.Date <> minStartBoundary.Date OrElse summ.BaselineFinish.Value.Date <> maxFinishBoundary.Date)
            End If
        End Function

        ''' <summary>
        ''' Writes seven columns per row from the summary template's cell: UID, ID, name, baseline
        ''' start, baseline finish, then the start and finish comparison columns.
        ''' </summary>
        Public Overrides Sub RunReport(reportWorkbook As Excel.Workbook, reportProgress As Action(Of String, Boolean))
            Dim reportSheet As Excel.Worksheet = Nothing
            Dim summaryTemplate As Excel.Range = Nothing
            Dim childTemplate As Excel.Range = Nothing
            Dim summaryMisalignRanges As New List(Of Excel.Range)
            Dim misalignedChildren As List(Of ReportTaskData)
            Dim sumStartrow As Long
            Dim childstartrow As Long
            Dim startCol As Long
            Dim minBaselineStart As Date?
            Dim maxBaselineFinish As Date?
            Dim counter, totalUIDs As Integer
            Dim bslineStartText As String
            Dim bslineFinishText As String
            Dim minBSDispText As String
            Dim maxBFDispText As String
            Dim sumMisalignTyp As BaseAlignData.MisalignmentType

            Try
                '#################################
                '  Check Data before proceeding
                '#################################
                reportProgress.Invoke($"{Name} - Gathering template sheets and ranges...", True)
                ' Nothing is written unless there is at least one misaligned summary and at least
                ' one flagged child.
                If Data Is Nothing OrElse Data.Summaries Is Nothing OrElse Data.Children Is Nothing OrElse Data.Summaries.Count = 0 OrElse Data.Children.Count = 0 Then
                    Exit Sub
                End If

                reportSheet = Me.GetReportSheet(reportWorkbook)

                ' Without a report sheet there is nowhere to write, so the report ends quietly.
                If reportSheet Is Nothing Then
                    Exit Sub
                End If

                '############################
                '  Find the named ranges
                '############################
                summaryTemplate = Me.GetNamedRange(reportSheet, STYLERANGE_SUMM)
                childTemplate = Me.GetNamedRange(reportSheet, STYLERANGE_CHILD)

                ' Both templates are required: one anchors the layout and styles summaries, the
                ' other styles children.
                If summaryTemplate Is Nothing OrElse childTemplate Is Nothing Then
                    ShowMessage(New ShowMessageBoxArgs($"A template named range for the '{Name}' report was not found. " &
                                                       $"The '{Name}' report requires these named ranges: '{STYLERANGE_SUMM}' and '{STYLERANGE_CHILD}'." &
                                                       "The report will not be run.", "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Warning), Me.ViewWindow)
                    Exit Sub
                End If

                '##################################################
                ' Get data range Starts
                '##################################################
                sumStartrow = summaryTemplate.Row
                ' Every row, summary or child, starts in the summary template's column; rows grow
                ' downward from its row.
                startCol = summaryTemplate.Column

                '##########################
                ' Add Summaries to Sheet
                '##########################
                totalUIDs = Data.Summaries.Count
                reportProgress.Invoke($"{Name} - Updating report with misaligned summaries...", True)
                For Each summ In Data.Summaries
                    counter += 1
                    reportProgress.Invoke($"{Name} - Updating report with misaligned summaries... {counter} out of {totalUIDs}", False)
                    minBaselineStart = Nothing
                    maxBaselineFinish = Nothing
                    misalignedChildren = New List(Of ReportTaskData)
                    ' Keeps only this summary's children that SetReportData flagged, in outline
                    ' order and at most once each.
                    For Each child In summ.OutlineChildren
                        If Data.Children.Contains(child) Then
                            misalignedChildren.Add(child)
                        End If
                    Next

                    ' DefaultIfEmpty supplies Date.MinValue so Min does not throw when no flagged
                    ' child has a baseline start.
                    minBaselineStart = misalignedChildren.Where(Function(child) child.BaselineStart.HasValue).Select(Function(child) child.BaselineStart.Value).DefaultIfEmpty(Date.MinValue).Min

                    ' Working on Date? values, DefaultIfEmpty adds Nothing and Max ignores
                    ' Nothing, so the result is Nothing when no flagged child has a baseline
                    ' finish.
                    maxBaselineFinish = misalignedChildren.Where(Function(child) child.BaselineFinish.HasValue).Select(Function(child) child.BaselineFinish).DefaultIfEmpty.Max

                    ' Every summary in Data.Summaries was given a map entry by SetReportData, so
                    ' this lookup finds a value.
                    sumMisalignTyp = Data.SummaryAlignmentMap(summ.UID)

                    'add misaligned summary values---------------
                    With reportSheet
                        .Cells(sumStartrow, startCol).value = summ.UID
                        .Cells(sumStartrow, startCol + 1).value = summ.ID
                        .Cells(sumStartrow, startCol + 2).value = summ.Name
                    End With

                    ' Missing baseline dates are shown as the text "NA" rather than left blank.
                    bslineStartText = If(summ.BaselineStart Is Nothing, "NA", summ.BaselineStart.Value.ToString(DATE_FORMAT))
                    bslineFinishText = If(summ.BaselineFinish Is Nothing, "NA", summ.BaselineFinish.Value.ToString(DATE_FORMAT))
                    reportSheet.Cells(sumStartrow, startCol + 3).Value = bslineStartText
                    reportSheet.Cells(sumStartrow, startCol + 4).Value = bslineFinishText

                    minBSDispText = If(minBaselineStart Is Nothing, "NA", minBaselineStart.Value.ToString(DATE_FORMAT))
                    maxBFDispText = If(maxBaselineFinish Is Nothing, "NA", maxBaselineFinish.Value.ToString(DATE_FORMAT))

                    ' A misaligned side shows the children's bound; otherwise the summary's own
                    ' baseline value is written as a date, so a Missing summary shows its own
                    ' values in both columns.
                    If sumMisalignTyp = BaseAlignData.MisalignmentType.Both Or sumMisalignTyp = BaseAlignData.MisalignmentType.Start Then
                        reportSheet.Cells(sumStartrow, startCol + 5).Value = minBSDispText
                    Else
                        reportSheet.Cells(sumStartrow, startCol + 5).Value = summ.BaselineStart
                    End If

                    If sumMisalignTyp = BaseAlignData.MisalignmentType.Both Or sumMisalignTyp = BaseAlignData.MisalignmentType.Finish Then
                        reportSheet.Cells(sumStartrow, startCol + 6).Value = maxBFDispText
                    Else
                        reportSheet.Cells(sumStartrow, startCol + 6).Value = summ.BaselineFinish
                    End If

                    ' Template formatting is applied to the whole row before highlighting, so the
                    ' later highlight sits on top of it.
                    ExcelHelper.PaintFormatting(summaryTemplate, reportSheet.Range(reportSheet.Cells(sumStartrow, startCol), reportSheet.Cells(sumStartrow, startCol + 6)))

                    Select Case sumMisalignTyp
                        Case BaseAlignData.MisalignmentType.Both
                            summaryMisalignRanges.Add(reportSheet.Range(reportSheet.Cells(sumStartrow, startCol + 5), reportSheet.Cells(sumStartrow, startCol + 6)))
                        Case BaseAlignData.MisalignmentType.Start
                            summaryMisalignRanges.Add(reportSheet.Cells(sumStartrow, startCol + 5))
                        Case BaseAlignData.MisalignmentType.Finish
                            summaryMisalignRanges.Add(reportSheet.Cells(sumStartrow, startCol + 6))
                        ' Missing summaries get no highlighted cell; their flagged children are
                        ' still listed.
                        Case BaseAlignData.MisalignmentType.Missing
                    End Select

                    ' Children go directly under their summary row.
                    childstartrow = sumStartrow + 1

                    'add child baseline values-------------
                    misalignedChildren = (From child As ReportTaskData In misalignedChildren
                                          Order By If(child.BaselineStart Is Nothing, Date.MaxValue, child.BaselineStart.Value)).ToList
                    ' Children are ordered by baseline start, with those lacking a start placed
                    ' last.
                    For Each child In misalignedChildren
                        With reportSheet
                            .Cells(childstartrow, startCol).value = child.UID
                            .Cells(childstartrow, startCol + 1).value = child.ID
                            .Cells(childstartrow, startCol + 2).value = child.Name
                            bslineStartText = If(child.BaselineStart Is Nothing, "NA", child.BaselineStart.Value.ToString(DATE_FORMAT))
                            bslineFinishText = If(child.BaselineFinish Is Nothing, "NA", child.BaselineFinish.Value.ToString(DATE_FORMAT))
                            .Cells(childstartrow, startCol + 3).value = bslineStartText
                            .Cells(childstartrow, startCol + 4).value = bslineFinishText

                            ' Compared with full date and time against the minimum of the flagged
                            ' children.
                            Dim childBLStartMatchesBLStartMin As Boolean? = If(child.BaselineStart Is Nothing, False, child.BaselineStart = minBaselineStart)

                            ' The child's start is repeated in the comparison column only when it
                            ' holds the minimum and the summary's start side is misaligned.
                            If childBLStartMatchesBLStartMin IsNot Nothing AndAlso childBLStartMatchesBLStartMin Then

                                If sumMisalignTyp = BaseAlignData.MisalignmentType.Start OrElse sumMisalignTyp = BaseAlignData.MisalignmentType.Both Then
                                    If childBLStartMatchesBLStartMin IsNot Nothing Then
                                        .Cells(childstartrow, startCol + 5).Value = child.BaselineStart.Value.ToString(DATE_FORMAT)
                                    End If
                                End If
                            End If

                            ' Same test for the finish side, against the maximum baseline finish
                            ' of the flagged children.
                            Dim childBLFinishMatchesBLFinishMax As Boolean? = If(child.BaselineFinish Is Nothing, False, child.BaselineFinish = maxBaselineFinish)

                            If childBLFinishMatchesBLFinishMax IsNot Nothing AndAlso childBLFinishMatchesBLFinishMax Then

                                If sumMisalignTyp = BaseAlignData.MisalignmentType.Finish OrElse sumMisalignTyp = BaseAlignData.MisalignmentType.Both Then
                                    If childBLFinishMatchesBLFinishMax IsNot Nothing Then
                                        .Cells(childstartrow, startCol + 6).Value = child.BaselineFinish.Value.ToString(DATE_FORMAT)
                                    End If
                                End If
                            End If

                            ' Child rows take the child template's formatting across all seven
                            ' columns.
                            ExcelHelper.PaintFormatting(childTemplate, reportSheet.Range(reportSheet.Cells(childstartrow, startCol), reportSheet.Cells(childstartrow, startCol + 6)))

                        End With

                        childstartrow += 1
                    Next

                    ' The extra row leaves a blank line between groups: a summary on row 5 with
                    ' children on rows 6 and 7 puts the next summary on row 9.
                    sumStartrow = childstartrow + 1
                Next

                ' Apply Misalign Format to appropriate Summary Cells
                For Each rng In summaryMisalignRanges
                    ' Highlighting runs only after all rows are written, using the cells collected
                    ' during the loop.
                    ApplySummaryMisalignFormat(rng)
                Next
                ' An empty message clears the progress display when the report finishes.
                reportProgress.Invoke("", False)
            Catch ex As Exception
                Throw
            Finally
                ' The template ranges and sheet are COM objects; releasing them here drops this
                ' code's references even when an error is rethrown.
                If Not childTemplate Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(childTemplate)
                If Not summaryTemplate Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(summaryTemplate)
                If Not reportSheet Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(reportSheet)
            End Try
        End Sub

        ''' <summary>
        ''' Gives the cells a solid fill of a fixed color with a white font, setting fill pattern
        ''' and tint as well as color.
        ''' </summary>
        Private Sub ApplySummaryMisalignFormat(range As Excel.Range)
            With range.Interior
                .Pattern = Excel.XlPattern.xlPatternSolid
                .PatternColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                .Color = 5287936
                .TintAndShade = 0
                .PatternTintAndShade = 0
            End With
            With range.Font
                .Color = RGB(255, 255, 255)
                .TintAndShade = 0
            End With
        End Sub

        ''' <summary>
        ''' Returns Nothing when looking up the name throws, which RunReport treats as a missing
        ''' template.
        ''' </summary>
        Private Function GetNamedRange(fromSheet As Excel.Worksheet, rangeName As String) As Excel.Range

            Try
                Return fromSheet.Range(rangeName)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function
    End Class

End Namespace
