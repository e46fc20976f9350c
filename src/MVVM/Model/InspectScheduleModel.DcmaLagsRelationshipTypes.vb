' Two DCMA schedule checks run against the active Microsoft Project plan through ProjectApp: the
' share of predecessor links that carry a positive lag, and the share of links that are
' finish-to-start. Each pass rebuilds the shared filter FILTERNAME with FilterEdit. The first call
' recreates it and later calls add criteria joined with "And". The pass then checks it with
' SafeFilter and reads the filtered rows from ActiveSelection.Tasks. Flagged tasks are tagged
' through InsertCurrentTag, using an EXCLUDE_TAG prefix for tasks carrying the check's exclusion
' code. Results go into the shared InspectCheckData fields Count, Denom, Percent, Goal and Score.
Imports Microsoft.Office.Interop.MSProject
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

#Region "DCMA Checks"

    ' Check 3 - Lags
    Public Sub Check_DCMA_Lags(check As InspectCheckData)
        Dim ltasks As MSProject.Tasks
        Dim ltasks2 As MSProject.Tasks
        ' Despite its name, this holds the total number of predecessor entries, which is the
        ' denominator of the lag percentage.
        Dim Lags As Double = 0
        Dim Positive As Double = 0
        ' The pass threshold is a percentage: the check passes when lagged links are at most 5% of
        ' all links.
        Dim highToleranceX As Long = 5

        Try
            check.Excluded = 0
            ' Recreates the filter and keeps only tasks whose EmptyTextFieldName value lacks
            ' DCMAXNAF; the exclusion and predecessor criteria below are then added to it.
            Call ProjectApp.FilterEdit(FILTERNAME, True, True, True, System.Type.Missing, System.Type.Missing, EmptyTextFieldName, System.Type.Missing, "does not contain", DCMAXNAF)
            If UseExclusions Then
                Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            Else
                ' "-" marks that exclusions are not in use, so no excluded count is reported.
                check.Excluded = "-"
            End If
            Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", "Predecessors", "does not equal", "", "And")
            ' If the filter fails, the sub returns without setting any result fields on the check.
            If Not SafeFilter(FILTERNAME) Then Exit Sub
            Call ProjectApp.SelectSheet()
            ltasks = ProjectApp.ActiveSelection.Tasks
            ' DCMA - Lags
            If Not ltasks Is Nothing Then
                For Each t In ltasks
                    If Not t Is Nothing Then
                        Dim str = Split(t.Predecessors, ",")
                        ' Predecessors is comma-separated, so UBound+1 is the entry count, e.g.
                        ' "3,5FS+2d" adds 2.
                        Lags = Lags + UBound(str) + 1
                    End If
                Next t
            End If

            GetDurationDisplay(ProjectApp.ActiveProject.DefaultDurationUnits)

            Call ProjectApp.FilterEdit(FILTERNAME, True, True, True, System.Type.Missing, System.Type.Missing, EmptyTextFieldName, System.Type.Missing, "does not contain", DCMAXNAF)
            If UseExclusions Then
                Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            End If
            ' The second pass keeps only tasks whose predecessor text contains a "+", which
            ' narrows the loop below to tasks that have at least one positive lag.
            Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", "Predecessors", "contains", "+", "And")
            If Not SafeFilter(FILTERNAME) Then Exit Sub
            Call ProjectApp.SelectSheet()
            ltasks2 = ProjectApp.ActiveSelection.Tasks
            If Not ltasks2 Is Nothing Then
                InsertCurrentTag(check.Tag, ltasks2, Nothing)
                For Each t In ltasks2
                    If Not t Is Nothing Then
                        Dim str As String()
                        str = Split(t.Predecessors, ",")
                        ' Each entry is counted separately, so "3FS+1d,7SS+2d" adds 2 to Positive.
                        For p = LBound(str) To UBound(str)
                            If InStr(str(p), "+") > 0 Then Positive = Positive + 1
                        Next p
                    End If
                Next t
            Else
                Positive = 0
            End If

            'extraneous - lags
            If UseExclusions Then
                ' Runs only with exclusions. It selects tasks that do carry the exclusion code and
                ' have a "+" lag, so they can be tagged and counted as excluded rather than
                ' scored.
                Call ProjectApp.FilterEdit(FILTERNAME, True, True, True, System.Type.Missing, System.Type.Missing, EmptyTextFieldName, System.Type.Missing, "does not contain", DCMAXNAF)
                Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", "Predecessors", "contains", "+", "And")
                If Not SafeFilter(FILTERNAME) Then Exit Sub
                Call ProjectApp.SelectSheet()
                ltasks = ProjectApp.ActiveSelection.Tasks
                If Not ltasks Is Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, ltasks, Nothing)
                    For Each t In ltasks
                        If Not t Is Nothing Then
                            Dim str = Split(t.Predecessors, ",")
                            For p = LBound(str) To UBound(str)
                                If InStr(str(p), "+") > 0 Then
                                    check.Excluded += 1
                                End If
                            Next p
                        End If
                    Next t
                End If
            End If

            check.Count = Positive
            check.Denom = Lags
            If Lags > 0 Then
                ' For example, 2 lagged entries out of 50 give 4.00, which passes; 4 out of 50
                ' give 8.00, which fails.
                check.Percent = Math.Round((Positive / Lags) * 100, 2)
            Else
                ' With no predecessor entries, the percentage is reported as zero, which scores as
                ' a pass.
                check.Percent = "0"
            End If
            check.Goal = " <= " & highToleranceX
            check.Score = (check.Percent <= highToleranceX)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ' Check 4 - Relationships
    Public Sub Check_DCMA_FSRels(check As InspectCheckData)
        Dim ttasks As MSProject.Tasks
        Dim sourceTask As MSProject.Task
        Dim ltask As TaskDependency
        Dim ActiveCount As Double = 0
        Dim FSCount As Double = 0
        Dim lowToleranceX As Long = 90
        ' Counts the processed tasks, and is used only to pace the progress updates.
        Dim currentTask As Long = 0
        ' True until the task's first non-finish-to-start link has been seen, so each such task is
        ' tagged once however many non-FS links it has.
        Dim isFirstFS As Boolean = True

        Try

            ' Unlike the lag check, exclusions are not put into the filter here; each link is
            ' tested against the task's exclusion field inside the loop.
            If UseExclusions Then
                check.Excluded = 0
            Else
                check.Excluded = "-"
            End If

            Call ProjectApp.FilterEdit(FILTERNAME, True, True, True, System.Type.Missing, System.Type.Missing, EmptyTextFieldName, System.Type.Missing, "does not contain", DCMAXNAF)
            Call ProjectApp.FilterEdit(FILTERNAME, True, Type.Missing, Type.Missing, Type.Missing, Type.Missing, "", "Predecessors", "does not equal", "", "And")

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            Call ProjectApp.SelectSheet()
            ttasks = ProjectApp.ActiveSelection.Tasks

            If Not ttasks Is Nothing Then

                For Each sourceTask In ttasks
                    If Not sourceTask Is Nothing Then
                        isFirstFS = True
                        currentTask = currentTask + 1
                        ' The progress text is refreshed every 50 tasks, e.g. task 100 of 400
                        ' shows 25% Complete.
                        If currentTask Mod 50 = 0 Then ViewModel.UpdateProgress(_statusCurrent, _statusTotal, $"{_statusText} ... {Math.Round((currentTask / ttasks.Count) * 100, 0)}% Complete")
                        For Each ltask In sourceTask.TaskDependencies
                            ' TaskDependencies holds links in both directions. The loop stops at
                            ' the first link whose From task is this task, so only the links
                            ' before it are counted.
                            If ltask.From.ID = sourceTask.ID Then Exit For

                            If ltask.Type = MSProject.PjTaskLinkType.pjFinishToStart Then
                                ' InStr returning 0 means the exclusion field lacks the check's
                                ' code, so FS links on excluded tasks are left out of FSCount.
                                If Not UseExclusions OrElse (UseExclusions AndAlso InStr(sourceTask.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName,
                                    PjFieldType.pjTask)), check.ExcludeCode) = 0) Then

                                    FSCount = FSCount + 1
                                End If
                            Else
                                If isFirstFS Then
                                    If Not UseExclusions OrElse (UseExclusions AndAlso InStr(sourceTask.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName,
                                        PjFieldType.pjTask)), check.ExcludeCode) = 0) Then

                                        InsertCurrentTag(check.Tag, Nothing, sourceTask)
                                    Else
                                        ' Excluded counts tasks here, not links, because it runs
                                        ' only on the first non-FS link of a task.
                                        check.Excluded += 1
                                        InsertCurrentTag(EXCLUDE_TAG & check.Tag, Nothing, sourceTask)
                                    End If
                                    isFirstFS = False
                                End If
                            End If

                            If Not UseExclusions OrElse (UseExclusions AndAlso InStr(sourceTask.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName,
                                PjFieldType.pjTask)), check.ExcludeCode) = 0) Then

                                ' Every counted link of a non-excluded task, of any type, adds to
                                ' the denominator.
                                ActiveCount = ActiveCount + 1
                            End If

                        Next ltask
                    End If
                Next sourceTask
            End If

            ' Count is the number of non-finish-to-start links, e.g. 50 links with 45 FS give
            ' Count 5 and 90.00%, which passes.
            check.Count = ActiveCount - FSCount
            check.Denom = ActiveCount
            If ActiveCount > 0 Then
                check.Percent = Math.Round((FSCount / ActiveCount) * 100, 2)
            Else
                check.Percent = "0"
            End If
            check.Goal = " >= " & lowToleranceX
            ' Passes when at least 90% of the counted links are finish-to-start.
            check.Score = (check.Percent >= lowToleranceX)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region
End Class
End Namespace
