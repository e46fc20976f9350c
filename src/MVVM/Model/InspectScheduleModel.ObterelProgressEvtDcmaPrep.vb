' Runs two schedule-integrity checks and prepares the task tags that exclude tasks from DCMA
' measures. Every step applies the named FILTERNAME filter in Microsoft Project, selects the
' visible sheet rows and walks ProjectApp.ActiveSelection.Tasks. Each check resets check.Count,
' tags offending tasks through InsertCurrentTag under check.Tag, then stores the count and sets
' AltCountScore true only when that count is "0". DCMAChecksPrep first calls DCMAFilterPrep to tag
' tasks with DCMAXTOT and DCMAXNAF, then counts the untagged tasks into _dcmaDivTOT and
' _dcmaDivNAF. Each FilterEdit that creates the filter overwrites the previous one, so each result
' must be read before the filter is rebuilt.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel
Imports PjField = Microsoft.Office.Interop.MSProject.PjField

Namespace MVVM.Model

    Partial Public Class InspectScheduleModel

#Region "Public Members"

#End Region

#Region "Private Constants"

        ' DCMA fields

#End Region

#Region "Private Members"

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' Flags started, unfinished, non-summary tasks with positive duration whose
        ''' PercentComplete differs from the share of their duration worked between ActualStart and
        ''' the project status date.
        ''' </summary>
        Public Sub Check_OBTEREL_InconsistentProgress(check As InspectCheckData)

            Try

                Dim progressError As ULong = 0
                Dim x As ULong = 0

                check.Count = 0
                ' The first call creates and overwrites the filter; each later call with a new
                ' field name appends an And row, so all four criteria must hold for a task to be
                ' selected.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                   SUMM_SHEET,, "equals", "No",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                   "Actual Start", "does not equal", "NA", "And")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                   "Actual Finish", "equals", "NA", "And")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                   "Duration", "is greater than", "0", "And")

                ' When SafeFilter fails, the sub returns with check.Count at zero and
                ' AltCountScore left as it was.
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                Dim tasks As Microsoft.Office.Interop.MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

                If tasks IsNot Nothing Then
                    For Each t As Microsoft.Office.Interop.MSProject.Task In tasks
                        x += 1
                        ' Progress is reported only on every tenth task, as a percentage of the
                        ' selected task count.
                        If x Mod 10 = 0 Then _
                            ViewModel.UpdateProgress(
                                _statusCurrent,
                                _statusTotal,
                                _statusText & " ... " & Math.Round(x / tasks.Count * 100, 0) & "% Complete")
                        If t IsNot Nothing Then

                            ' A task without its own calendar reports "None", so the project
                            ' calendar's name is used to look up BaseCalendars instead.
                            Dim localCal As String = t.Calendar
                            If localCal = "None" Then
                                localCal = ProjectApp.ActiveProject.Calendar.Name
                            End If

                            ' DateDifference returns working minutes on that calendar and Duration
                            ' is also in minutes, so the ratio times 100 is the expected percent.
                            ' For example, 2400 minutes worked against a 4800-minute duration
                            ' gives 50.
                            Dim calcPcnt As Double =
                                ProjectApp.DateDifference(CDate(t.ActualStart), ProjectApp.ActiveProject.StatusDate, ProjectApp.ActiveProject.BaseCalendars(localCal)) / CDbl(t.Duration) * 100

                            ' Values strictly between 99 and 100 become 99, so a nearly done task
                            ' is not expected to be at 100. Other values round half away from
                            ' zero, so 45.5 becomes 46. A status date beyond the remaining work
                            ' gives more than 100, which PercentComplete cannot match.
                            If calcPcnt > 99 And calcPcnt < 100 Then calcPcnt = 99 Else calcPcnt = Math.Round(calcPcnt, 0, MidpointRounding.AwayFromZero)

                            If t.PercentComplete <> calcPcnt Then
                                progressError += 1
                                InsertCurrentTag(check.Tag, Nothing, t)
                            End If


                        End If
                    Next
                End If

                check.Count = CStr(progressError)
                check.AltCountScore = (check.Count = "0")

            Catch ex As Exception

                Throw ex

            End Try

        End Sub

        ''' <summary>
        ''' Collects tasks that have an EVT value and for which SearchTaskParentsForVal, called with
        ''' the "*" pattern on the EVT field, returns any tasks. Both the task and the returned
        ''' tasks are tagged and counted.
        ''' </summary>
        Public Sub Check_OBTEREL_MultiLevelEVT(check As InspectCheckData)

            Try

                ' The EVT field name is resolved once to its PjField constant, which is the form
                ' the parent lookup takes.
                Dim evt As Microsoft.Office.Interop.MSProject.PjField =
                    ProjectApp.FieldNameToFieldConstant(EvtFieldName)

                Dim evtNonAllTasks As New List(Of Microsoft.Office.Interop.MSProject.Task)

                check.Count = 0
                ' Only tasks whose EVT field is not empty are selected.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                   EvtFieldName,, "does not equal", "",, False)


                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                Dim tasks As Microsoft.Office.Interop.MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

                ' An empty selection means no task has an EVT value, so the check passes with a
                ' zero count.
                If tasks Is Nothing Then
                    check.Count = 0
                    check.AltCountScore = True
                    Exit Sub
                End If

                For Each taskObj In tasks
                    Dim tList As List(Of Microsoft.Office.Interop.MSProject.Task) = SearchTaskParentsForVal(taskObj, "*", evt)

                    If tList.Count > 0 Then
                        evtNonAllTasks.Add(DirectCast(taskObj, Microsoft.Office.Interop.MSProject.Task))
                        evtNonAllTasks.AddRange(tList)
                    End If
                Next

                ' A task can be added both as a flagged task and as an entry returned for another
                ' task. Duplicates are therefore dropped by UniqueID, keeping the first
                ' occurrence. For example, two children sharing one returned parent add that
                ' parent twice, but it is tagged and counted once.
                evtNonAllTasks = evtNonAllTasks.
                    Where(Function(t) t IsNot Nothing).
                    GroupBy(Function(t) t.UniqueID).
                    Select(Function(g) g.First()).ToList()

                For Each x As Microsoft.Office.Interop.MSProject.Task In evtNonAllTasks
                    InsertCurrentTag(check.Tag, Nothing, x)
                Next

                ' The list is already unique by UniqueID, so this count equals the number of tasks
                ' tagged above.
                check.Count = CStr(evtNonAllTasks.Distinct.Count)
                check.AltCountScore = (check.Count = "0")

            Catch ex As Exception

                Throw ex

            End Try

        End Sub

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Sets the two DCMA denominators: the number of tasks not tagged DCMAXNAF and the number
        ''' not tagged DCMAXTOT. These depend on the tags DCMAFilterPrep has just applied.
        ''' </summary>
        Private Sub DCMAChecksPrep()

            Dim tasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing

            Try

                ViewModel.UpdateProgress(0, 1, "Gathering prerequisite data for DCMA checks...")

                ' DCMA Div filters
                DCMAFilterPrep()
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                   EmptyTextFieldName,, "does not contain", DCMAXNAF)
                ' If SafeFilter fails here, both divisors keep whatever values they held before.
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                ' An empty selection sets the divisor to 1 rather than 0, which keeps it non-zero.
                If tasks IsNot Nothing Then _dcmaDivNAF = tasks.Count Else _dcmaDivNAF = 1

                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                   EmptyTextFieldName,, "does not contain", DCMAXTOT)
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then _dcmaDivTOT = tasks.Count Else _dcmaDivTOT = 1

            Catch ex As Exception

                Throw ex

            End Try

        End Sub

        ''' <summary>
        ''' Tags tasks for exclusion. DCMAXTOT goes on LOE, zero-duration and summary tasks and on
        ''' the descendants of LOE summaries. DCMAXNAF goes on those tasks plus finished ones. If 90
        ''' percent or more of all tasks would be tagged, the user is asked, and answering No raises
        ''' OperationCanceledException.
        ''' </summary>
        Private Sub DCMAFilterPrep()

            Dim tasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing
            Dim active As Microsoft.Office.Interop.MSProject.Tasks = Nothing
            Dim olevel1 As String = ""
            Dim olevel2 As String = ""
            Dim percentExcluded As Double = 0.0
            Dim completelyExcluded As Boolean = False
            Dim msg As String

            Try

                msg = "More than 90% of the tasks in your schedule will be excluded from the DCMA checks. " &
                    "They are either LOE tasks, milestones (0-day Duration), summaries, or inactive. " &
                    "Are you sure you want to continue?"

                ' Despite its name, this holds the project's total task count, which is the
                ' denominator of both 90 percent tests.
                percentExcluded = ProjectApp.ActiveProject.Tasks.Count

                ' Builds an Or filter that matches LOE tasks, zero-duration tasks and summaries.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                       EvtFieldName,, "equals", "LOE",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                    "Duration", "equals", "0", "Or")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                       SUMM_SHEET, "equals", "Yes", "Or")
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks

                If tasks IsNot Nothing Then

                    ' get the NOT tag
                    InsertCurrentTag(DCMAXTOT, tasks, Nothing)

                    ' if 90% a not applicable
                    If tasks.Count / percentExcluded >= 0.9 Then
                        ' With 1000 tasks, 900 matches give exactly 0.9 and trigger the prompt;
                        ' 899 matches do not.
                        Dim args = New ShowMessageBoxArgs(
                            msg,
                            _title,
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Question
                        )
                        ScheduleAssistant.Core.Message.ShowMessage(args, ViewWindow)
                        If args.Result = DialogResult.No Then Throw New OperationCanceledException()
                        ' Recorded so the second prompt below is skipped once the user has already
                        ' agreed.
                        completelyExcluded = True
                    End If
                End If

                ' No new filter is created here, so this Or row extends the previous three
                ' criteria. The result is LOE, zero-duration, summary or finished tasks, a
                ' superset of the DCMAXTOT set.
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                    "Actual Finish", "does not equal", "NA", "Or")
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                active = ProjectApp.ActiveSelection.Tasks

                If active IsNot Nothing Then

                    InsertCurrentTag(DCMAXNAF, active, Nothing)

                    If Not completelyExcluded AndAlso active.Count / percentExcluded >= 0.9 Then
                        Dim activeArgs = New ShowMessageBoxArgs(msg, _title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        ScheduleAssistant.Core.Message.ShowMessage(activeArgs, ViewWindow)
                        If activeArgs.Result = DialogResult.No Then Throw New OperationCanceledException()
                    End If
                End If

                ' Selects summary tasks whose EVT is LOE, so that each one's subtree can be tagged
                ' below.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                       SUMM_SHEET,, "equals", "Yes",, False)
                ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                       EvtFieldName, "equals", "LOE", "And")
                If Not SafeFilter(FILTERNAME) Then Exit Sub

                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    For Each x As Microsoft.Office.Interop.MSProject.Task In tasks
                        olevel1 = x.OutlineNumber & "."
                        ' Outline numbers compare as text, so the subtree is bounded by the
                        ' summary's number followed by "." and by "/", the next character. For
                        ' example, "3.1" gives "3.1." and "3.1/", which leaves out "3.10".
                        olevel2 = x.OutlineNumber & "/"
                        ' Rebuilds the filter to match only this summary's strict descendants,
                        ' which are then tagged DCMAXTOT.
                        ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                               "Outline Number",,
                                               "is greater than", olevel1,, False)
                        ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                               "Outline Number",
                                               "is less than", olevel2, "And")
                        ' A failed filter ends the whole preparation, leaving the subtrees of the
                        ' remaining summaries untagged.
                        If Not SafeFilter(FILTERNAME) Then Exit Sub
                        ProjectApp.SelectSheet()
                        active = ProjectApp.ActiveSelection.Tasks
                        If active IsNot Nothing Then InsertCurrentTag(DCMAXTOT, active, Nothing)
                        ' Rebuilds the same subtree filter with an added Actual Finish equals NA
                        ' row. Finished descendants already received DCMAXNAF from the earlier Or
                        ' filter, so after this step every descendant carries both tags.
                        ProjectApp.FilterEdit(FILTERNAME, True, True, True,,,
                                               "Outline Number",,
                                               "is greater than", olevel1,, False)
                        ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                               "Outline Number",
                                               "is less than", olevel2, "And")
                        ProjectApp.FilterEdit(FILTERNAME, True,,,,,,
                                               "Actual Finish", "equals", "NA", "And")
                        If Not SafeFilter(FILTERNAME) Then Exit Sub
                        ProjectApp.SelectSheet()
                        active = ProjectApp.ActiveSelection.Tasks
                        If active IsNot Nothing Then InsertCurrentTag(DCMAXNAF, active, Nothing)
                    Next
                End If

            Catch ex As Exception

                Throw ex

            End Try

        End Sub

#End Region

    End Class

End Namespace
