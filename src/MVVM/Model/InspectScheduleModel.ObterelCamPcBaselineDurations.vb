' Inspection checks run against the active Microsoft Project schedule, and each fills an
' InspectCheckData with a count of offending tasks, tags those tasks through InsertCurrentTag, and
' sets AltCountScore to true when the count is zero. Five checks build a temporary task filter
' under FILTERNAME with FilterEdit, apply it through SafeFilter, select the sheet and read the
' visible tasks from ActiveSelection, then reapply "All Tasks". Three of them take the count
' straight from the selection, while the baseline-summary and fractional-duration checks walk the
' filtered tasks one by one and report progress every 50 tasks. The inactive-task check walks the
' whole project without a filter.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Windows
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.Model.ScheduleChanges
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.Tools
Imports ScheduleAssistant.Tools.ProjExtensions

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

#Region "Declarations"

#End Region

#Region "Inspection Checks"
    ''' <summary>
    ''' Flags non-summary tasks whose CamPcFieldName value disagrees with their actual dates: not
    ''' started but nonzero, unfinished but at 100 or more, or finished but not exactly 100.
    ''' </summary>
    Public Sub Check_OBTEREL_InvalidCAMPC(check As InspectScheduleViewModel.InspectCheckData)
        Try
            ' Reset first so that an early exit on a failed filter reports zero, not a value left
            ' from an earlier run.
            check.Count = 0

            ' Create with OverwriteExisting replaces any filter already saved under FILTERNAME, so
            ' criteria from a previous check do not carry over into this one.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  Create:=True, OverwriteExisting:=True, _
                                  FieldName:=SUMM_SHEET, Test:="equals", Value:="No", _
                                  ShowInMenu:=False, ShowSummaryTasks:=False)
            ' An empty FieldName with NewFieldName appends a new criterion row, joined to the rows
            ' above by Operation.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:=CamPcFieldName, Test:="does not equal", Value:="0", _
                                  Operation:="And", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:="Actual Start", Test:="equals", Value:="NA", _
                                  Operation:="And", ShowSummaryTasks:=False)

            ' Parenthesis starts a new group joined by Or. The summary test is repeated inside
            ' each group so that the group does not match summary tasks on its own.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Parenthesis:=True, _
                                  FieldName:="", NewFieldName:="Actual Finish", Test:="equals", Value:="NA", _
                                  Operation:="Or", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:=SUMM_SHEET, Test:="equals", Value:="No", _
                                  Operation:="And", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:=CamPcFieldName, Test:="is greater than or equal to", Value:="100", _
                                  Operation:="And", ShowSummaryTasks:=False)

            ' The third group catches finished tasks (Actual Finish set) whose value is anything
            ' other than exactly 100.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Parenthesis:=True, _
                                  FieldName:="", NewFieldName:="Actual Finish", Test:="does not equal", Value:="NA", _
                                  Operation:="Or", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:=SUMM_SHEET, Test:="equals", Value:="No", _
                                  Operation:="And", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:=CamPcFieldName, Test:="does not equal", Value:="100", _
                                  Operation:="And", ShowSummaryTasks:=False)

            ' If the filter cannot be applied, the check ends with Count still 0.
            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ' SelectSheet selects every row the filter leaves visible, so ActiveSelection.Tasks
            ' holds exactly the filtered tasks.
            ProjectApp.SelectSheet()
            Dim projTasks As Tasks = ProjectApp.ActiveSelection.Tasks
            If projTasks IsNot Nothing Then
                check.Count = projTasks.Count
                InsertCurrentTag(check.Tag, projTasks, Nothing)
            End If

            ' AltCountScore is true only when nothing was found.
            check.AltCountScore = check.Count = "0"
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Checks that each summary task's own baseline start and finish match the earliest child
    ''' baseline start and the latest child baseline finish, counting each mismatching summary once.
    ''' </summary>
    Public Sub Check_OBTEREL_BSLSummAlign(check As InspectScheduleViewModel.InspectCheckData)
        Dim listTasks As Tasks
        Dim exTask As Task

        ' Starts with a delimiter so that every stored UniqueID is wrapped as "|id|". The later
        ' InStr search for "|12|" then cannot match inside "|112|".
        Dim bslDateTaskList As String = "|"
        Dim excludeTasksCnt As Long = 0
        Dim Cnt As Long = 0

        Try
            check.Count = 0
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True, _
                                  FieldName:=SUMM_SHEET, Test:="equals", Value:="Yes", _
                                  ShowInMenu:=False, ShowSummaryTasks:=False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            listTasks = ProjectApp.ActiveSelection.Tasks
            If listTasks IsNot Nothing Then
                ' The custom date field takes Baseline Start as its formula, but summary rows use
                ' the Min rollup instead. On a summary row it therefore holds the earliest
                ' baseline start of its children, to be compared with the summary's own baseline
                ' start.
                ProjectApp.CustomFieldSetFormula(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName), "[Baseline Start]")
                ProjectApp.CustomFieldPropertiesEx(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName),
                                                   PjCustomFieldAttribute.pjFieldAttributeFormula, PjSummaryCalc.pjCalcRollupMin, False, , False)
                ' Recalculation is needed before reading, or GetField could return values from the
                ' old formula.
                ProjectApp.CalculateProject()

                For Each exTask In listTasks
                    If exTask IsNot Nothing Then
                        Cnt += 1
                        ' Progress is posted every 50 tasks. For example, with 200 summaries the
                        ' updates read 25, 50, 75 and 100 percent.
                        If Cnt Mod 50 = 0 Then
                            ViewModel.UpdateProgress(_statusCurrent, _statusTotal, _statusText & " ... " &
                                                     CLng((Cnt / listTasks.Count) * 100) & "% - BSL Start")
                        End If

                        ' When both values are dates, they are compared as strings in the default
                        ' date format, so only the shown date matters and differences below that
                        ' precision are ignored.
                        If IsDate(exTask.BaselineStart) And IsDate(exTask.GetField(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName))) Then
                            If ProjectApp.DateFormat(exTask.BaselineStart, ProjectApp.DefaultDateFormat) <> ProjectApp.DateFormat(exTask.GetField(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName)), ProjectApp.DefaultDateFormat) Then
                                excludeTasksCnt += 1
                                bslDateTaskList &= exTask.UniqueID & "|"
                                InsertCurrentTag(check.Tag, Nothing, exTask)
                            End If
                        ElseIf CStr(exTask.BaselineStart) <> exTask.GetField(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName)) Then
                            excludeTasksCnt += 1
                            bslDateTaskList &= exTask.UniqueID & "|"
                            InsertCurrentTag(check.Tag, Nothing, exTask)
                        End If
                    End If
                Next

                ' Second pass: the same field is switched to Baseline Finish with the Max rollup,
                ' so summary rows hold their latest child baseline finish.
                ProjectApp.CustomFieldSetFormula(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName), "[Baseline Finish]")
                ProjectApp.CustomFieldPropertiesEx(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName),
                                                   PjCustomFieldAttribute.pjFieldAttributeFormula, PjSummaryCalc.pjCalcRollupMax, False, , False)
                ProjectApp.CalculateProject()

                ' Reset so that the progress percentage for the finish pass starts from zero.
                Cnt = 0
                For Each exTask In listTasks
                    If exTask IsNot Nothing Then
                        Cnt += 1
                        If Cnt Mod 50 = 0 Then
                            ViewModel.UpdateProgress(_statusCurrent, _statusTotal, _statusText & " ... " &
                                                     CLng((Cnt / listTasks.Count) * 100) & "% - BSL Finish")
                        End If

                        If IsDate(exTask.BaselineFinish) And IsDate(exTask.GetField(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName))) Then
                            If ProjectApp.DateFormat(exTask.BaselineFinish, ProjectApp.DefaultDateFormat) <> ProjectApp.DateFormat(exTask.GetField(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName)), ProjectApp.DefaultDateFormat) Then
                                ' A summary already flagged in the start pass is skipped, so it is
                                ' counted and tagged only once.
                                If InStr(bslDateTaskList, "|" & exTask.UniqueID & "|") = 0 Then
                                    excludeTasksCnt += 1
                                    InsertCurrentTag(check.Tag, Nothing, exTask)
                                End If
                            End If
                        ElseIf CStr(exTask.BaselineFinish) <> exTask.GetField(ProjectApp.FieldNameToFieldConstant(EmptyDateFieldName)) Then
                            If InStr(bslDateTaskList, "|" & exTask.UniqueID & "|") = 0 Then
                                excludeTasksCnt += 1
                                InsertCurrentTag(check.Tag, Nothing, exTask)
                            End If
                        End If
                    End If
                Next
            End If

            ' Restores the full task view before setting the result. The custom field keeps the
            ' Baseline Finish formula.
            SafeFilter("All Tasks")

            ' Count is the number of distinct summaries flagged in either pass.
            check.Count = excludeTasksCnt
            check.AltCountScore = check.Count = "0"

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Flags unfinished non-summary tasks whose Total Slack text does not contain "d", meaning
    ''' slack is shown in a unit other than days.
    ''' </summary>
    Public Sub Check_OBTEREL_NonDayDurs(check As InspectScheduleViewModel.InspectCheckData)
        Try
            check.Count = 0
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True, _
                                  FieldName:=SUMM_SHEET, Test:="equals", Value:="No", _
                                  ShowInMenu:=False, ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:="Actual Finish", Test:="equals", Value:="NA", _
                                  Operation:="And", ShowSummaryTasks:=False)
            ' The test works on the displayed text of Total Slack, so the result depends on the
            ' units shown rather than the slack amount.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:="Total Slack", Test:="does not contain", Value:="d", _
                                  Operation:="And", ShowSummaryTasks:=False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            Dim projTasks As Tasks = ProjectApp.ActiveSelection.Tasks
            If projTasks IsNot Nothing Then
                check.Count = projTasks.Count
                InsertCurrentTag(check.Tag, projTasks, Nothing)
            End If

            check.AltCountScore = check.Count = "0"
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Flags unfinished non-summary tasks whose duration is not a whole number of working days.
    ''' </summary>
    Public Sub Check_OBTEREL_FractionDurs(check As InspectScheduleViewModel.InspectCheckData)
        Dim minsInDay, cnt, fractDurCnt As Long
        Dim exTask As Task

        Try
            check.Count = 0
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                                  FieldName:=SUMM_SHEET, Test:="equals", Value:="No",
                                  ShowInMenu:=False, ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True,
                                  FieldName:="", NewFieldName:="Actual Finish", Test:="equals", Value:="NA",
                                  Operation:="And", ShowSummaryTasks:=False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ' Durations are held in minutes, so one working day is HoursPerDay times MINSINHOUR
            ' minutes. If MINSINHOUR is 60 and a day is 8 hours, this gives 480.
            minsInDay = ProjectApp.ActiveProject.HoursPerDay * MINSINHOUR

            ProjectApp.SelectSheet()
            Dim listTasks As Tasks = ProjectApp.ActiveSelection.Tasks
            If listTasks IsNot Nothing Then
                For Each exTask In listTasks
                    If exTask IsNot Nothing Then
                        cnt += 1
                        If cnt Mod 50 = 0 Then
                            ViewModel.UpdateProgress(_statusCurrent, _statusTotal, _statusText & " ... " &
                                                     CLng(cnt / listTasks.Count * 100) & "% Complete")
                        End If

                        ' Any remainder means a partial day. With 480-minute days, a 720-minute
                        ' (1.5-day) duration leaves 240 and is flagged, while 960 leaves 0 and
                        ' passes.
                        If exTask.Duration Mod minsInDay <> 0 Then
                            InsertCurrentTag(check.Tag, Nothing, exTask)
                            fractDurCnt += 1
                        End If
                    End If
                Next
            End If

            ' Count comes from the loop rather than from the selection size, since only tasks with
            ' a remainder qualify.
            check.Count = fractDurCnt
            check.AltCountScore = check.Count = "0"

            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Flags summary tasks that carry logic links, meaning a predecessor or a successor.
    ''' </summary>
    Public Sub Check_OBTEREL_SummPreds(check As InspectScheduleViewModel.InspectCheckData)
        Try
            check.Count = 0
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True, _
                                  FieldName:=SUMM_SHEET, Test:="equals", Value:="Yes", _
                                  ShowInMenu:=False, ShowSummaryTasks:=False)
            ' The parenthesised group gives Summary AND (Predecessors not empty OR Successors not
            ' empty), so a summary with either link type qualifies.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Parenthesis:=True, _
                                  FieldName:="", NewFieldName:="Predecessors", Test:="does not equal", Value:="", _
                                  Operation:="And", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, _
                                  FieldName:="", NewFieldName:="Successors", Test:="does not equal", Value:="", _
                                  Operation:="Or", ShowSummaryTasks:=False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            Dim projTasks As Tasks = ProjectApp.ActiveSelection.Tasks
            If projTasks IsNot Nothing Then
                check.Count = projTasks.Count
                InsertCurrentTag(check.Tag, projTasks, Nothing)
            End If

            check.AltCountScore = check.Count = "0"
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Counts tasks marked inactive across the whole project. No filter is used, so the view is
    ''' left untouched.
    ''' </summary>
    Public Sub Check_OBTEREL_InactiveTasks(check As InspectScheduleViewModel.InspectCheckData)
        Dim exTask As Task

        Try
            check.Count = 0
            ' The project's task collection returns Nothing for blank rows, so each entry is
            ' checked before its Active flag is read.
            For Each exTask In ProjectApp.ActiveProject.Tasks
                If exTask IsNot Nothing AndAlso Not exTask.Active Then
                    InsertCurrentTag(check.Tag, Nothing, exTask)
                    check.Count += 1
                End If
            Next

            check.AltCountScore = check.Count = "0"
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region


End Class
End Namespace
