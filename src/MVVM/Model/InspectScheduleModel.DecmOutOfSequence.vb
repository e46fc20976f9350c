' Runs three schedule-inspection checks against the open Microsoft Project plan and writes each
' result into the InspectCheckData passed in. Each check follows the same path. It rebuilds the
' shared task filter named by FILTERNAME with FilterEdit and stops early if SafeFilter rejects it.
' It then applies the filter with SelectSheet and walks ActiveSelection.Tasks. Because every check
' overwrites that one filter and reads the selection it produces, the FilterEdit calls must come
' before SelectSheet, and the selection must be read after it. Flagged tasks are marked through
' InsertCurrentTag with the check's tag, and the out-of-sequence check also records, in
' _savedRunData.DecmOosTypes, the link type that tripped each task.
Imports System.Collections.Specialized.BitVector32
Imports System.Security.Cryptography
Imports System.Windows
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel

Namespace MVVM.Model
Partial Public Class InspectScheduleModel



    ''' <summary>
    ''' Counts tasks that have a link from an unfinished predecessor whose lag-shifted date lands
    ''' later than the successor date the link type constrains. Each such task is counted, tagged
    ''' and recorded once, under the first offending link met. The check passes only when the count
    ''' equals lOOSSC.
    ''' </summary>
    Public Sub Check_DECM_OOS(check As InspectCheckData)

        Dim oTask As Microsoft.Office.Interop.MSProject.Task = Nothing

        Dim oPredecessor As Microsoft.Office.Interop.MSProject.TaskDependency
        Dim iDepType As Integer

        Dim oTasks As Microsoft.Office.Interop.MSProject.Tasks

        Dim lOOSCount As Long = 0
        ' lOOSExcl and lOOSSC are never changed below, so Excluded is reported as 0 and the goal
        ' as " = 0".
        Dim lOOSExcl As Long = 0
        Dim lOOSSC As Long = 0                  'study completeness denominator, commission
        Dim lProcessed As Long = 0
        Dim bIsLagFSBased As Boolean = False
        Dim lLagDur As Long = 0
        Dim dtPredDateEquiv As Date
        Dim sPredCalendarName As String = ""

        Try

            ' Creates or overwrites the shared filter with a single test, summary flag equals
            ' "No", so only detail tasks reach the loop.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", , False, False)

            ' If the filter cannot be applied, the method returns before any result field of check
            ' is written.
            If Not SafeFilter(FILTERNAME) Then Return

            ProjectApp.SelectSheet()


            ' The selection reflects the filter applied by SelectSheet just above; reading it
            ' before that call would return whatever was selected earlier.
            oTasks = ProjectApp.ActiveSelection.Tasks
            If oTasks IsNot Nothing Then
                For Each oTask In oTasks
                    'blank rows come back as Nothing, so skip them
                    ' - in addition, want to avoid checking inactive tasks
                    If oTask Is Nothing OrElse Not oTask.Active Then GoTo NextIt

                    lProcessed += 1

                    ' Refreshes the status bar once per 50 counted tasks. lProcessed counts only
                    ' non-blank active tasks, while the divisor is oTasks.Count. Example: 150
                    ' counted tasks out of 600 rows shows 25% Complete.
                    If (lProcessed Mod 50 = 0) Then
                        'Status Bar - Update Progress
                        ViewModel.UpdateProgress(_statusCurrent, _statusTotal, $"{_statusText} ... {Math.Round(CDbl(lProcessed / oTasks.Count) * 100, 0)}% Complete")
                    End If

                    ' TaskDependencies lists links on both sides of the task, so the From.ID test
                    ' keeps only links where this task is the successor.
                    For Each oPredecessor In oTask.TaskDependencies
                        'if they have pred and linked date and no actual - ie check start since if it is finished before doesnt make sense to compare start to pred finish
                        If Not IsDate(oPredecessor.From.ActualFinish) AndAlso oPredecessor.From.ID <> oTask.ID Then

                            ' The link type decides which predecessor date (Start or Finish) is
                            ' shifted by the lag and which date of this task (Start or Finish) it
                            ' is compared with.
                            iDepType = oPredecessor.Type

                            ' Lag is stored in minutes. For elapsed units it is added straight
                            ' to the date as minutes; any other lag type falls to the
                            ' calendar-aware date arithmetic in the Else branches.
                            Select Case oPredecessor.LagType
                                Case PjFormatUnit.pjElapsedMinutes,
                                     PjFormatUnit.pjElapsedHours, PjFormatUnit.pjElapsedDays,
                                     PjFormatUnit.pjElapsedWeeks, PjFormatUnit.pjElapsedMonths,
                                     PjFormatUnit.pjElapsedMinutesEstimated, PjFormatUnit.pjElapsedHoursEstimated,
                                     PjFormatUnit.pjElapsedDaysEstimated, PjFormatUnit.pjElapsedWeeksEstimated,
                                     PjFormatUnit.pjElapsedMonthsEstimated

                                    bIsLagFSBased = True
                                Case Else
                                    bIsLagFSBased = False
                            End Select

                            ' Lag can be negative (a lead). The calendar branches below split on
                            ' its sign, passing a positive amount to ProjectApp.DateAdd and the
                            ' absolute value to ProjectApp.DateSubtract.
                            lLagDur = oPredecessor.Lag

                            ' Each Case below repeats the same lag handling and differs only in
                            ' the predecessor date it shifts and the task date it compares. A
                            ' change to one branch usually needs the same change in the other
                            ' three.
                            Select Case iDepType
                                Case PjTaskLinkType.pjFinishToFinish
                                    If lLagDur <> 0 Then
                                        If bIsLagFSBased Then
                                            ' Worked example: an elapsed lag of 2880 minutes adds
                                            ' 2 calendar days to the predecessor finish.
                                            dtPredDateEquiv = DateAdd(DateInterval.Minute, lLagDur, CDate((oPredecessor.From.Finish)))
                                        Else
                                            ' A predecessor with no calendar of its own reports
                                            ' "None", so the project calendar's name is used to
                                            ' look up the base calendar for working-time
                                            ' arithmetic. Example: a 480-minute lag on a calendar
                                            ' with 8 working hours a day moves the date one
                                            ' working day, skipping non-working time.
                                            sPredCalendarName = oPredecessor.From.Calendar
                                            If sPredCalendarName = "None" Then
                                                sPredCalendarName = ProjectApp.ActiveProject.Calendar.Name
                                            End If
                                            If lLagDur > 0 Then
                                                dtPredDateEquiv = CDate(ProjectApp.DateAdd(CDate(oPredecessor.From.Finish), lLagDur, ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            Else
                                                dtPredDateEquiv = CDate(ProjectApp.DateSubtract(CDate(oPredecessor.From.Finish), Math.Abs(lLagDur), ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            End If
                                        End If
                                    Else
                                        'use pred finish
                                        dtPredDateEquiv = oPredecessor.From.Finish
                                    End If

                                    ' FF: out of sequence when the shifted predecessor finish is
                                    ' later than this task's finish. An equal date passes.
                                    If dtPredDateEquiv > oTask.Finish Then
                                        lOOSCount += 1
                                        InsertCurrentTag(check.Tag, Nothing, oTask)
                                        ' Keyed by UniqueID. The GoTo that follows skips the
                                        ' task's remaining links, so this pass adds at most one
                                        ' entry per task.
                                        _savedRunData.DecmOosTypes.Add(oTask.UniqueID, "FF")
                                        GoTo NextIt
                                    End If

                                Case PjTaskLinkType.pjFinishToStart
                                    If lLagDur <> 0 Then
                                        If bIsLagFSBased Then
                                            dtPredDateEquiv = DateAdd(DateInterval.Minute, lLagDur, CDate((oPredecessor.From.Finish)))
                                        Else
                                            sPredCalendarName = oPredecessor.From.Calendar
                                            If sPredCalendarName = "None" Then
                                                sPredCalendarName = ProjectApp.ActiveProject.Calendar.Name
                                            End If
                                            If lLagDur > 0 Then
                                                dtPredDateEquiv = CDate(ProjectApp.DateAdd(CDate(oPredecessor.From.Finish), lLagDur, ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            Else
                                                dtPredDateEquiv = CDate(ProjectApp.DateSubtract(CDate(oPredecessor.From.Finish), Math.Abs(lLagDur), ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            End If
                                        End If
                                    Else
                                        dtPredDateEquiv = oPredecessor.From.Finish
                                    End If

                                    ' FS example: with zero lag, a predecessor finishing at 17:00
                                    ' while this task already starts at 08:00 the same day gives a
                                    ' later predecessor date, so the task is counted as "FS".
                                    If dtPredDateEquiv > oTask.Start Then
                                        lOOSCount += 1
                                        InsertCurrentTag(check.Tag, Nothing, oTask)
                                        _savedRunData.DecmOosTypes.Add(oTask.UniqueID, "FS")
                                        GoTo NextIt
                                    End If

                                ' SF: the predecessor's Start, shifted by the lag, must not be
                                ' later than this task's Finish.
                                Case PjTaskLinkType.pjStartToFinish
                                    If lLagDur <> 0 Then
                                        If bIsLagFSBased Then
                                            dtPredDateEquiv = DateAdd(DateInterval.Minute, lLagDur, CDate((oPredecessor.From.Start)))
                                        Else
                                            sPredCalendarName = oPredecessor.From.Calendar
                                            If sPredCalendarName = "None" Then
                                                sPredCalendarName = ProjectApp.ActiveProject.Calendar.Name
                                            End If
                                            If lLagDur > 0 Then
                                                dtPredDateEquiv = CDate(ProjectApp.DateAdd(CDate(oPredecessor.From.Start), lLagDur, ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            Else
                                                dtPredDateEquiv = CDate(ProjectApp.DateSubtract(CDate(oPredecessor.From.Start), Math.Abs(lLagDur), ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            End If
                                        End If
                                    Else
                                        dtPredDateEquiv = oPredecessor.From.Start
                                    End If

                                    If dtPredDateEquiv > oTask.Finish Then
                                        lOOSCount += 1
                                        InsertCurrentTag(check.Tag, Nothing, oTask)
                                        _savedRunData.DecmOosTypes.Add(oTask.UniqueID, "SF")
                                        GoTo NextIt
                                    End If

                                ' SS: the predecessor's Start, shifted by the lag, must not be
                                ' later than this task's Start.
                                Case PjTaskLinkType.pjStartToStart
                                    If lLagDur <> 0 Then
                                        If bIsLagFSBased Then
                                            dtPredDateEquiv = DateAdd(DateInterval.Minute, lLagDur, CDate((oPredecessor.From.Start)))
                                        Else
                                            sPredCalendarName = oPredecessor.From.Calendar
                                            If sPredCalendarName = "None" Then
                                                sPredCalendarName = ProjectApp.ActiveProject.Calendar.Name
                                            End If
                                            If lLagDur > 0 Then
                                                dtPredDateEquiv = CDate(ProjectApp.DateAdd(CDate(oPredecessor.From.Start), lLagDur, ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            Else
                                                dtPredDateEquiv = CDate(ProjectApp.DateSubtract(CDate(oPredecessor.From.Start), Math.Abs(lLagDur), ProjectApp.ActiveProject.BaseCalendars(sPredCalendarName)))
                                            End If
                                        End If
                                    Else
                                        dtPredDateEquiv = oPredecessor.From.Start
                                    End If

                                    If dtPredDateEquiv > oTask.Start Then
                                        lOOSCount += 1
                                        InsertCurrentTag(check.Tag, Nothing, oTask)
                                        _savedRunData.DecmOosTypes.Add(oTask.UniqueID, "SS")
                                        GoTo NextIt
                                    End If

                            End Select
                        End If

                    Next 'predecessor

' Both the skip of blank or inactive rows and the exit after the first offending link land here,
' moving on to the next task.
NextIt:
                Next 'task
            End If

            'Summary Sheet: No Filter
            check.Count = lOOSCount
            check.Denom = -1
            check.Excluded = lOOSExcl
            check.Percent = "-"
            check.Goal = " = " & lOOSSC
            ' The outcome is carried by AltCountScore rather than Score, and it is true only when
            ' the violation count equals lOOSSC.
            check.AltCountScore = (lOOSCount = lOOSSC)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Measures the share of unfinished, non-summary tasks that lack predecessors or successors,
    ''' counting only tasks with an allowed earned-value technique other than LOE. The check passes
    ''' when that share is at most lAllowedPredSuccPcnt percent. Up to three filtered passes run:
    ''' the denominator, the offenders, and, with exclusions on, the excluded offenders.
    ''' </summary>
    Public Sub Check_DECM_MissPredSucc(check As InspectCheckData)

        Dim dHasEitherCount As Double = 0
        Dim dSuccessorCount As Double = 0

        Dim oTask As Microsoft.Office.Interop.MSProject.Task = Nothing
        Dim oTasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing

        ' Threshold in percent, compared against check.Percent and shown in the goal text.
        Dim lAllowedPredSuccPcnt As Long = 10

        Dim dLevelOfEffortCount As Double = 0

        Dim sEvtValue As String = ""

        Try
            ' Starts at 0 and is replaced by "-" when exclusions are off, or by the excluded
            ' offender count after the third pass.
            check.Excluded = 0

            ' Passing Create and OverwriteExisting only on this first call resets the filter; each
            ' later call appends one criterion joined with "And".
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , "Actual Finish", , "equals", "NA", , , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And",, False)
            ' Tasks with an empty earned-value technique field are dropped by the filter, before
            ' the AllowedEVTS test in the loops.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", EvtFieldName, "does not equal", "", "And",, False)
            ' With exclusions on, tasks whose exclusions field holds this check's code are left
            ' out of both the denominator and the offender count, and are counted separately
            ' afterwards.
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And",, False)
            Else
                check.Excluded = "-"
            End If


            If Not SafeFilter(FILTERNAME) Then Return

            ProjectApp.SelectSheet()

            oTasks = ProjectApp.ActiveSelection.Tasks
            If oTasks IsNot Nothing Then
                For Each oTask In oTasks
                    sEvtValue = oTask.GetField(ProjectApp.FieldNameToFieldConstant(EvtFieldName))
                    ' The value is wrapped in pipes, so it matches only where it sits between two
                    ' pipes in AllowedEVTS, not as part of a longer code. LOE tasks are dropped
                    ' even if listed.
                    If InStr(AllowedEVTS, "|" & sEvtValue & "|") > 0 And sEvtValue <> "LOE" Then
                        dHasEitherCount = dHasEitherCount + 1
                    End If
                Next
            End If
            oTasks = Nothing

            ' Appends to the filter built above. Parenthesis True opens a group so the following
            ' Or binds only with this test, giving the earlier criteria And (no predecessors Or no
            ' successors).
            ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Predecessors", "equals", "", "And",, False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Successors", "equals", "", "Or",, False)

            If Not SafeFilter(FILTERNAME) Then Return

            ProjectApp.SelectSheet()

            oTasks = ProjectApp.ActiveSelection.Tasks
            If oTasks IsNot Nothing Then
                For Each oTask In oTasks
                    sEvtValue = oTask.GetField(ProjectApp.FieldNameToFieldConstant(EvtFieldName))
                    If InStr(AllowedEVTS, "|" & sEvtValue & "|") > 0 And sEvtValue <> "LOE" Then
                        dSuccessorCount = dSuccessorCount + 1
                        InsertCurrentTag(check.Tag, Nothing, oTask)
                    End If
                Next
            End If

            ' Rebuilds the filter from scratch with the exclusion test inverted to "contains".
            ' This pass finds only excluded tasks that also miss a link, and tags them with
            ' EXCLUDE_TAG in front of the check tag.
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , "Actual Finish", , "equals", "NA", , , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", EvtFieldName, "does not equal", "", "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Predecessors", "equals", "", "And",, False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Successors", "equals", "", "Or",, False)

                If Not SafeFilter(FILTERNAME) Then Return

                ProjectApp.SelectSheet()


                oTasks = ProjectApp.ActiveSelection.Tasks
                If oTasks IsNot Nothing Then
                    For Each oTask In oTasks
                        sEvtValue = oTask.GetField(ProjectApp.FieldNameToFieldConstant(EvtFieldName))
                        If InStr(AllowedEVTS, "|" & sEvtValue & "|") > 0 And sEvtValue <> "LOE" Then
                            dLevelOfEffortCount = dLevelOfEffortCount + 1
                            InsertCurrentTag(EXCLUDE_TAG & check.Tag, Nothing, oTask)
                        End If
                    Next
                End If
                ' Excluded counts only excluded tasks that miss a link, not every excluded task.
                check.Excluded = dLevelOfEffortCount
            End If

            'Summary Sheet: No Filter
            check.Count = dSuccessorCount
            check.Denom = dHasEitherCount
            ' An empty denominator yields 0 percent and therefore a pass. Example: 7 offenders out
            ' of 50 tasks gives 14, which is above 10, so Score is False.
            check.Percent = If(dHasEitherCount = 0, 0, Math.Round(dSuccessorCount / dHasEitherCount * 100, 2))
            check.Goal = " <= " & lAllowedPredSuccPcnt
            check.Score = (CDbl(check.Percent) <= lAllowedPredSuccPcnt)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Fills the count, denominator, percent and excluded fields with placeholders, then delegates
    ''' the critical path test to Check_OBTEREL_DCMACritPath and derives Score from the Goal text
    ''' that follows.
    ''' </summary>
    Public Sub Check_DECM_CritPath(check As InspectCheckData)
        Try
            ' These are set before the delegate runs, so any of them it writes replaces these
            ' values.
            check.Count = "-"
            check.Denom = -1
            check.Percent = "-"
            check.Excluded = "-"

            Check_OBTEREL_DCMACritPath(check)

            ' Score is true only when Goal is exactly "PASS"; any other text fails.
            check.Score = (check.Goal = "PASS")

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


End Class
End Namespace
