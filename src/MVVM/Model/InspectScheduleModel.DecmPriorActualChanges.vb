' Scores three schedule checks by building Microsoft Project filters, reading the resulting task
' selections, and writing count, denominator, percent, goal, score and excluded values into the
' check record passed in. The two prior-comparison checks filter the prior schedule's non-summary
' tasks that have an actual date. They then select the current schedule's non-summary tasks, match
' the two sets by UniqueID, and tag current-schedule tasks whose date text differs through
' InsertCurrentTag. The start-to-finish check works on whichever schedule is active and divides by
' the _decmDiv field. Every selection reuses the one filter named FILTERNAME, which is recreated
' before each use. When UseExclusions is on, tasks whose exclusion field contains ExcludeCode get
' EXCLUDE_TAG-prefixed tags and are counted apart from the score.
#Region "Imports"

#End Region

Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.ViewModel
Imports System.Reflection

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

    ' DECM

    Public Sub Check_DECM_PriorAS(check As InspectScheduleViewModel.InspectCheckData)

        ' Despite their names, tsksCurr ends up holding the prior schedule's tasks that have an
        ' actual start, and tsksCompare holds the current schedule's non-summary tasks.
        Dim tsksCurr As MSProject.Tasks = Nothing
        Dim tskScan As MSProject.Task = Nothing
        ' Threshold in percent: the check passes when changed tasks are at most 10% of the prior
        ' tasks that had started.
        Dim decmAllowed As Long = 10
        Dim decmCount As Long = 0
        Dim tsksCompare As MSProject.Tasks = Nothing
        Dim decmExcluded As Long = 0
        ' Keyed by UniqueID with the actual start rendered as text, so "changed" means the two
        ' strings differ. Add throws if a key repeats within one selection.
        Dim dictPrior As New Dictionary(Of ULong, String)
        Dim dictCurrent As New Dictionary(Of ULong, String)
        Dim tskMatch As MSProject.Task

        Try
            ' Without both schedules loaded there is nothing to compare, so placeholders are
            ' written and Score is left as it was.
            If _imsPrior Is Nothing Or _imsCurr Is Nothing Then
                check.Count = "-"
                check.Denom = 0
                check.Percent = "-"
                check.Goal = "-"
                check.Excluded = "-"
                Return
            End If

            _imsPrior.Activate()

            ' Create with OverwriteExisting replaces any earlier definition of FILTERNAME, so
            ' criteria from a previous check never leak into this one.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                                      FieldName:=SUMM_SHEET, Test:="equals", Value:="No",
                                      ShowInMenu:=Type.Missing)

            ' An empty FieldName with NewFieldName appends a second criteria row joined by And,
            ' narrowing to tasks that have started.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Actual Start",
                                      Test:="does not equal", Value:="NA", Operation:="And")

            ' Select filtered snapshot tasks from prior schedule
            If Not SafeFilter(FILTERNAME) Then
                Return
            End If

            ProjectApp.SelectSheet()
            ' Captured while the prior schedule is active, because the selection comes from
            ' whichever project is shown.
            tsksCurr = ProjectApp.ActiveSelection.Tasks

            '*******************************************************
            _imsCurr.Activate()

            ' The current schedule is filtered only to non-summary tasks, so unstarted tasks are
            ' included and a start that was cleared still counts as a change.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                                      FieldName:=SUMM_SHEET, Test:="equals", Value:="No",
                                      ShowInMenu:=Type.Missing)


            If Not SafeFilter(FILTERNAME) Then
                Return
            End If
            ProjectApp.SelectSheet()
            tsksCompare = ProjectApp.ActiveSelection.Tasks

            If tsksCurr Is Nothing Or tsksCompare Is Nothing Then

                check.Count = "-"
                check.Denom = 0
                check.Percent = "-"
                check.Score = False
                check.Goal = "-"
                check.Excluded = "-"

            Else
                ' dictPrior is filled from the current-schedule tasks and dictCurrent from the
                ' prior-schedule tasks, so each pair below is a prior value looked up in the
                ' current schedule.
                For Each tskScan In tsksCompare
                    dictPrior.Add(CULng(tskScan.UniqueID), tskScan.ActualStart.ToString)
                Next

                For Each tskScan In tsksCurr
                    dictCurrent.Add(CULng(tskScan.UniqueID), tskScan.ActualStart.ToString)
                Next

                For Each pair In dictCurrent

                    ' Prior tasks with no UniqueID match in the current schedule are skipped and
                    ' still count in the denominator.
                    If dictPrior.ContainsKey(pair.Key) AndAlso dictPrior(pair.Key) <> pair.Value Then

                        ' The tag is applied to the current-schedule task, since tsksCompare holds
                        ' the current schedule's tasks.
                        tskMatch = tsksCompare.UniqueID(pair.Key)

                        ' InStr returns 0 when ExcludeCode is absent from the exclusion field, so
                        ' such a task is scored. The ElseIf is the exact complement, so each
                        ' changed task lands in one branch only.
                        If UseExclusions = False OrElse (UseExclusions = True And (InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(
                                             Me.ExclusionsFieldName)), check.ExcludeCode) = 0)) Then
                            InsertCurrentTag(check.Tag, Nothing, tskMatch)
                            decmCount += 1
                        ElseIf UseExclusions = True AndAlso (InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(
                                             Me.ExclusionsFieldName)), check.ExcludeCode) > 0) Then
                            InsertCurrentTag(EXCLUDE_TAG & check.Tag, Nothing, tskMatch)
                            decmExcluded += 1
                        End If
                    End If
                Next

                check.Count = decmCount
                ' Example: 40 prior started tasks with 3 changes gives 3 / 40 * 100 = 7.5, which
                ' is at most 10, so Score is True.
                check.Denom = tsksCurr.Count
                check.Percent = Math.Round(decmCount / tsksCurr.Count * 100, 2)
                check.Score = check.Percent <= decmAllowed
                check.Excluded = decmExcluded
                check.Goal = " <= " & decmAllowed

            End If

            ' Leaves the current schedule active for the checks that run afterward.
            _imsCurr.Activate()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the actual-start check, using Actual Finish. tsksPrior holds the prior
    ''' schedule's finished tasks, and tsksCompare holds the current schedule's non-summary tasks.
    ''' </summary>
    Public Sub Check_DECM_PriorAF(check As InspectScheduleViewModel.InspectCheckData)

        Dim tsksPrior As MSProject.Tasks = Nothing
        Dim tskScan As MSProject.Task = Nothing
        Dim decmAllowed As Long = 10
        Dim decmCount As Long = 0
        Dim tsksCompare As MSProject.Tasks = Nothing
        Dim decmExcluded As Long = 0
        Dim dictPrior As New Dictionary(Of ULong, String)
        Dim dictCurrent As New Dictionary(Of ULong, String)
        Dim tskFuture As MSProject.Task

        Try

            If _imsPrior Is Nothing Or _imsCurr Is Nothing Then
                check.Count = "-"
                check.Denom = 0
                check.Percent = "-"
                check.Goal = "-"
                check.Excluded = "-"
                Return
            End If

            _imsPrior.Activate()

            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                                      FieldName:=SUMM_SHEET, Test:="equals", Value:="No",
                                      ShowInMenu:=Type.Missing)

            ' Narrows the prior selection to non-summary tasks whose Actual Finish is set.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Actual Finish",
                                      Test:="does not equal", Value:="NA", Operation:="And")

            ' Select filtered snapshot tasks from prior schedule

            If Not SafeFilter(FILTERNAME) Then
                Return
            End If
            ProjectApp.SelectSheet()
            tsksPrior = ProjectApp.ActiveSelection.Tasks

            '*******************************************************
            _imsCurr.Activate()

            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                                      FieldName:=SUMM_SHEET, Test:="equals", Value:="No",
                                      ShowInMenu:=Type.Missing)


            If Not SafeFilter(FILTERNAME) Then
                Return
            End If
            ProjectApp.SelectSheet()
            tsksCompare = ProjectApp.ActiveSelection.Tasks

            ' Unlike the actual-start check, Score is not reset on this path.
            If tsksPrior Is Nothing Or tsksCompare Is Nothing Then

                check.Count = "-"
                check.Denom = 0
                check.Percent = "-"
                check.Goal = "-"
                check.Excluded = "-"

            Else
                ' As in the start check, dictPrior is filled from current-schedule tasks and
                ' dictCurrent from prior-schedule tasks.
                For Each tskScan In tsksCompare
                    dictPrior.Add(CULng(tskScan.UniqueID), tskScan.ActualFinish.ToString)
                Next

                For Each tskScan In tsksPrior
                    dictCurrent.Add(CULng(tskScan.UniqueID), tskScan.ActualFinish.ToString)
                Next

                For Each pair In dictCurrent

                    ' Counts a prior finished task only if the same UniqueID exists now and its
                    ' finish text differs, which includes a finish that was removed.
                    If dictPrior.ContainsKey(pair.Key) AndAlso dictPrior(pair.Key) <> pair.Value Then

                        tskFuture = tsksCompare.UniqueID(pair.Key)


                        If UseExclusions = False OrElse (UseExclusions = True And (InStr(tskFuture.GetField(ProjectApp.FieldNameToFieldConstant(
                                             Me.ExclusionsFieldName)), check.ExcludeCode) = 0)) Then
                            InsertCurrentTag(check.Tag, Nothing, tskFuture)
                            decmCount += 1
                        ElseIf UseExclusions = True AndAlso (InStr(tskFuture.GetField(ProjectApp.FieldNameToFieldConstant(
                                             Me.ExclusionsFieldName)), check.ExcludeCode) > 0) Then
                            InsertCurrentTag(EXCLUDE_TAG & check.Tag, Nothing, tskFuture)
                            decmExcluded += 1
                        End If
                    End If
                Next

                check.Count = decmCount
                check.Denom = tsksPrior.Count
                ' Example: 2 changed out of 50 prior finished tasks gives 4, which passes against
                ' 10.
                check.Percent = Math.Round(decmCount / tsksPrior.Count * 100, 2)
                check.Score = (check.Percent <= decmAllowed)
                check.Excluded = decmExcluded
                check.Goal = " <= " & decmAllowed

            End If

            _imsCurr.Activate()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Counts incomplete, non-summary tasks whose Predecessors text contains "SF", on whatever
    ''' schedule is active, against the project-wide _decmDiv denominator.
    ''' </summary>
    Public Sub Check_DECM_SFRels(check As InspectScheduleViewModel.InspectCheckData)

        Dim tsksDECM As MSProject.Tasks = Nothing
        Dim decmDIV As Double = 0
        ' A goal of 0 means any scored start-to-finish link fails the check.
        Dim decmAllowed As Long = 0

        Try

            ' Excluded starts at 0 so it stays 0 when exclusions are on but no excluded tasks are
            ' selected.
            If UseExclusions = True Then
                check.Excluded = 0
            Else
                check.Excluded = "-"
            End If
            ' Select full DECM population

            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True, FieldName:="Actual Finish", Test:="equals", Value:="NA")
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=SUMM_SHEET, Test:="equals", Value:="No", Operation:="And")
            ' This is a text match on the predecessor list, so any entry containing "SF"
            ' qualifies.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Predecessors",
                                      Test:="contains", Value:="SF", Operation:="And")
            If UseExclusions = True Then
                ' When exclusions apply, excluded tasks are kept out of the scored set here and
                ' counted in a second pass.
                ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=Me.ExclusionsFieldName,
                                       Test:="does not contain", Value:=check.ExcludeCode, Operation:="And")
            End If

            ' Select filtered DECM tasks

            If Not SafeFilter(FILTERNAME) Then
                ' On filter failure the check returns with only Excluded set.
                Return
            End If
            ProjectApp.SelectSheet()
            tsksDECM = ProjectApp.ActiveSelection.Tasks
            If tsksDECM IsNot Nothing Then
                decmDIV = tsksDECM.Count

                ' Tags the whole selection at once by passing the Tasks collection rather than a
                ' single task.
                InsertCurrentTag(check.Tag, tsksDECM, Nothing)

            End If

            If UseExclusions = True Then

                ' Rebuilds the same filter with the exclusion test reversed to "contains",
                ' selecting only the tasks that were held out above.
                ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True, FieldName:="Actual Finish", Test:="equals", Value:="NA")
                ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=SUMM_SHEET, Test:="equals", Value:="No", Operation:="And")
                ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Predecessors",
                                          Test:="contains", Value:="SF", Operation:="And")
                ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=Me.ExclusionsFieldName,
                                           Test:="contains", Value:=check.ExcludeCode, Operation:="And")
                ' Select filtered DECM tasks

                If Not SafeFilter(FILTERNAME) Then
                    Return
                End If
                ProjectApp.SelectSheet()
                tsksDECM = ProjectApp.ActiveSelection.Tasks
                If tsksDECM IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tsksDECM, Nothing)
                    check.Excluded = tsksDECM.Count

                End If
            End If

            check.Count = decmDIV
            check.Denom = _decmDiv
            ' Example: 3 tasks with _decmDiv of 300 gives 1, which is above the goal of 0, so
            ' Score is False.
            check.Percent = Math.Round(decmDIV / _decmDiv * 100, 2)
            check.Goal = " <= " & decmAllowed
            check.Score = (check.Percent <= decmAllowed)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
End Namespace
