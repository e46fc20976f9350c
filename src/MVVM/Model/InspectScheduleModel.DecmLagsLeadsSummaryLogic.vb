' Runs three DECM schedule checks. Each check builds the shared filter FILTERNAME one criterion at
' a time, applies it, selects the visible rows and reads back the selected tasks. The matching
' tasks are counted and tagged with the check's tag. When exclusions are on, a second pass
' rebuilds the filter to count and tag the tasks that carry the check's exclude code. The lag and
' lead checks score the count as a percentage of _decmDiv against a limit, while the summary-logic
' check scores the raw count against zero; each run replaces whatever filter and selection the
' previous check left.
Imports MSP = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.BackstageHelper
Imports System.Runtime.CompilerServices

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

#Region "DECM Scheduling Checks"

#Region "Logic"

    ''' <summary>
    ''' Check tasks with excessive Lags
    ''' </summary>
    Public Sub Check_DECM_Lags(check As InspectScheduleViewModel.InspectCheckData)

        ' Percentage ceiling: the check passes when the share of lagged tasks is at most 10
        ' percent.
        Const LIMIT As Long = 10

        Dim resultTasks As MSP.Tasks = Nothing

        ' Held as a Double so the percentage division below is floating point; it stays 0 when no
        ' selection is returned.
        Dim numTasks As Double = 0

        Try

            ' Reset so a count from an earlier run does not carry over; later replaced by "-" when
            ' exclusions are off, or by the excluded-task count.
            check.Excluded = 0
            GetDurationDisplay(ProjectApp.ActiveProject.DefaultDurationUnits)
            ' The first FilterEdit creates FILTERNAME, overwriting any earlier definition, and
            ' keeps only unfinished tasks (Actual Finish is NA); later calls append criteria
            ' joined with And.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, "Actual Finish",, "equals", "NA",,, False)
            ' Keeps only rows whose SUMM_SHEET field is No.
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", SUMM_SHEET, "equals", "No", "And",, False)

            If UseExclusions Then
                ' Leaves out tasks whose exclusion field holds this check's exclude code; the
                ' second pass counts those separately.
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And",, False)
            Else
                check.Excluded = "-"
            End If

            ' A plus sign in the Predecessors text marks a link with a positive lag, such as
            ' 12FS+3 days; this criterion also opens a parenthesised group.
            ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", "Predecessors", "contains", "+", "And",, False)

            ' If the filter cannot be applied, the method returns early and leaves Count, Percent
            ' and Score unchanged.
            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ' Selecting the sheet makes the filtered rows the active selection, which is how the
            ' matches are read back here.
            ProjectApp.SelectSheet()

            resultTasks = ProjectApp.ActiveSelection.Tasks

            ' Guarded because Tasks may be Nothing; in that case numTasks stays 0 and nothing is
            ' tagged.
            If resultTasks IsNot Nothing Then
                numTasks = resultTasks.Count
                InsertCurrentTag(check.Tag, resultTasks, Nothing)
            End If

            If UseExclusions Then

                ' Rebuilds the same filter with the exclusion test switched to contains, so this
                ' pass finds the tasks that the first pass left out because of the exclude code.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, "Actual Finish",, "equals", "NA",,, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", SUMM_SHEET, "equals", "No", "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", "Predecessors", "contains", "+", "And",, False)

                If Not SafeFilter(FILTERNAME) Then
                    Exit Sub
                End If

                ProjectApp.SelectSheet()

                resultTasks = ProjectApp.ActiveSelection.Tasks

                If resultTasks IsNot Nothing Then
                    ' Excluded tasks get the tag prefixed with EXCLUDE_TAG so they can be told
                    ' apart from the counted ones.
                    InsertCurrentTag($"{EXCLUDE_TAG}{check.Tag}", resultTasks, Nothing)
                    check.Excluded = resultTasks.Count
                End If

            End If

            check.Count = numTasks
            check.Denom = _decmDiv
            ' Example: 7 lagged tasks with _decmDiv of 200 gives 7 / 200 * 100 = 3.5, which passes
            ' against the limit of 10.
            check.Percent = Math.Round((numTasks / _decmDiv) * 100, 2)
            check.Goal = $" <= {LIMIT}"
            check.Score = check.Percent <= LIMIT

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Check tasks with excessive Leads
    ''' </summary>
    Public Sub Check_DECM_Leads(check As InspectScheduleViewModel.InspectCheckData)

        ' Leads are held to a tighter ceiling of 2 percent.
        Const LIMIT As Long = 2

        Dim resultTasks As MSP.Tasks = Nothing

        Dim numTasks As Double = 0

        Try

            check.Excluded = 0
            GetDurationDisplay(ProjectApp.ActiveProject.DefaultDurationUnits)

            ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, "Actual Finish",, "equals", "NA",,, False)
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", SUMM_SHEET, "equals", "No", "And",, False)

            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And",, False)
            Else
                check.Excluded = "-"
            End If

            ' A minus sign in the Predecessors text marks a negative lag, which is a lead, such as
            ' 12FS-2 days.
            ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", "Predecessors", "contains", "-", "And",, False)

            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ProjectApp.SelectSheet()

            resultTasks = ProjectApp.ActiveSelection.Tasks

            If resultTasks IsNot Nothing Then
                numTasks = resultTasks.Count
                InsertCurrentTag(check.Tag, resultTasks, Nothing)
            End If

            If UseExclusions Then
                ' The second pass mirrors the first, using contains in place of does not contain
                ' on the exclusion field.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, "Actual Finish",, "equals", "NA",,, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", SUMM_SHEET, "equals", "No", "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Predecessors", "contains", "-", "And",, False)

                If Not SafeFilter(FILTERNAME) Then
                    Exit Sub
                End If

                ProjectApp.SelectSheet()

                resultTasks = ProjectApp.ActiveSelection.Tasks

                If resultTasks IsNot Nothing Then
                    InsertCurrentTag($"{EXCLUDE_TAG}{check.Tag}", resultTasks, Nothing)
                    check.Excluded = resultTasks.Count
                End If

            End If

            check.Count = numTasks
            check.Denom = _decmDiv
            ' Example: 7 tasks over a _decmDiv of 200 gives 3.5 percent, which fails against the 2
            ' percent ceiling.
            check.Percent = Math.Round((numTasks / _decmDiv) * 100, 2)
            check.Goal = $"  <= {LIMIT}"
            check.Score = check.Percent <= LIMIT

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' This check is unique; instead of calculating a percentage, it checks for the number of summary-level
    ''' tasks that are logic-linked. 'Good' presentation suggests that there are none so the result should be zero
    ''' Check tasks with summary predecessors or successors
    ''' </summary>
    Public Sub Check_DECM_SummLog(check As InspectScheduleViewModel.InspectCheckData)

        ' A limit of zero means that any logic-linked summary task fails the check.
        Const LIMIT As Long = 0

        Dim resultTasks As MSP.Tasks = Nothing

        Dim numTasks As Double = 0

        Try

            check.Excluded = 0

            ' Creates the filter for summary rows, with the ShowSummaryTasks argument set to True
            ' so the filter does not hide the summary rows themselves.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, SUMM_SHEET,, "equals", "Yes",, True, False)

            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And",, False)
            End If

            ' A non-empty Predecessors field means the summary task has an incoming link.
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Predecessors", "does not equal", "", "And",, False)
            ' The Or with a new parenthesised group adds a second branch, summary tasks with
            ' non-empty Successors, so the filter keeps summaries linked in either direction.
            ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", SUMM_SHEET, "equals", "Yes", "Or",, False)

            If UseExclusions Then
                ' The exclusion test is repeated here so that excluded summaries are also dropped
                ' from the Or branch.
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And",, False)
            End If

            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Successors", "does not equal", "", "And",, False)

            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ProjectApp.SelectSheet()

            resultTasks = ProjectApp.ActiveSelection.Tasks

            If resultTasks IsNot Nothing Then
                numTasks = resultTasks.Count
                InsertCurrentTag(check.Tag, resultTasks, Nothing)
            End If

            If UseExclusions Then
                ' The exclusion pass builds the same two branches with contains on the exclusion
                ' field, counting the summaries that the first pass skipped.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, SUMM_SHEET,, "equals", "Yes",, True, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, SUMM_SHEET,, "equals", "Yes",, True, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Predecessors", "does not equal", "", "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", SUMM_SHEET, "equals", "Yes", "Or",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Successors", "does not equal", "", "And",, False)

                If Not SafeFilter(FILTERNAME) Then
                    Exit Sub
                End If

                ProjectApp.SelectSheet()

                resultTasks = ProjectApp.ActiveSelection.Tasks

                If resultTasks IsNot Nothing Then

                    InsertCurrentTag($"{EXCLUDE_TAG}{check.Tag}", resultTasks, Nothing)
                    check.Excluded = resultTasks.Count

                End If

            End If

            check.Count = numTasks
            ' A Denom of -1 and a Percent of "-" show that no percentage applies to this check.
            check.Denom = -1
            check.Percent = "-"
            check.Goal = $"  = {LIMIT}"
            ' Sets AltCountScore instead of Score, which is true only when the count is zero; for
            ' example, a count of 1 fails.
            check.AltCountScore = numTasks = LIMIT

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

#End Region

End Class
End Namespace
