Imports Microsoft.Office.Interop
Imports MSP = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model

    Partial Public Class InspectScheduleModel

        '#####################################
        '## IMS sub-criterion check methods ##
        '#####################################


        ' check baselined activities have baseline dates
        Public Sub Check_DECM_MissBslDates(check As InspectScheduleViewModel.InspectCheckData)

            Dim msp_tasks As MSP.Tasks = Nothing
            Dim numerator As Double = 0
            ' Percentage threshold: the check passes when at most 5 percent of counted tasks fail.
            Dim goal As Long = 5
            Dim denominator As Double = 0

            Try

                ' Reset so a count from an earlier run does not carry over when no exclusion pass
                ' runs.
                check.Excluded = 0

                ' set base filter on subcriterion
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No")

                ' add exclusion to base filter
                If UseExclusions Then

                    ' Tasks whose exclusion field holds this check's code drop out of both the
                    ' denominator and the numerator passes.
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")

                Else

                    ' "-" shows that exclusions were not applied, as distinct from zero excluded
                    ' tasks.
                    check.Excluded = "-"

                End If

                ' apply the filter
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ' select the grid view
                ProjectApp.SelectSheet()

                ' SelectSheet selects every row the filter leaves visible, so the selection's task
                ' count is the filtered count.
                msp_tasks = ProjectApp.ActiveSelection.Tasks

                ' No visible task leaves the selection's task collection empty, so the count stays
                ' 0.
                If msp_tasks IsNot Nothing Then

                    denominator = msp_tasks.Count

                End If

                ' now create filter part that is unique to the check logic - all that will be overwritten
                ' base filter plus exclusions will be retained so they match the first pass down these checks

                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Baseline Start", "equals", "NA", "And")
                ' The "Or" joins this row to the Baseline Start row in the group opened above, so
                ' a task fails if either baseline date is NA.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Finish", "equals", "NA", "Or")

                ' apply the filter
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ' select the grid view
                ProjectApp.SelectSheet()

                ' count baselined tasks with missing baseline dates
                msp_tasks = ProjectApp.ActiveSelection.Tasks

                If msp_tasks IsNot Nothing Then

                    numerator = msp_tasks.Count

                    ' insert the current tag into the tag field
                    InsertCurrentTag(check.Tag, msp_tasks, Nothing)

                End If

                ' redo filter depending on exclusions to capture count of activities excluded
                If UseExclusions Then

                    ' set base filter on subcriterion
                    ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No")

                    ' add in the excluded activities
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                    ' Same failing test as the numerator, but with "contains", so only excluded
                    ' tasks that would have failed are counted.
                    ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Baseline Start", "equals", "NA", "And")
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Finish", "equals", "NA", "Or")

                    ' apply the filter
                    If Not SafeFilter(FILTERNAME) Then Exit Sub

                    ' select the grid view
                    ProjectApp.SelectSheet()

                    msp_tasks = ProjectApp.ActiveSelection.Tasks

                    If msp_tasks IsNot Nothing Then

                        check.Excluded = msp_tasks.Count

                    End If

                End If

                ' load the inspection result for this sub-criterion
                check.Count = numerator
                check.Denom = denominator
                ' Example: 3 failing of 120 counted gives 2.5, so Score is True.
                check.Percent = If(denominator = 0, 0, Math.Round(((numerator / denominator * 100)), 2))
                check.Goal = " <= " & goal
                ' The goal is inclusive: exactly 5.00 percent still passes.
                check.Score = CDbl(check.Percent) <= goal

            Catch ex As Exception

                Throw ex

            End Try

        End Sub


        ' check invalid actuals as at the status date
        Public Sub Check_DECM_InvalASAF(check As InspectScheduleViewModel.InspectCheckData)

            ' Actual dates are compared against the project status date read once here.
            Dim sdate As Date
            Dim msp_tasks As MSP.Tasks = Nothing
            Dim numerator As Double = 0
            Dim denominator As Double = 0
            Dim goal As Long = 5

            Try

                check.Excluded = 0

                ' collect current statusdate
                sdate = CDate(ProjectApp.ActiveProject.StatusDate)

                ' set base filter on subcriterion
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", "And")

                ' filter on all invalid actuals condition
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "does not equal", "NA", "And")

                ' add exclusion to base filter
                If UseExclusions Then

                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")

                Else

                    check.Excluded = "-"

                End If

                ' apply the filter
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ' select the grid view
                ProjectApp.SelectSheet()

                ' Counts non-summary, non-excluded tasks that have an actual start, so only
                ' started tasks form the denominator.
                msp_tasks = ProjectApp.ActiveSelection.Tasks

                If msp_tasks IsNot Nothing Then

                    denominator = msp_tasks.Count

                Else

                    ' With no started tasks the numerator is 0, and this keeps the percentage at 0
                    ' instead of dividing by zero.
                    denominator = 1

                End If

                ' now create filter part that is unique to the check logic - all that will be overwritten
                ' base filter plus exclusions will be retained so they match the first pass down these checks

                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Actual Start", "Is greater than", sdate, "And")
                ' Paired with the row above, a start counts only when it is set and later than the
                ' status date.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "does not equal", "NA", "And")
                ' A new group joined with "Or", so a late actual finish fails the task even when
                ' its start is valid.
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Actual Finish", "Is greater than", sdate, "Or")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "does not equal", "NA", "And")

                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And")

                If UseExclusions Then
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
                End If

                ' apply the filter
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ' select the grid view
                ProjectApp.SelectSheet()

                ' count tasks with actual dates after the status date
                msp_tasks = ProjectApp.ActiveSelection.Tasks

                If msp_tasks IsNot Nothing Then

                    numerator = msp_tasks.Count

                    ' insert the current tag into the tag field
                    InsertCurrentTag(check.Tag, msp_tasks, Nothing)

                End If

                ' redo filter depending on exclusions to capture count of activities excluded
                If UseExclusions Then

                    ' set base filter on subcriterion
                    ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", "And")

                    ' add in the excluded activities
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")

                    ' Same late-actual test as the numerator pass, with the exclusion code
                    ' required, so the excluded count matches the rule being checked.
                    ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Actual Start", "Is greater than", sdate, "And")
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "does not equal", "NA", "And")
                    ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Actual Finish", "Is greater than", sdate, "Or")
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "does not equal", "NA", "And")
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And")

                    ' add in the excluded activities
                    ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")


                    ' apply the filter
                    If Not SafeFilter(FILTERNAME) Then Exit Sub

                    ' select the grid view
                    ProjectApp.SelectSheet()

                    msp_tasks = ProjectApp.ActiveSelection.Tasks

                    If msp_tasks IsNot Nothing Then

                        check.Excluded = msp_tasks.Count

                    End If

                End If

                ' load the inspection result for this sub-criterion
                check.Count = numerator
                check.Denom = denominator
                ' Example: 4 failing of 80 started gives 5.0, which still meets the goal.
                check.Percent = Math.Round(((numerator / denominator * 100)), 2)
                check.Goal = " <= " & goal
                check.Score = CDbl(check.Percent) <= goal

            Catch ex As Exception

                Throw ex

            End Try

        End Sub

    End Class

End Namespace
