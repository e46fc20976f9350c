Imports System.Reflection
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

    '==OPDECs==
#Region "Check OBTEREL SNET1WK"
    ''' <summary>
    ''' Counts non-summary SNET tasks whose constraint date falls within one working week of a
    ''' finish-to-start predecessor's finish. If SafeFilter fails, the method exits and leaves Count
    ''' and AltCountScore as they were.
    ''' </summary>
    Public Sub Check_OBTEREL_SNET1WK(check As ViewModel.InspectScheduleViewModel.InspectCheckData)
        Dim task As Task = Nothing
        Dim tasks As Tasks = Nothing
        Dim dep As TaskDependency = Nothing
        Dim tempLateDate As Date = #1/1/1900#
        ' Minutes, because Application.DateAdd takes its duration in minutes. With Missing for the
        ' calendar it counts working time on the project calendar.
        Dim oneWeek As Long = 0
        Dim conflictCount As Long = 0
        Try
            'calculate how many mins in a week based on # of hours/day set in MP Project
            oneWeek = ProjectApp.ActiveProject.HoursPerDay * MINSINHOUR * 5

            'create filter for MS Project so I can ID those summary tasks + summary names and remove those from the inspect schedule review
            ProjectApp.FilterEdit(FILTERNAME, True, True,
                                  True, Missing.Value,
                                  Missing.Value, SUMM_SHEET, Missing.Value,
                                  "equals", "No", Missing.Value,
                                  False, False)
            'create filter for MS Project to find only tasks that have a Constraint Type of "Start No Earlier Than" as this applies to OPDEC ZZ-SNET1WK - WWO REQ
            ProjectApp.FilterEdit(FILTERNAME, True, Missing.Value,
                                  Missing.Value, Missing.Value,
                                  Missing.Value, "", "Constraint Type",
                                  "equals", "Start No Earlier Than", "And",
                                  Missing.Value, False)
            'create filter for MS Project to find only tasks that have a predecessor as this applies to OPDEC ZZ-SNET1WK - WWO REQ
            ProjectApp.FilterEdit(FILTERNAME, True, Missing.Value,
                                  Missing.Value, Missing.Value,
                                  Missing.Value, "", "Predecessors",
                                  "does not equal", "", "And",
                                  Missing.Value, False)

            'apply filter
            If Not SafeFilter(FILTERNAME) Then Exit Sub
            'isolate selected tasks
            ProjectApp.SelectSheet()
            ' SelectSheet selects every row left visible by the filter, so this selection is the
            ' filtered task set.
            tasks = ProjectApp.ActiveSelection.Tasks

            ' If the selection yields no tasks, the count stays at zero.
            If tasks IsNot Nothing Then
                'get selection and check if there is a task with a start no earlier than constraint and has one link to the predecessor meeting OPDEC ZZ-SNET1WK-WWOREQ
                For Each task In tasks
                    For Each dep In task.TaskDependencies
                        ' TaskDependencies holds both predecessor and successor links of the task,
                        ' so only links where another task is the From side (its predecessors) are
                        ' examined here.
                        If dep.From.ID <> task.ID Then
                            'check if the date of the task is not set based on the predecessor and for a FS link per WWO requirements
                            If dep.Type = PjTaskLinkType.pjFinishToStart Then
                                'the code below adds a week to the predecessor finish date CHECKED
                                tempLateDate = ProjectApp.DateAdd(dep.From.Finish, oneWeek, Missing.Value)
                                ' A constraint date on or before the predecessor finish plus one
                                ' working week is a conflict. For example, with an 8 hour day,
                                ' oneWeek is 8 * 60 * 5 = 2400 minutes of working time added to
                                ' the finish.
                                If task.ConstraintDate <= tempLateDate Then
                                    'iterate the task conflicts if start no  earlier than constraint and date is >= the template date
                                    InsertCurrentTag(check.Tag, Nothing, task)
                                    conflictCount += 1
                                    ' Counts and tags a task only once, even if several
                                    ' predecessor links qualify.
                                    Exit For
                                End If
                            Else
                                ' A predecessor link that is not finish-to-start is skipped, and
                                ' the scan moves on to any links listed after it.
                                Continue For
                            End If
                        End If
                    Next
                Next
            End If

            'set the tag tooltip value based on the number of conflicts found when this check is run
            check.Count = conflictCount

            'since CF is not flexible enough for something like 1 week to equal 4-7 days we set the AltCF value to determine if the Tag results are 0
            'note: 0 is by request
            If check.Count = "0" Then
                ' A zero result scores as passing.
                check.AltCountScore = True
            Else
                check.AltCountScore = False
            End If
        Catch ex As Exception
            'throw alert back up the stack
            Throw ex
        End Try
    End Sub
#End Region

#Region "Check OBTEREL ConsecConst"
    ''' <summary>
    ''' Counts non-summary constrained tasks that have at least one successor which is also
    ''' constrained (anything other than ASAP).
    ''' </summary>
    Public Sub Check_OBTEREL_ConsecConst(check As ViewModel.InspectScheduleViewModel.InspectCheckData)
        Dim task As Task = Nothing
        Dim tasks As Tasks = Nothing
        Dim dep As TaskDependency = Nothing
        Dim validConstraintLinkCnt As Long = 0

        Try
            'create filter for MS Project so I can ID those summary tasks + summary names and remove those from the inspect schedule review
            ProjectApp.FilterEdit(FILTERNAME, True, True,
                                  True, Missing.Value,
                                  Missing.Value, SUMM_SHEET, Missing.Value,
                                  "equals", "No", Missing.Value,
                                  False, False)
            'filter for no constraint
            ProjectApp.FilterEdit(FILTERNAME, True, Missing.Value,
                                  Missing.Value, Missing.Value,
                                  Missing.Value, "", "Constraint Type",
                                  "does not equal", "As Soon As Possible", "And",
                                  Missing.Value, False)
            'filter for each task as a predecessor to confirm the constraint date in follow on task does not meet the criteria for one link paradox
            ProjectApp.FilterEdit(FILTERNAME, True, Missing.Value,
                                  Missing.Value, Missing.Value,
                                  Missing.Value, "", "Successors",
                                  "does not equal", "", "And",
                                  Missing.Value, False)

            'apply filter
            If Not SafeFilter(FILTERNAME) Then Exit Sub

            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks

            'get selection and check if there is a task with a constraint that meets this OPDEC's criteria
            If tasks IsNot Nothing Then
                For Each task In tasks
                    For Each dep In task.TaskDependencies
                        ' Keeps only the successor links. The constraint is read from the
                        ' follow-on task, but the predecessor is the task that gets tagged and
                        ' counted.
                        If dep.To.ID <> task.ID Then
                            'check the follow on tasks have a constraint when using one link back to the predecessor task. 
                            If dep.To.ConstraintType <> PjConstraint.pjASAP Then
                                validConstraintLinkCnt += 1
                                'iterate the task snet conflicts and build the counter
                                InsertCurrentTag(check.Tag, Nothing, task)
                                ' One count per predecessor, however many constrained successors
                                ' it has.
                                Exit For
                            End If
                        End If
                    Next
                Next
            End If

            'set the tag tooltip value based on the number of conflicts found when this check is run
            check.Count = validConstraintLinkCnt

            'since CF is not flexible enough for this rule, we set the AltCF value to determine if the Tag results are 0
            If check.Count = "0" Then
                check.AltCountScore = True
            Else
                check.AltCountScore = False
            End If
        Catch ex As Exception
            'throw alert back up the stack
            Throw ex
        End Try
    End Sub
#End Region

#Region "Check OBTEREL SNETPush"
    ''' <summary>
    ''' Counts non-summary SNET tasks whose current start is later than their constraint date.
    ''' </summary>
    Public Sub Check_OBTEREL_SNETPush(check As ViewModel.InspectScheduleViewModel.InspectCheckData)
        Dim task As Task = Nothing
        Dim tasks As Tasks = Nothing
        Dim variancecount As Long = 0

        Try
            'create filter for MS Project so I can ID those summary tasks + summary names and remove those from the inspect schedule review
            ProjectApp.FilterEdit(FILTERNAME, True, True,
                                  True, Missing.Value,
                                  Missing.Value, SUMM_SHEET, Missing.Value,
                                  "equals", "No", Missing.Value,
                                  False, False)
            'create filter for MS Project to find only tasks that have a Constraint Type of "Start No Earlier Than" as this applies to OPDEC ZZ-SNET1WK - WWO REQ
            ProjectApp.FilterEdit(FILTERNAME, True, Missing.Value,
                                  Missing.Value, Missing.Value,
                                  Missing.Value, "", "Constraint Type",
                                  "equals", "Start No Earlier Than", "And",
                                  Missing.Value, False)

            'apply filter
            If Not SafeFilter(FILTERNAME) Then Exit Sub

            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks

            If tasks IsNot Nothing Then
                'get selection and check if there is a task with a constraint that meets this OPDEC's criteria
                'filtered selection isolated
                For Each task In tasks
                    ' Guards the comparison, since ConstraintDate and Start are variants in
                    ' Project and may not hold a date.
                    If IsDate(task.Start) And IsDate(task.ConstraintDate) Then
                        ' A start later than the Start No Earlier Than date means the schedule has
                        ' pushed the task past its constraint.
                        If task.Start > task.ConstraintDate Then
                            variancecount += 1
                            'iterate the task snet conflicts and build the counter
                            InsertCurrentTag(check.Tag, Nothing, task)
                        End If
                    End If
                Next
            End If

            'set the tag tooltip value based on the number of conflicts found when this check is run
            check.Count = variancecount

            'since CF is not flexible enough for this rule, we set the AltCF value to determine if the Tag results are 0
            If check.Count = "0" Then
                check.AltCountScore = True
            Else
                check.AltCountScore = False
            End If
        Catch ex As Exception
            'throw alert back up the stack
            Throw ex
        End Try
    End Sub

#End Region

#Region "Check OBTEREL ManSched"
    ''' <summary>
    ''' Counts all manually scheduled tasks. Unlike the first three checks, it resets Count before
    ''' filtering and restores the All Tasks filter afterwards.
    ''' </summary>
    Public Sub Check_OBTEREL_ManSched(check As ViewModel.InspectScheduleViewModel.InspectCheckData)
        Dim tasks As Tasks = Nothing

        Try
            ' Reset first, so an early exit or an empty selection reports zero rather than a
            ' previous run's value.
            check.Count = 0
            'filter for manually scheduled tasks
            ProjectApp.FilterEdit(FILTERNAME, True, True,
                                  True, Missing.Value,
                                  Missing.Value, "Task Mode", Missing.Value,
                                  "equals", "Manually Scheduled", Missing.Value,
                                  False, False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks


            If tasks IsNot Nothing Then
                'iterate the number of manually scheduled tasks
                check.Count = tasks.Count
                ' Every task in the filtered selection qualifies, so the whole collection is
                ' tagged in one call instead of task by task.
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If

            'since CF is not flexible enough for this rule, we set the AltCF value to determine if the Tag results are 0
            If check.Count = "0" Then
                check.AltCountScore = True
            Else
                check.AltCountScore = False
            End If

            'remove filter
            SafeFilter("All Tasks")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region "Check OBTEREL MultiCals"
    ''' <summary>
    ''' Counts tasks that have a task calendar set to something other than the project calendar.
    ''' </summary>
    Public Sub Check_OBTEREL_MultiCals(check As ViewModel.InspectScheduleViewModel.InspectCheckData)
        Dim tasks As Tasks = Nothing
        Dim calName As String = ""

        Try
            ' Reset first, so an early exit or an empty selection reports zero rather than a
            ' previous run's value.
            check.Count = 0
            'assign calendar name
            calName = ProjectApp.ActiveProject.Calendar.Name

            'filter for a calendar not set to NONE
            ProjectApp.FilterEdit(FILTERNAME, True, True,
                                  True, Missing.Value,
                                  Missing.Value, "Task Calendar", Missing.Value,
                                  "does not equal", "None", Missing.Value,
                                  False, False)
            'filter for calendar NOT equal to the project calendar
            ProjectApp.FilterEdit(FILTERNAME, True, Missing.Value,
                                  Missing.Value, Missing.Value,
                                  Missing.Value, "", "Task Calendar",
                                  "does not equal", calName, "And",
                                  Missing.Value, False)

            If Not SafeFilter(FILTERNAME) Then Exit Sub
            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks

            If tasks IsNot Nothing Then
                ' Every task in the filtered selection qualifies, so the selection size is the
                ' count.
                check.Count = tasks.Count
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If

            'since CF is not flexible enough for this rule, we set the AltCF value to determine if the Tag results are 0
            If check.Count = "0" Then
                check.AltCountScore = True
            Else
                check.AltCountScore = False
            End If

            'remove filter
            SafeFilter("All Tasks")
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
#End Region
End Class
End Namespace
