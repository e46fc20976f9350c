' Runs DCMA checks against the active Microsoft Project plan by rebuilding one named filter
' through FilterEdit, applying it with SafeFilter, selecting the sheet and reading the selected
' tasks. Results go into the InspectCheckData passed in: Count, Denom, Percent, Goal, Score and
' Excluded. With exclusions on, the filter is built again with the exclusion test inverted, so
' excluded tasks are tagged and counted on their own. The CPLI check changes milestones and a
' constraint, recalculates, then resets them before storing its index in saved run data and custom
' document properties.
Imports System.Windows
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

#Region "DCMA Checks"
    ''' <summary>
    ''' Counts unexcluded tasks with no resource names and reports them against _dcmaDivNAF. The
    ''' goal is zero, so 3 such tasks out of 150 give 2% and a failing score.
    ''' </summary>
    Public Sub Check_DCMA_MissingRsc(check As InspectScheduleViewModel.InspectCheckData)
        Dim rscTasks As Tasks
        Dim lgoal As Long = 0
        Try
            'NOTE: A task must have the DCMAXNAF tag added to be excluded from this check.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , True)
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            Else
                check.Excluded = "-"
            End If
            ' An empty Resource Names value is what marks a task as having no resources.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Resource Names", "equals", "", "And")
            ' If the filter cannot be applied, the check returns with only the fields set so far.
            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()
            rscTasks = ProjectApp.ActiveSelection.Tasks
            If rscTasks IsNot Nothing Then
                InsertCurrentTag(check.Tag, rscTasks)
                check.Count = rscTasks.Count
            Else
                check.Count = 0
            End If

            If UseExclusions Then
                ' Same criteria as the main pass except the exclusion test is "contains", so only
                ' tasks that would have failed but carry the exclusion code are tagged and
                ' counted.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF, , True)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Resource Names", "equals", "", "And")
                If Not SafeFilter(FILTERNAME) Then Return
                ProjectApp.SelectSheet()
                rscTasks = ProjectApp.ActiveSelection.Tasks
                If rscTasks IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, rscTasks)
                    check.Excluded = rscTasks.Count
                Else
                    check.Excluded = 0
                End If
            End If

            check.Denom = CLng(_dcmaDivNAF)
            check.Percent = Math.Round(check.Count / check.Denom * 100, 2)
            check.Goal = "  = " & lgoal
            ' Passes only when the count is exactly zero.
            check.Score = (CLng(check.Count) = lgoal)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Denominator is the tasks baselined to finish by the status date. Numerator is those that
    ''' finished after baseline or have no actual finish. For example, 3 of 40 gives 7.5%, which
    ''' fails the 5% goal.
    ''' </summary>
    Public Sub Check_DCMA_MissedTasks(check As InspectScheduleViewModel.InspectCheckData)
        Dim lcount As Double = 0
        ' Starts at 1 so an empty first selection does not divide by zero.
        Dim ldenom As Double = 1
        Dim lgoal As Long = 5

        Dim tasks As Tasks = Nothing

        Try
            ' Preset so the exclusion pass leaves 0 when nothing excluded is found.
            check.Excluded = 0

            'NOTE: Tasks that contain the "X-TOT" text are left out of this check.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT)
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            Else
                check.Excluded = "-"
            End If
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "Is less than Or equal to", ProjectApp.ActiveProject.StatusDate, "And")
            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                ldenom = tasks.Count
            End If

            ' Rebuilt from scratch because the first filter has no late-finish condition.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT)
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            End If
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "Is less than Or equal to", ProjectApp.ActiveProject.StatusDate, "And")
            ' The Parenthesis flag opens a group, so the next "Or" row stays inside it. The filter
            ' reads: not X-TOT, and not excluded, and baseline finish by status date, and (Finish
            ' after Baseline Finish or no Actual Finish).
            ProjectApp.FilterEdit(FILTERNAME, True, , , True, , , "Finish", "Is greater than", "[Baseline Finish]", "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Actual Finish", "equals", "NA", "Or")
            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()

            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                lcount = tasks.Count
                InsertCurrentTag(check.Tag, tasks)
            End If

            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "contains", check.ExcludeCode, "And")

                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "Is less than Or equal to", ProjectApp.ActiveProject.StatusDate, "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , , "Finish", "Is greater than", "[Baseline Finish]", "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Actual Finish", "equals", "NA", "Or")
                If Not SafeFilter(FILTERNAME) Then Return
                ProjectApp.SelectSheet()

                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tasks)
                    check.Excluded = tasks.Count
                End If
            End If

            check.Count = lcount
            check.Denom = ldenom
            check.Percent = Math.Round(lcount / ldenom * 100, 2)
            check.Goal = " <= " & lgoal
            ' Percent is compared directly with 5, the allowed share of missed tasks.
            check.Score = (CDbl(check.Percent) <= lgoal)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Count "-", Denom -1 and blank Excluded mark the check as having no numeric tally.
    ''' Check_OBTEREL_DCMACritPath decides the outcome, and only a Goal of exactly "PASS" scores,
    ''' shown as 100 percent.
    ''' </summary>
    Public Sub Check_DCMA_CritPath(check As InspectScheduleViewModel.InspectCheckData)
        Try
            check.Count = "-"
            check.Denom = -1
            check.Excluded = ""

            Check_OBTEREL_DCMACritPath(check)
            If check.Goal = "PASS" Then
                check.Score = True
                check.Percent = "100"
            Else
                check.Score = False
                check.Percent = "0"
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Selects unfinished, non-LOE tasks that have a major-event value and a baseline finish after
    ''' the status date, then takes the first in Finish order as the path end task. CPLI is (path
    ''' length + slack to baseline finish) / path length.
    ''' </summary>
    Public Sub Check_DCMA_CPLI(check As InspectScheduleViewModel.InspectCheckData)
        Dim cpm_EndTask As Task = Nothing
        Dim cpm_Duration As Double = 0.0
        Dim cpm_slack As Double = 0.0
        Dim milestones() As Milestone = Nothing
        Dim lgoal As Long = 95
        Dim tasks As Tasks = Nothing
        Try

            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , MajorEventFieldName, , "does not equal", "", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , EvtFieldName, "does not equal", "LOE", "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Actual Finish", "equals", "NA", "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "is greater than", ProjectApp.ActiveProject.StatusDate, "And")

            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                ' Selection order follows the view sort, so the sheet is selected again after
                ' sorting for Item(1) to be the first by Finish.
                ProjectApp.Sort("Finish")
                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                'Get key task and info
                cpm_EndTask = tasks.Item(1)
                InsertCurrentTag(check.Tag, Nothing, cpm_EndTask)

                'save milestone dates and route
                milestones = StoreMilestones(tasks)
                ' Milestones are stored before release so ResetMilestones can put them back after
                ' the measurement.
                ReleaseMilestones(tasks)
                ProjectApp.CalculateProject()
                AddinModule.CurrentInstance.InitializeProject()

                'calculate current CPL
                cpm_Duration = ProjectApp.DateDifference(ProjectApp.ActiveProject.StatusDate, cpm_EndTask.Finish) / (ProjectApp.ActiveProject.HoursPerDay * MINSINHOUR)
                'set constraint to baseline finish date
                cpm_EndTask.ConstraintType = PjConstraint.pjFNLT
                cpm_EndTask.ConstraintDate = cpm_EndTask.BaselineFinish
                ProjectApp.CalculateProject()
                'calculate total slack of current path against constraint date - baseline finish
                cpm_slack = cpm_EndTask.TotalSlack / (ProjectApp.ActiveProject.HoursPerDay * MINSINHOUR)

                'Reset original schedule state
                cpm_EndTask.ConstraintType = PjConstraint.pjASAP
                ResetMilestones(milestones)
                ProjectApp.CalculateProject()

                check.Count = "-"
                check.Denom = -1
                check.Excluded = ""

                check.Goal = " >= " & lgoal / 100
                ' A zero-length path would divide by zero, so it gets 0 and fails.
                If cpm_Duration = 0 Then
                    check.Percent = 0
                Else
                    check.Percent = Math.Round((cpm_Duration + cpm_slack) / cpm_Duration, 2)
                End If
                check.Score = (CDbl(check.Percent) * 100 >= lgoal)
                ' Kept in _savedRunData and in the project's custom document properties so the
                ' result, status date, length and end task stay available later.
                _savedRunData.CPLI.PathLength = CLng(cpm_Duration)
                _savedRunData.CPLI.TaskUID = cpm_EndTask.UniqueID
                _savedRunData.CPLI.IndexValue = CSng(check.Percent)
                AddinModule.CurrentInstance.SetCustomDocumentProperty("CPLI_Result", Math.Round(CDbl(check.Percent), 2), MsoDocProperties.msoPropertyTypeFloat)
                AddinModule.CurrentInstance.SetCustomDocumentProperty("CPLI_Date", ProjectApp.ActiveProject.StatusDate, MsoDocProperties.msoPropertyTypeDate)
                AddinModule.CurrentInstance.SetCustomDocumentProperty("CPLI_Length", Math.Round(cpm_Duration, 2), MsoDocProperties.msoPropertyTypeFloat)
                AddinModule.CurrentInstance.SetCustomDocumentProperty("CPLI_UID", cpm_EndTask.UniqueID, MsoDocProperties.msoPropertyTypeNumber)
            Else
                ' No qualifying task leaves all numbers at zero and a failing score.
                check.Count = 0
                check.Excluded = ""
                check.Denom = 0
                check.Percent = 0
                check.Goal = 0
                check.Score = False
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

End Class
End Namespace
