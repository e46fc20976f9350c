Imports MSP = Microsoft.Office.Interop.MSProject
Imports System.Windows.Controls
Imports ScheduleAssistant.Common
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model

Partial Public Class InspectScheduleModel

#Region " Variables && Return Data Objects "

#End Region

#Region " DCMA Checks "
    ''' <summary>
    ''' Passes when tasks with any of the four hard constraint types make up at most 5% of the
    ''' denominator.
    ''' </summary>
    Public Sub Check_DCMA_HardConstraints(check As InspectScheduleViewModel.InspectCheckData)
        Dim taskCount As Double = 0
        Dim thresholdPercent As Long = 5
        Dim tasks As MSP.Tasks = Nothing

        Try
            ' The FilterEdit call below creates and overwrites the filter, so no criteria carry
            ' over from the previous check.
            check.Excluded = 0

            ' Get all tasks without the NAF code.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , , False)

            If UseExclusions Then
                ' Leave out tasks with an exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And", , False)
            Else
                ' A dash instead of a count shows that exclusions were not applied.
                check.Excluded = "-"
            End If

            ' Get tasks with hard constraints
            ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Constraint Type", "equals", "Must Finish On", "And", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Constraint Type", "equals", "Must Start On", "Or", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Constraint Type", "equals", "Start No Later Than", "Or", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Constraint Type", "equals", "Finish No Later Than", "Or", , False)

            ' On failure the check keeps whatever Count, Percent and Score it already had.
            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            ' An empty filter result gives no selection, so the count stays 0 and nothing is
            ' tagged.
            If tasks IsNot Nothing Then
                taskCount = tasks.Count
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If
            ' Count the excluded tasks.

            If UseExclusions Then

                ' Get all tasks without the NAF code.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , , False)
                ' Get tasks with an exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And", , False)
                ' Get excluded tasks with hard constraints
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Constraint Type", "equals", "Must Finish On", "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Constraint Type", "equals", "Must Start On", "Or", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Constraint Type", "equals", "Start No Later Than", "Or", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Constraint Type", "equals", "Finish No Later Than", "Or", , False)

                If Not SafeFilter(FILTERNAME) Then Exit Sub
                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tasks, Nothing)
                    check.Excluded = tasks.Count
                End If
            End If
            ' Fill in the check fields
            check.Count = CStr(taskCount)
            ' For example, 3 matching tasks out of 120 gives 2.5, which passes the 5% goal.
            check.Denom = _dcmaDivNAF
            check.Percent = CStr(Math.Round(taskCount / _dcmaDivNAF * 100, 2))

            check.Goal = " <= " & thresholdPercent
            ' The comparison uses the rounded percent, so 5.004 becomes 5 and passes.
            check.Score = CDbl(check.Percent) <= thresholdPercent
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ' High Float is defined as total float greater than 44
    Public Sub Check_DCMA_HighFloat(check As InspectScheduleViewModel.InspectCheckData)
        Dim thresholdPercent As Long = 5
        ' The text from GetDurationDisplay(7) is appended so the value is read as a duration. Both
        ' filter passes use this number.
        Dim dayCount As Long = 44
        Dim tasks As MSP.Tasks = Nothing

        Dim taskCount As Double = 0

        Try
            check.Excluded = 0
            ' Get all tasks without the NAF code.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , , False)

            If UseExclusions Then
                ' Leave out tasks with an exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And", , False)
            Else
                check.Excluded = "-"
            End If
            ' Get tasks with high total float
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Total Slack", "Is greater than",
                                  dayCount & GetDurationDisplay(7), "And", , False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                taskCount = tasks.Count
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If
            ' Count the excluded tasks.

            If UseExclusions Then
                ' Get all tasks without the NAF code.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , , False)
                ' Get tasks with an exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And", , False)
                ' Get excluded tasks with high total float
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Total Slack", "Is greater than",
                                      dayCount & GetDurationDisplay(7), "And", , False)

                If Not SafeFilter(FILTERNAME) Then Exit Sub
                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tasks, Nothing)
                    check.Excluded = tasks.Count
                End If
            End If

            ' Fill in the check fields
            check.Count = CStr(taskCount)
            check.Denom = _dcmaDivNAF
            ' The float threshold is 44 while the goal is 5%. For example, 10 of 150 tasks gives
            ' 6.67, which fails.
            check.Percent = CStr(Math.Round(taskCount / _dcmaDivNAF * 100, 2))

            check.Goal = " <= " & thresholdPercent
            check.Score = CDbl(check.Percent) <= thresholdPercent
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ' Tasks with negative float.
    Public Sub Check_DCMA_NegFloat(check As InspectScheduleViewModel.InspectCheckData)
        Dim tasks As MSP.Tasks = Nothing
        Dim taskCount As Double = 0
        Dim taskGoal As Long = 0

        Try
            check.Excluded = 0
            ' Get all tasks without the NAF code.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , , False)
            If UseExclusions Then
                ' Leave out tasks with an exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And", , False)
            Else
                check.Excluded = "-"
            End If
            ' Get tasks with negative total float
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Total Slack", "Is less than", 0, "And", , False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                taskCount = tasks.Count
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If
            ' Count the excluded tasks.
            If UseExclusions Then
                ' Get all tasks without the NAF code.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , , False)
                ' Get tasks with an exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And", , False)
                ' Get excluded tasks with negative total float.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Total Slack", "Is less than", 0, "And", , False)

                If Not SafeFilter(FILTERNAME) Then Exit Sub
                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tasks, Nothing)
                    check.Excluded = tasks.Count
                End If
            End If

            ' Fill in the check fields
            check.Count = CStr(taskCount)
            check.Denom = _dcmaDivNAF
            check.Percent = CStr(Math.Round(taskCount / _dcmaDivNAF * 100, 2))

            check.Goal = "  = " & taskGoal
            ' The goal is an exact match with the task count. One negative-float task out of
            ' 30000 rounds to 0.00 but still fails.
            check.Score = taskCount = taskGoal
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

End Class
End Namespace
