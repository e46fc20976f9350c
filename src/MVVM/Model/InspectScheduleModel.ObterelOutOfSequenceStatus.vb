' Checks the active Microsoft Project schedule in two ways and tags the tasks each check finds.
' Each check rebuilds the shared FILTERNAME filter, applies it through SafeFilter, selects the
' filtered sheet and reads the selected tasks. Check_OBTEREL_OutOfSeq walks the predecessor links
' of each active non-summary task. For each link it works out the date the link requires, from the
' predecessor's start or finish plus the lag. It flags the task when that date falls after the
' task's own start or finish, and records the link type in the saved run data.
' Check_OBTEREL_NeedStat finds tasks whose start or finish is on or before the status date but
' that have no matching actual date. Both checks store the count on the check and set
' AltCountScore when the count is zero.
Imports System.IO.Compression
Imports System.Windows
Imports ADDIN = AddinExpress.MSO
Imports MSO = Microsoft.Office.Core
Imports MSP = Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel
Imports System.Windows.Threading


Namespace MVVM.Model
Partial Public Class InspectScheduleModel

    '---------------------------------------------------------------------------
    '   OPDEC
    '---------------------------------------------------------------------------

    '===========================================================================
    Public Sub Check_OBTEREL_OutOfSeq(ByVal check As ViewModel.InspectScheduleViewModel.InspectCheckData)

        '-----------------------------------------------------------------------
        Dim taskCount As Long = 0
        ' Counts flagged tasks, not flagged links, because the link loop exits after the first
        ' failing link of a task.
        Dim depCount As Long = 0

        ' These are shared across all links and reset or reassigned per link. depDate's 1900 value
        ' is never compared, because every handled link type assigns it before the test.
        Dim isInHours As Boolean = False
        Dim cal As String = ""     '  base calendar name
        Dim depDate As Date = New DateTime(1900, 1, 1, 0, 0, 0)
        Dim lagInTicks As Long = 0

        Try
            check.Count = 0
            ' Creates or overwrites FILTERNAME so that it keeps only rows whose summary column
            ' equals "No". Any earlier definition left by another check is replaced.
            Me.ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", , False, False)
            ' When the filter cannot be applied, the check ends with Count still 0 from the line
            ' above.
            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If
            ' Selecting the sheet selects every row the filter left visible, so
            ' ActiveSelection.Tasks holds only non-summary tasks.
            Me.ProjectApp.SelectSheet()
            Dim tasks As MSP.Tasks = Me.ProjectApp.ActiveSelection.Tasks
            If Not tasks Is Nothing Then
                '   Check predecessors for "total slack"...dep task is not early enough to
                '             satisfy preds...find negative total slack
                For Each mspTask As MSP.Task In tasks
                    ' Blank rows come back as Nothing. These and inactive tasks are skipped and
                    ' are not counted toward progress.
                    If mspTask Is Nothing OrElse Not mspTask.Active Then
                        Continue For
                        '   Cycle through predecessors to see if there is negative slack
                    Else
                        taskCount += 1
                        ' Progress is reported on every 50th active task as a share of all
                        ' selected tasks. For example, 100 of 400 gives "25% Complete".
                        If taskCount Mod 50 = 0 Then
                            ViewModel.UpdateProgress(Me._statusCurrent, Me._statusTotal,
                                                     Me._statusText & " ... " & Math.Round((taskCount / tasks.Count) * 100, 0) & "% Complete")
                        End If

                        ' TaskDependencies lists links in both directions. A link whose From task
                        ' is this task makes it the predecessor, so it is skipped, and only links
                        ' where this task is the successor are tested.
                        For Each dep As MSP.TaskDependency In mspTask.TaskDependencies
                            '   Avoid starts and finishes with self?
                            If dep.From.ID = mspTask.ID Then
                                Continue For
                            Else
                                Dim depType As Integer = dep.Type
                                ' The listed LagType codes send the lag through plain minute
                                ' arithmetic. All other codes go through the working-time
                                ' calendar.
                                Select Case dep.LagType
                                    Case 4, 6, 8, 10, 12, 36, 38, 40, 42, 44
                                        isInHours = True
                                    Case Else
                                        isInHours = False
                                End Select
                                ' The lag value is passed as minutes both to DateAdd on the minute
                                ' interval and to the Project calendar functions.
                                lagInTicks = dep.Lag

                                Select Case depType
                                    '   dep.Type = 0  is FF
                                    Case MSP.PjTaskLinkType.pjFinishToFinish
                                        '   Calculate depDate based on lag
                                        If lagInTicks <> 0 Then
                                            If isInHours Then
                                                ' Elapsed lag is in calendar minutes and is added
                                                ' as minutes. For example, 1440 adds 1 day and 720
                                                ' adds 12 hours.
                                                depDate = DateAdd(DateInterval.Minute, lagInTicks,
                                    CDate(dep.From.Finish))
                                            Else    '   In days or weeks, calendar took into acct
                                                ' The predecessor's own calendar is used for working
                                                ' time. "None" means it has none, so the project's
                                                ' calendar name is used instead.
                                                cal = dep.From.Calendar
                                                If cal = "None" Then
                                                    cal = CStr(Me.ProjectApp.ActiveProject.Calendar.Name)
                                                End If
                                                ' Project's DateAdd and DateSubtract move only
                                                ' across working time in the given base calendar. A
                                                ' negative lag is therefore applied as a subtraction
                                                ' of its absolute value.
                                                If lagInTicks > 0 Then
                                                    depDate = Me.ProjectApp.DateAdd(CDate(dep.From.Finish), lagInTicks,
                                        Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                Else
                                                    depDate = Me.ProjectApp.DateSubtract(CDate(dep.From.Finish),
                                         System.Math.Abs(lagInTicks),
                                         Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                End If
                                            End If
                                        Else
                                            depDate = CDate(dep.From.Finish)
                                        End If

                                        ' Finish-to-finish: the successor may not finish before
                                        ' predecessor finish plus lag. For example, a predecessor
                                        ' finishing on day 10 with a 2-day lag gives day 12, so a
                                        ' successor finishing on day 11 is flagged.
                                        If depDate > mspTask.Finish Then
                                            depCount += 1
                                            InsertCurrentTag(check.Tag, Nothing, mspTask)
                                            ' The link type is keyed by the task's UniqueID, so
                                            ' later steps can tell which relation made the task
                                            ' out of sequence.
                                            Me._savedRunData.OpdecOosTypes.Add(CType(mspTask.UniqueID, Long), "FF")
                                            ' Leaves only the link loop. The outer loop then moves
                                            ' on to the next task, so each task is recorded at
                                            ' most once.
                                            Exit For
                                        End If

                                    ' Finish-to-start: predecessor finish plus lag must not fall
                                    ' after the successor's start. Zero lag compares the raw
                                    ' finish directly.
                                    Case MSP.PjTaskLinkType.pjFinishToStart
                                        If lagInTicks <> 0 Then
                                            If isInHours Then
                                                depDate = DateAdd(DateInterval.Minute, lagInTicks,
                                    CDate(dep.From.Finish))
                                            Else
                                                cal = dep.From.Calendar
                                                If cal = "None" Then
                                                    cal = CStr(Me.ProjectApp.ActiveProject.Calendar.Name)
                                                End If
                                                If lagInTicks > 0 Then
                                                    depDate = Me.ProjectApp.DateAdd(CDate(dep.From.Finish), lagInTicks,
                                        Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                Else
                                                    depDate = Me.ProjectApp.DateSubtract(CDate(dep.From.Finish),
                                         System.Math.Abs(lagInTicks),
                                         Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                End If
                                            End If
                                        Else
                                            depDate = CDate(dep.From.Finish)
                                        End If

                                        '   Now test to see if predecessors are compatible with successor's start
                                        If depDate > mspTask.Start Then
                                            depCount += 1
                                            InsertCurrentTag(check.Tag, Nothing, mspTask)
                                            Me._savedRunData.OpdecOosTypes.Add(CType(mspTask.UniqueID, Long), "FS")
                                            Exit For
                                        End If

                                    ' Start-to-finish: the predecessor's Start plus lag is the
                                    ' anchor, tested against the successor's Finish.
                                    Case MSP.PjTaskLinkType.pjStartToFinish
                                        If lagInTicks <> 0 Then
                                            If isInHours Then
                                                depDate = DateAdd(DateInterval.Minute, lagInTicks,
                                    CDate(dep.From.Start))
                                            Else
                                                cal = dep.From.Calendar
                                                If cal = "None" Then
                                                    cal = CStr(Me.ProjectApp.ActiveProject.Calendar.Name)
                                                End If
                                                If lagInTicks > 0 Then
                                                    depDate = Me.ProjectApp.DateAdd(CDate(dep.From.Start), lagInTicks,
                                        Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                Else
                                                    depDate = Me.ProjectApp.DateSubtract(CDate(dep.From.Start),
                                         System.Math.Abs(lagInTicks),
                                         Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                End If
                                            End If
                                        Else
                                            depDate = CDate(dep.From.Start)
                                        End If

                                        If depDate > mspTask.Finish Then
                                            depCount += 1
                                            InsertCurrentTag(check.Tag, Nothing, mspTask)
                                            Me._savedRunData.OpdecOosTypes.Add(CType(mspTask.UniqueID, Long), "SF")
                                            Exit For
                                        End If

                                    ' Start-to-start: the predecessor's Start plus lag is tested
                                    ' against the successor's Start.
                                    Case MSP.PjTaskLinkType.pjStartToStart
                                        If lagInTicks <> 0 Then
                                            If isInHours Then
                                                depDate = DateAdd(DateInterval.Minute, lagInTicks,
                                    CDate(dep.From.Start))
                                            Else    '   obj is in hours, weeks, months, etc
                                                cal = dep.From.Calendar
                                                If cal = "None" Then
                                                    cal = CStr(Me.ProjectApp.ActiveProject.Calendar.Name)
                                                End If
                                                If lagInTicks > 0 Then
                                                    depDate = Me.ProjectApp.DateAdd(CDate(dep.From.Start), lagInTicks,
                                        Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                Else
                                                    depDate = Me.ProjectApp.DateSubtract(CDate(dep.From.Start),
                                         System.Math.Abs(lagInTicks),
                                         Me.ProjectApp.ActiveProject.BaseCalendars(cal))
                                                End If
                                            End If
                                        Else
                                            depDate = CDate(dep.From.Start)
                                        End If

                                        '   Now test to see if predecessors are compatible with successor's start
                                        If depDate > mspTask.Start Then
                                            depCount += 1
                                            InsertCurrentTag(check.Tag, Nothing, mspTask)
                                            Me._savedRunData.OpdecOosTypes.Add(CType(mspTask.UniqueID, Long), "SS")
                                            Exit For
                                        End If

                                End Select

                            End If
                        Next dep

                    End If
                Next mspTask
                ' Count is written only when the selection exists. Otherwise it stays at the 0 set
                ' at the top.
                check.Count = depCount
                ' AltCountScore is true only when no task was flagged.
                check.AltCountScore = (check.Count = "0")

            End If
        Catch ex As Exception
            ' Any Project automation error is passed up to the caller unchanged in type.
            Throw ex
        End Try

    End Sub

    '===========================================================================
    Public Sub Check_OBTEREL_NeedStat(ByVal check As ViewModel.InspectScheduleViewModel.InspectCheckData)
        Try
            ' The count starts at 0, so an early exit reports nothing found.
            check.Count = 0
            Dim origFmt As Integer
            Dim sDate As DateTime = Me.ProjectApp.ActiveProject.StatusDate
            ' The current default date format is saved so it can be restored once the filter has
            ' been built and applied.
            origFmt = Me.ProjectApp.DefaultDateFormat

            ' Switches Project to date format 0 while the status date is used as a filter value.
            Me.ProjectApp.OptionsViewEx(, 0)
            ' Starts the first group: Start is on or before the status date, the task is not a
            ' summary, and Actual Start is NA.
            Me.ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , "Start", , "is less than or equal to", sDate, , False, False)
            Me.ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And", , False)
            Me.ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "equals", "NA", "And", , False)
            ' The parenthesis flag with "Or" opens a second group: Finish is on or before the
            ' status date, the task is not a summary, and Actual Finish is NA. A task matching
            ' either group is listed.
            Me.ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", "Finish", "is less than or equal to", sDate, "Or", , False)
            Me.ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And", , False)
            Me.ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And", , False)
            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ' Selecting the sheet turns the filtered rows into the task selection.
            Me.ProjectApp.SelectSheet()
            Dim tasks As MSP.Tasks = Me.ProjectApp.ActiveSelection.Tasks
            If Not tasks Is Nothing Then
                ' Every filtered task counts once and all of them are tagged together, unlike the
                ' per-task tagging in the sequence check.
                check.Count = tasks.Count
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If
            check.AltCountScore = (check.Count = "0")
            ' Restores the saved date format, then SafeFilter("All Tasks") shows every task again.
            Me.ProjectApp.OptionsViewEx(, origFmt)
            SafeFilter("All Tasks")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
End Namespace
