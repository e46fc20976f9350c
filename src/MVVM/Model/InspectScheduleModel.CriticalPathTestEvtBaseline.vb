' Runs five schedule-quality checks against the active Microsoft Project plan and writes each
' result into the InspectCheckData it is given. Four checks build a task filter under the shared
' name FILTERNAME through FilterEdit calls, apply it with SafeFilter, select the sheet and read
' ActiveSelection.Tasks, treating Nothing as no matching tasks. Matching tasks are counted and
' tagged through InsertCurrentTag. The critical path test instead changes the schedule
' temporarily, lengthening one task and recalculating, then restores it and writes CPT_Result and
' CPT_Date into custom document properties. The baseline check walks the task collection directly
' instead of filtering.
Imports System.Windows
Imports MSP = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.EnumHelper
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.Model.Inspect
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel
Imports MSO = Microsoft.Office.Core
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Security.Policy

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

    ''' <summary>
    ''' The test stores the milestones and passes them to ReleaseMilestones, then stops if any task
    ''' has negative slack. It then takes the earliest-starting unfinished, non-summary task with
    ''' zero total slack and adds 600 days to its duration. It passes only if the project finish
    ''' moves by exactly that amount, and then undoes the change.
    ''' </summary>
    Public Sub Check_OBTEREL_DCMACritPath(ByVal check As InspectCheckData)
        ' Set just after the first task is lengthened and cleared once its duration is written
        ' back; only the Catch block reads it.
        Dim showMsgBox As Boolean = False
        Dim firstTask As Task = Nothing
        Try
            ' This check reports pass or fail rather than a task count, so Count holds a dash.
            check.Count = "-"
            check.Goal = "FAIL"
            'a fail result will return a value of 2
            AddinModule.CurrentInstance.SetCustomDocumentProperty("CPT_Result", 2, MSO.MsoDocProperties.msoPropertyTypeNumber)
            AddinModule.CurrentInstance.InitializeProject()

            '=============================================
            'Count or Select the valid sums/milestones...
            '=============================================
            With ProjectApp
                'filter in Major Milestones ... these will be subject to increased duration
                .FilterEdit(FILTERNAME, True, True, True, , , MajorEventFieldName, , "does not equal", "", , False, False)
                ' If the filter cannot be applied the check ends here with the failing result
                ' already recorded.
                If (Not SafeFilter(FILTERNAME)) Then
                    Exit Sub
                End If
                .SelectSheet()
                Dim tasksFilterMilestones As Tasks = .ActiveSelection.Tasks
                If (tasksFilterMilestones Is Nothing) Then
                    Dim msgText As String = String.Format("Process must end because there are no tasks identified as milestones. Please check the field '{0}'.", MajorEventFieldName)
                    Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(msgText, _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                    Exit Sub
                End If

                ' The milestones are stored here so ResetMilestones can put them back after the
                ' negative-slack stop, the no-zero-slack stop and the test itself.
                Dim milestones As Milestone() = StoreMilestones(tasksFilterMilestones)
                ' Release runs on the same filtered Tasks before CalculateProject, so the slack
                ' filters below see the recalculated schedule.
                ReleaseMilestones(tasksFilterMilestones)
                .CalculateProject()

                '=============================================================
                'Confirm the number of Sums/Milestones that have negative slack
                '=============================================================

                AddinModule.CurrentInstance.InitializeProject()

                ' Any task with total slack below zero stops the test; the stored milestones are
                ' put back and the plan is recalculated before leaving.
                .FilterEdit(FILTERNAME, True, True, True, , , "Total Slack", , "is less than", "0", , False, False)

                If (Not SafeFilter(FILTERNAME)) Then
                    Exit Sub
                End If
                .SelectSheet()
                Dim selectedTasks As Tasks
                selectedTasks = .ActiveSelection.Tasks
                If (selectedTasks IsNot Nothing) Then
                    Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("The DCMA Critical Path check found negative slack in your schedule. Please resolve this in order to continue this check.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                    ResetMilestones(milestones)
                    .CalculateProject()
                    AddinModule.CurrentInstance.InitializeProject()
                    .SelectRow(1, False)
                    Exit Sub
                End If

                'GET THE PROJECT FINISH DATE PRIOR TO THE CPT...
                Dim ProjFinishPrior As Date = .ActiveProject.ProjectFinish

                'GET THE FUTURE PROJECT FINISH DATE (+600 DAYS)...
                Dim ProjFinishExpected As Date = .DateAdd(ProjFinishPrior, DaystoMins(600, .ActiveProject.HoursPerDay))

                '==================================
                'Run the actual CPT check technical
                '==================================
                SafeFilter("All Tasks")
                ' The first call creates and overwrites the filter; the next two add rows joined
                ' with And, so a task must have zero slack, no actual finish and not be a summary.
                .FilterEdit(FILTERNAME, True, True, True, , , "Total Slack", , "equals", "0", , False, False)
                .FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And", , False)
                .FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And", , False)
                If (Not SafeFilter(FILTERNAME)) Then
                    Exit Sub
                End If

                ' Sorting by Start makes Item(1) the earliest-starting candidate, since the
                ' collection is 1-based.
                .Sort("Start")

                .SelectSheet()
                selectedTasks = .ActiveSelection.Tasks
                If (selectedTasks Is Nothing) Then
                    ' With no candidate task the milestones are restored and the check ends as a
                    ' failure.
                    Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("The DCMA Critical Path check cannot continue since there are no incomplete tasks with 0 Total Slack.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                    ResetMilestones(milestones)
                    .CalculateProject()
                    Exit Sub
                End If

                'Get the first Task ID
                firstTask = selectedTasks.Item(1)

                ' The exact original duration is saved so it can be written back rather than
                ' recomputed.
                Dim savDur = firstTask.Duration

                ' The flag is set only after this assignment, so a failure in the assignment
                ' itself triggers no rollback.
                firstTask.Duration += DaystoMins(600, .ActiveProject.HoursPerDay)
                showMsgBox = True

                .CalculateProject()

                ' Equality is strict: if network logic absorbs part of the delay, or pushes the
                ' finish further, the finish differs from ProjFinishExpected and Goal stays FAIL.
                If .ActiveProject.ProjectFinish = ProjFinishExpected Then
                    check.Goal = "PASS"
                    'a pass result will return a value of 0
                    AddinModule.CurrentInstance.SetCustomDocumentProperty("CPT_Result", 0, MSO.MsoDocProperties.msoPropertyTypeNumber)
                End If
                ' The status date is recorded whether the test passed or failed.
                AddinModule.CurrentInstance.SetCustomDocumentProperty("CPT_Date", Format(.ActiveProject.StatusDate, EXPDATEFMT), MSO.MsoDocProperties.msoPropertyTypeDate)

                ' The duration is restored before the milestones, and only then is the plan
                ' recalculated.
                firstTask.Duration = savDur
                showMsgBox = False

                '============================================================================================
                'Reset the Duration to its original value
                '============================================================================================
                ResetMilestones(milestones)

                .CalculateProject()
                AddinModule.CurrentInstance.InitializeProject()
                SafeFilter("All Tasks")

                ' Only a finish later than the saved one is reported; the user is told to close
                ' without saving.
                If .ActiveProject.ProjectFinish > ProjFinishPrior Then
                    Dim msgText As String = $"After task ID '{firstTask.ID}' had its duration increased/decreased for the Critical Path Test, " &
                                        $"the Project Finish date did not pull back to its original value of '{ProjFinishPrior.ToString}'. " &
                                           "You should close the schedule without saving, and then determine what network logic caused " &
                                           "the Project Finish to remain in the future after the duration was reset."
                    Core.Message.ShowMessage(New Core.ShowMessageBoxArgs(msgText, _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                End If

            End With
        Catch ex As System.Exception
            ' The VB And here evaluates both sides. When the flag is true, firstTask has already
            ' been set. The rollback subtracts the offset because savDur is declared inside the
            ' Try block and is not in scope here.
            If Not ProjectApp Is Nothing And showMsgBox Then
                ' showMsgBox is true only while the duration is lengthened, so this
                ' rollback runs only then. It subtracts from firstTask.
                firstTask.Duration -= DaystoMins(600, ProjectApp.ActiveProject.HoursPerDay)
            End If
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Counts non-summary tasks that have not started and have an empty Predecessors field, and
    ''' tags each one.
    ''' </summary>
    Public Sub Check_OBTEREL_MissingPreds(ByVal check As InspectCheckData)
        Try
            Dim selectedTasks As Tasks
            check.Count = 0
            With ProjectApp

                .FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", , False, False)
                .FilterEdit(FILTERNAME, True, , , , , "", "Predecessors", "equals", "", "And", , False)
                .FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "equals", "NA", "And", , False)
                ' An early exit here skips the final reset to All Tasks below.
                If (Not SafeFilter(FILTERNAME)) Then
                    Exit Sub
                End If
                .SelectSheet()
                selectedTasks = .ActiveSelection.Tasks
                If (selectedTasks IsNot Nothing) Then
                    check.Count = selectedTasks.Count
                    InsertCurrentTag(check.Tag, selectedTasks)
                End If
                ' AltCountScore becomes True only when the count equals "0", meaning no task
                ' matched.
                check.AltCountScore = check.Count = "0"
            End With
            SafeFilter("All Tasks")
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Counts unfinished, non-summary tasks with no successors, leaving out any task whose
    ''' major-event field holds a value, and tags each one.
    ''' </summary>
    Public Sub Check_OBTEREL_MissingSuccs(ByVal check As InspectCheckData)
        Try
            Dim selectedTasks As Tasks
            check.Count = 0
            With ProjectApp

                .FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", , False, False)
                .FilterEdit(FILTERNAME, True, , , , , "", "Successors", "equals", "", "And", , False)
                ' Tasks flagged as major events are exempt from the missing-successor rule.
                .FilterEdit(FILTERNAME, True, , , , , "", MajorEventFieldName, "equals", "", "And", , False)
                .FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And", , False)
                If (Not SafeFilter(FILTERNAME)) Then
                    Exit Sub
                End If
                .SelectSheet()
                selectedTasks = .ActiveSelection.Tasks
                If (selectedTasks IsNot Nothing) Then
                    check.Count = selectedTasks.Count
                    InsertCurrentTag(check.Tag, selectedTasks)
                End If
                check.AltCountScore = check.Count = "0"
            End With
            SafeFilter("All Tasks")
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Flags tasks whose EVT field holds a value that is not in the pipe-separated AllowedEVTS
    ''' list.
    ''' </summary>
    Public Sub Check_OBTEREL_UnknownEVT(ByVal check As InspectCheckData)
        Try
            Dim selectedTasks As Tasks
            check.Count = 0

            ' For "A|B|" the split gives {"A","B",""}, and the filter becomes EVT <> "A" And EVT
            ' <> "B" And EVT <> "". If AllowedEVTS is empty, Split returns one empty element, so
            ' every task with any EVT value matches.
            Dim lsts As Object = Split(AllowedEVTS, "|")
            With ProjectApp
                For n As Integer = LBound(lsts) To UBound(lsts)
                    ' Only the first element creates and overwrites the filter, and it is used
                    ' even when empty; later empty elements, such as a trailing pipe, are skipped.
                    If n = LBound(lsts) Then
                        .FilterEdit(FILTERNAME, True, True, True, , , EvtFieldName, , "does not equal", lsts(n), , True, False)
                    Else
                        If lsts(n) <> "" Then
                            .FilterEdit(FILTERNAME, True, , , , , "", EvtFieldName, "does not equal", lsts(n), "And", , False)
                        End If
                    End If

                Next
                ' This row excludes tasks with no EVT value, so a blank is not counted as unknown.
                .FilterEdit(FILTERNAME, True, , , , , "", EvtFieldName, "does not equal", "", "And", , False)
                If (Not SafeFilter(FILTERNAME)) Then
                    Exit Sub
                End If
                .SelectSheet()
                selectedTasks = .ActiveSelection.Tasks
                If (selectedTasks IsNot Nothing) Then
                    check.Count = selectedTasks.Count
                    InsertCurrentTag(check.Tag, selectedTasks)
                End If
                check.AltCountScore = check.Count = "0"
            End With
            SafeFilter("All Tasks")
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Checks each active task's baseline fields in a fixed order and counts a task at most once,
    ''' at the first rule it breaks. A task is flagged when only one baseline date is present, when
    ''' start falls after finish, or when the duration is not numeric or its text is empty. It is
    ''' also flagged when the duration text has a disallowed character or no digit, or when the
    ''' start or finish text does not match its value.
    ''' </summary>
    Public Sub Check_OBTEREL_InvalidBSLData(ByVal check As InspectCheckData)

        Dim i As Integer
        Dim tCount As Long = 0
        Dim sText As String
        Dim foundNum As Boolean
        Dim foundAlpha As Boolean
        Dim rowsProcessed As Long = 0

        Try
            check.Count = 0

            tCount = 0
            For Each currentTask As Task In ProjectApp.Application.ActiveProject.Tasks
                ' Blank rows in the task collection come back as Nothing and are skipped, along
                ' with inactive tasks.
                If currentTask Is Nothing OrElse Not currentTask.Active Then
                    Continue For
                End If

                rowsProcessed += 1 'increment number of tasks processed
                ' The percentage uses the full task count. For example, 150 of 400 gives 37.5,
                ' which Math.Round takes to 38.
                If rowsProcessed Mod 50 = 0 Then 'update status every 50th task
                    ViewModel.UpdateProgress(_statusCurrent, _statusTotal, $"{_statusText} ... {Math.Round(rowsProcessed / ProjectApp.Application.ActiveProject.Tasks.Count * 100, 0)}% Complete")
                End If

                ' These first two branches catch a baseline that has one date but not the other.
                If Not IsDate(currentTask.BaselineStart) And IsDate(currentTask.BaselineFinish) Then
                    tCount += 1
                    InsertCurrentTag(check.Tag, , currentTask)
                ElseIf IsDate(currentTask.BaselineStart) And Not IsDate(currentTask.BaselineFinish) Then
                    tCount += 1
                    InsertCurrentTag(check.Tag, , currentTask)
                ElseIf currentTask.BaselineStart > currentTask.BaselineFinish Then
                    tCount += 1
                    InsertCurrentTag(check.Tag, , currentTask)
                ElseIf Not IsNumeric(currentTask.BaselineDuration) Then
                    tCount += 1
                    InsertCurrentTag(check.Tag, , currentTask)
                ElseIf String.IsNullOrEmpty(currentTask.BaselineDurationText.ToString) Then
                    tCount += 1
                    InsertCurrentTag(check.Tag, , currentTask)
                Else
                    sText = currentTask.BaselineDurationText.ToString
                    foundNum = False
                    foundAlpha = False
                    ' Only letters, digits, whitespace and a period are allowed, and at least one
                    ' digit is required. "5 days" and "2.5 wks" pass, "days" fails for lacking a
                    ' digit, and "5 days?" fails on the question mark.
                    For i = 0 To sText.Length - 1
                        If Not Char.IsLetterOrDigit(sText(i)) And
                       Not Char.IsWhiteSpace(sText(i)) And
                       sText(i) <> "." Then
                            foundAlpha = True
                        ElseIf Char.IsDigit(sText(i)) Then
                            foundNum = True
                        End If
                    Next
                    ' The task is tagged when no digit was seen or any other character turned up.
                    If Not foundNum Or foundAlpha Then
                        tCount += 1
                        InsertCurrentTag(check.Tag, , currentTask)
                    Else
                        If IsDate(currentTask.BaselineStart) Then
                            'this expects the text value to match the default date format in MP.  If not matching, then
                            'the text must have changed for the baseline data from a previous date formatted text value.
                            If currentTask.BaselineStartText <> ProjectApp.DateFormat(currentTask.BaselineStart, ProjectApp.DefaultDateFormat) Then
                                tCount += 1
                                InsertCurrentTag(check.Tag, , currentTask)
                                Continue For
                            End If
                        ElseIf currentTask.BaselineStartText <> CType(currentTask.BaselineStart, String) Then
                            ' Continue For skips the finish test, so a task with both texts wrong
                            ' is counted once.
                            tCount += 1
                            InsertCurrentTag(check.Tag, , currentTask)
                            Continue For
                        End If

                        ' The same text-versus-value rule is applied to the baseline finish. No
                        ' Continue is needed because this is the last test.
                        If IsDate(currentTask.BaselineFinish) Then
                            If currentTask.BaselineFinishText <> ProjectApp.DateFormat(currentTask.BaselineFinish, ProjectApp.DefaultDateFormat) Then
                                tCount += 1
                                InsertCurrentTag(check.Tag, , currentTask)
                            End If
                        ElseIf currentTask.BaselineFinishText <> CType(currentTask.BaselineFinish, String) Then
                            tCount += 1
                            InsertCurrentTag(check.Tag, , currentTask)
                        End If
                    End If
                End If
            Next

            ' The total is written only after the loop, so an exception partway through leaves
            ' Count at 0.
            check.Count = tCount
            check.AltCountScore = check.Count = "0"

        Catch ex As System.Exception
            Throw ex
        End Try

    End Sub

End Class
End Namespace
