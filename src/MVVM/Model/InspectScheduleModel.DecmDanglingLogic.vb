#Region " Imports "

Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Code
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.Core.Util
Imports ScheduleAssistant.Core.Util.ScheduleUtilities
Imports ScheduleAssistant.Code.Util
Imports ScheduleAssistant.Core.Util.FilterUtilities
Imports ScheduleAssistant.MVVM.ViewModel

#End Region 'Imports

Namespace MVVM.Model
Partial Public Class InspectScheduleModel


#Region " Properties "

#End Region 'Properties


    ''' <summary>
    ''' Counts unfinished, non-summary tasks that have an SS or FF predecessor, tags them, and
    ''' scores their share of _decmDiv against a 15% ceiling.
    ''' </summary>
    Public Sub Check_DECM_SSFFRels(ByVal check As InspectScheduleViewModel.InspectCheckData)


        Dim usrTasks As Tasks = Nothing
        Dim decmd As Double = 0.0

        Const BASEDUR As Long = 15

        Try

            If UseExclusions Then
                'Code 0 Excludes Not Applicable Codes Like Manual Tasks and LOE
                'Code is set to "U" by Earned Value Macro. This macro checks for
                'Exceptional schedules by using Code 0 for the total scoped tasks
                'and then Code "U" a second time. This allows the LOE and Manual
                'Tasks to be part of the evaluation. Because the codes are set to
                '"U", the value of the Code is no longer "1" or "0", so the Accepted
                'Code, 0 is converted to "1" allowing it to be used by the check.
                check.Excluded = 0
            Else
                check.Excluded = "-"
            End If

            'Set filter to get SS and FF for all tasks
            ProjectApp.FilterEdit(FILTERNAME, , True, True, , , "Actual Finish", , "equals", "NA")
            ' Later criteria go in as NewFieldName with no Create flag, so each one is appended to
            ' the filter made on the line above.
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , SUMM_SHEET, "equals", "No", "And")
            If UseExclusions Then ProjectApp.FilterEdit(FILTERNAME, , , , , , , ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            'With these 2 backwards I can now just or the 4 to get the ones I want
            ProjectApp.FilterEdit(FILTERNAME, , , , True, , , "Predecessors", "contains", "SS", "And")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Predecessors", "contains", "FF", "Or")

            ' Leaving here keeps every result field of check as it was before this call.
            If SafeFilter(FILTERNAME) = False Then Exit Sub

            ProjectApp.SelectSheet()
            usrTasks = ProjectApp.ActiveSelection.Tasks
            If Not usrTasks Is Nothing Then
                ' With exclusions on, this count leaves out tasks carrying the exclusion code.
                ' They are counted separately below and never added to Count.
                decmd = usrTasks.Count
                InsertCurrentTag(check.Tag, usrTasks)
            End If

            '-------------

            If UseExclusions Then
                'Set filter to get SS and FF for all tasks
                ProjectApp.FilterEdit(FILTERNAME, , True, True, , , "Actual Finish", , "equals", "NA")
                ProjectApp.FilterEdit(FILTERNAME, , , , , , , SUMM_SHEET, "equals", "No", "And")
                ' This is the same filter with "contains" in place of "does not contain", so it
                ' selects exactly the excluded tasks.
                ProjectApp.FilterEdit(FILTERNAME, , , , , , , ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                'With these 2 backwards I can now just or the 4 to get the ones I want
                ProjectApp.FilterEdit(FILTERNAME, , , , True, , , "Predecessors", "contains", "SS", "And")
                ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Predecessors", "contains", "FF", "Or")

                If SafeFilter(FILTERNAME) = False Then Exit Sub

                ProjectApp.SelectSheet()
                usrTasks = ProjectApp.ActiveSelection.Tasks
                If Not usrTasks Is Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, usrTasks)
                    check.Excluded = usrTasks.Count
                End If
            End If

            '----------------

            check.Count = decmd
            check.Denom = _decmDiv
            ' Double division, so a zero _decmDiv gives Infinity or NaN, not an exception.
            ' Example: 12 tasks over 400 gives 3.0, which scores True against 15.
            check.Percent = Math.Round((decmd / _decmDiv) * 100, 2)
            check.Goal = " <= " & BASEDUR
            check.Score = (check.Percent <= BASEDUR)

        Catch ex As Exception

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Counts unfinished tasks that lack a predecessor, lack a successor, or have only one-sided
    ''' SS/FF logic. Tasks on the earliest baseline start or latest baseline finish are skipped.
    ''' </summary>
    Public Sub Check_DECM_Dangling(ByVal check As InspectScheduleViewModel.InspectCheckData)

        Dim usrTasks As Tasks = Nothing
        Dim usrTask As Task = Nothing
        Dim tdl As TaskDependency
        Dim critStartDate As String = ""
        Dim critFinishDate As String = ""
        Dim count As Double = 0
        Dim denomCount As Double = 0
        Dim excluded As Long = 0
        Dim scoredCount As Long = 0
        Dim counter As Long = 0
        Dim hasPred As Boolean = False
        Dim hasSucc As Boolean = False

        Try

            ' -1 is what Excluded reports when exclusions are off.
            If UseExclusions = False Then excluded = -1

            'Identify start milestone
            SafeFilter("All Tasks")
            ProjectApp.FilterEdit(FILTERNAME, , True, True, , , SUMM_SHEET, , "equals", "No")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Baseline Start", "does not equal", "NA", "And")
            If SafeFilter(FILTERNAME) = False Then Exit Sub
            ' Ascending sort puts the earliest baseline start first. Renumber False leaves task
            ' IDs unchanged.
            ProjectApp.Sort("Baseline Start", , , , , , False)
            ProjectApp.SelectSheet()
            usrTasks = ProjectApp.ActiveSelection.Tasks
            If Not usrTasks Is Nothing Then
                ' Task collections are 1-based. The date is built as text because it is used as a
                ' filter value further down.
                critStartDate = (CDate(usrTasks(1).BaselineStart).ToShortDateString & " " & CDate(usrTasks(1).BaselineStart).ToShortTimeString)
            End If

            'Identify finish milestone
            SafeFilter("All Tasks")
            ProjectApp.FilterEdit(FILTERNAME, , True, True, , , SUMM_SHEET, , "equals", "No")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Baseline Finish", "does not equal", "NA", "And")
            If SafeFilter(FILTERNAME) = False Then Exit Sub
            ' Second argument False sorts descending, so the first task has the latest baseline
            ' finish.
            ProjectApp.Sort("Baseline Finish", False, , , , , False)
            ProjectApp.SelectSheet()
            usrTasks = ProjectApp.ActiveSelection.Tasks
            If Not usrTasks Is Nothing Then
                critFinishDate = (CDate(usrTasks(1).BaselineFinish).ToShortDateString & " " & CDate(usrTasks(1).BaselineFinish).ToShortTimeString)
            End If

            ' If either date is missing, the result is filled with placeholders and Denom -1, and
            ' the check ends.
            If critStartDate = "" Or critFinishDate = "" Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs("The ""(06A204b) Dangling Starts Or Finishes"" check requires your schedule to have Baseline Start And Baseline Finish dates. This check will be skipped.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                SafeFilter("All Tasks")
                check.Excluded = "-"
                check.Count = "-"
                check.Denom = -1
                check.Percent = "-"
                check.Goal = "-"
                check.Score = False
                Exit Sub
            End If

            'Identify incompletes and containing DD
            'Or gets CS MS and Hammocks
            ProjectApp.FilterEdit(FILTERNAME, , True, True, , , "Actual Finish", , "equals", "NA")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , SUMM_SHEET, "equals", "No", "And")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , EvtFieldName, "does not equal", "LOE", "And")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Baseline Start", "does not equal", "NA", "And")
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Baseline Finish", "does not equal", "NA", "And")
            If SafeFilter(FILTERNAME) = False Then Exit Sub
            ProjectApp.SelectSheet()

            usrTasks = ProjectApp.ActiveSelection.Tasks
            ' The denominator is taken before the start and finish dates are filtered out. Tasks
            ' on those dates stay in Denom even though they are never examined.
            If Not usrTasks Is Nothing Then denomCount = usrTasks.Count

            'Criteria Beginning
            'Identify incompletes added to critical path in beginning
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Baseline Start", "does not equal", critStartDate, "And")
            'Identify incompletes added to critical path in beginning
            ProjectApp.FilterEdit(FILTERNAME, , , , , , , "Baseline Finish", "does not equal", critFinishDate, "And")

            ' The two criteria just above are appended to the same filter. They drop tasks dated
            ' on the project's first baseline start or last baseline finish.
            If SafeFilter(FILTERNAME) = False Then Exit Sub

            'Exceptions
            '    CS
            '    Separated Hammocks
            'Incompletes with successors

            ProjectApp.SelectSheet()
            usrTasks = ProjectApp.ActiveSelection.Tasks

            '----------------------------- Code Integrated from 20 ----------------------------

            If Not usrTasks Is Nothing Then

                For Each usrTask In usrTasks

                    If Not usrTask Is Nothing Then

                        usrTask.GetField(ProjectApp.FieldNameToFieldConstant(EvtFieldName, PjFieldType.pjTaskField))

                        counter += 1

                        ' Progress is reported once per 50 tasks. Example: task 150 of 600 shows
                        ' 25%.
                        If counter Mod 50 = 0 Then
                            ViewModel.UpdateProgress(_statusCurrent, _statusTotal, String.Concat(_statusText, " ... ", Math.Round((counter / usrTasks.Count) * 100, 0), "% Complete"))
                        End If

                        ' INSERT HOOK Begin

                        If usrTask.Predecessors = "" Then

                            If UseExclusions Then

                                ' Here the field must equal the exclusion code exactly. The SS/FF
                                ' check filters with "contains" instead.
                                If usrTask.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName, PjFieldType.pjTaskField)) = check.ExcludeCode Then

                                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, , usrTask)
                                    excluded += 1
                                    ' An excluded task leaves the denominator and gets the
                                    ' EXCLUDE_TAG prefix instead of being counted.
                                    denomCount -= 1

                                Else

                                    count += 1
                                    InsertCurrentTag(check.Tag, , usrTask)

                                End If

                            Else

                                count += 1
                                InsertCurrentTag(check.Tag, , usrTask)

                            End If

                        ElseIf usrTask.Successors = "" Then

                            If UseExclusions Then

                                If usrTask.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName, PjFieldType.pjTaskField)) = check.ExcludeCode Then

                                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, , usrTask)
                                    excluded += 1
                                    denomCount -= 1

                                Else

                                    count += 1
                                    InsertCurrentTag(check.Tag, , usrTask)

                                End If

                            Else

                                count += 1
                                InsertCurrentTag(check.Tag, , usrTask)

                            End If

                        ElseIf usrTask.Duration > 0 Then 'Duration check

                            hasPred = False
                            hasSucc = False

                            ' If the task is not the From side, the link is a predecessor. Only FS
                            ' or SS drives its start. As the From side, only FS or FF counts as a
                            ' successor.
                            For Each tdl In usrTask.TaskDependencies
                                If tdl.From.ID <> usrTask.ID Then
                                    'SS or FS
                                    If tdl.Type = PjTaskLinkType.pjFinishToStart Or tdl.Type = PjTaskLinkType.pjStartToStart Then
                                        hasPred = True
                                    End If
                                ElseIf tdl.Type = PjTaskLinkType.pjFinishToStart Or tdl.Type = PjTaskLinkType.pjFinishToFinish Then
                                    hasSucc = True
                                End If
                            Next tdl

                            ' Flags tasks whose links touch only one end. Example: a task with
                            ' only an FF predecessor and an FS successor has no start driver.
                            If Not (hasPred And hasSucc) Then
                                '-----------------
                                'Scoring Method
                                'For most tasks, predecessors and successors follow a ratio.
                                'There are true and false detections of missing successors and
                                'predecessors. The problem is that sometimes an SS or FF link
                                'is applied to a task and the reverse relationship shows SS or FF
                                'as its links. This would mark the "From" task as having no successors,
                                'but at that point we just have to assume that the reciprocal link
                                'is the cause of this problem.
                                'My ratio should be Durations to (True Missing Predecessors Plus
                                'Successor Anomilies) ...The denominator should be based on Pred1
                                'for FS and SS7 links. I can get that information from incomplete
                                'tasks plus the assumption that all complete tasks have a
                                'FS and SS link.

                                If UseExclusions Then

                                    If usrTask.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName, PjFieldType.pjTaskField)) = check.ExcludeCode Then

                                        InsertCurrentTag(EXCLUDE_TAG & check.Tag, , usrTask)
                                        excluded += 1
                                        denomCount -= 1

                                    Else

                                        count += 1
                                        InsertCurrentTag(check.Tag, , usrTask)

                                    End If

                                Else

                                    count += 1
                                    InsertCurrentTag(check.Tag, , usrTask)

                                End If

                            End If

                        End If

                        ' INSERT HOOK End

                    End If

                Next

            End If

            'Reinstate Event Handlers
            AddinModule.CurrentInstance.InitializeProject()

            check.Excluded = excluded
            check.Count = count
            check.Denom = denomCount
            ' A zero denomCount gives NaN or Infinity. Example: 8 over 200 gives 4.0.
            check.Percent = Math.Round((count / denomCount) * 100, 2)
            check.Goal = " = " & scoredCount
            ' scoredCount stays 0, so the check scores True only when Percent is 0 or less. NaN
            ' scores False.
            check.Score = (check.Percent <= scoredCount)

        Catch ex As Exception

            Throw ex

        End Try

    End Sub


End Class 'InspectScheduleModel

End Namespace
