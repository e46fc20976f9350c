Imports System.Windows
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel
Imports MSProject = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
' Inspect schedule model is split into multiple partial class files.  Please see the main InspectScheduleModel.vb file for class compile organization.
Partial Public Class InspectScheduleModel
    ' Private constant: Summary sheet name (as it appears in the Project UI)
    ' Filter name used to retrieve tasks 

    '------------------------------------------------------------------------------------------
    ' NOT STARTED WORK SUBROUTINES ('Check_XYZ() subroutine specifications)
    ' ABBREVIATIONS: OPDEC = Incomplete Predecessor/Dependent Tasks;

    Public Sub Check_OBTEREL_InvalidStat(ByVal check As InspectCheckData)
        ' The date format is switched before the filter rows are built because the status date is
        ' passed to them as a value. It is switched back only after the count.
        Try
            ' in ProjectApp.ActiveProject, find non-summary tasks with actual starts or finishes after the status date and assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' get the currently assigned project status date
            Dim statdate As DateTime = ProjectApp.ActiveProject.StatusDate()

            ' get the current project date format (if anything other than default, this may need to be switched momentarily)
            Dim projFmt As Integer = ProjectApp.DefaultDateFormat

            ' temporarily switch the date format
            ProjectApp.OptionsViewEx(DateFormat:=0)

            ' optional filter creation: Actual Start was after Status Date
            '******************************************************************
            '**                            IMPORTANT                         **
            '** This field name - not the heading name - must be used,       **
            '** else the filter will fail on earlier MS Project versions     **
            '******************************************************************
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="Actual Start", Test:="is greater than", Value:=statdate, ShowInMenu:=False, ShowSummaryTasks:=False)
            ' The filter rows are joined in the order they are added. "does not equal NA" drops
            ' tasks with no actual start, because an unset date shows as NA in Project.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Actual Start", Test:="does not equal", Value:="NA", Operation:="And", ShowSummaryTasks:=False)
            ' SUMM_SHEET is used here as the Summary field name. "equals No" keeps only
            ' non-summary tasks in this group.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=SUMM_SHEET, Test:="equals", Value:="No", Operation:="And", ShowSummaryTasks:=False)
            ' optional filter creation: Actual Finish after statDate
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Parenthesis:=True, FieldName:="", NewFieldName:="Actual Finish", Test:="is greater than", Value:=statdate, Operation:="Or", ShowSummaryTasks:=False)
            ' The Parenthesis row above opens a second group joined by Or. The result is (late
            ' actual start, start set, non-summary) Or (late actual finish, finish set,
            ' non-summary).
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Actual Finish", Test:="does not equal", Value:="NA", Operation:="And", ShowSummaryTasks:=False)
            ' The summary exclusion is repeated inside the second group. Without it, summary tasks
            ' with a late actual finish would match through the Or.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=SUMM_SHEET, Test:="equals", Value:="No", Operation:="And", ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            ' SelectSheet selects every row the filter left visible, so this collection holds only
            ' the matched tasks.
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                ' A Nothing collection leaves Count at the zero set above, so the check then
                ' passes.
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Restore the date format and reapply the All Tasks filter
            ProjectApp.OptionsViewEx(DateFormat:=projFmt)
            ' Restoring All Tasks after the count leaves the next check and the user's view with
            ' the unfiltered task list.
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts tasks at 100% complete that still carry a constraint date. Summary tasks are excluded
    ''' by a filter row, not only by ShowSummaryTasks.
    ''' </summary>
    Public Sub Check_OBTEREL_ConstraintCompl(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find completed non-summary tasks that have a constraint date defined.
            ' assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: Completed AND has Constraint Date
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="% Complete", Test:="equals", Value:="100", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' "NA" is how Project shows an unset date, so this row matches tasks with any
            ' constraint date.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Constraint Date", Test:="does not equal", Value:="NA", Operation:="And", ShowSummaryTasks:=False)
            ' "does not equal Yes" on the Summary field has the same effect as "equals No" in the
            ' other checks.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:=SUMM_SHEET, Test:="does not equal", Value:="Yes", Operation:="And", ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts summary tasks that carry a constraint date. This is the reverse of the completed-task
    ''' check, which excludes summaries.
    ''' </summary>
    Public Sub Check_OBTEREL_ConstraintSumm(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find summary tasks that have a constraint date defined.
            ' assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: Summary task AND has Constraint Date
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:=SUMM_SHEET, Test:="equals", Value:="Yes", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' ShowSummaryTasks:=False only hides parent rows of matches. Summary rows that meet
            ' Summary = Yes themselves remain visible and are counted.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Constraint Date", Test:="does not equal", Value:="NA", Operation:="And", ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts every task with Effort Driven set to Yes. No Summary row is added, so summary tasks
    ''' that meet the criterion are counted too.
    ''' </summary>
    Public Sub Check_OBTEREL_EffortDriven(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find effort driven tasks.
            ' assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: Effort Driven is Yes
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="Effort Driven", Test:="equals", Value:="Yes", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts tasks whose Resource Names text is not empty. Finished tasks are not excluded here.
    ''' </summary>
    Public Sub Check_OBTEREL_RscAssigned(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find tasks that have resources assigned and assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: Resource Names is not empty
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="Resource Names", Test:="does not equal", Value:="", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts tasks whose Total Slack text contains a ? marker. Contains is a text match on the
    ''' displayed value, not a numeric comparison.
    ''' </summary>
    Public Sub Check_OBTEREL_QDurs(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find tasks with questionable (estimated) durations and assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: editorial qualifier ? placeholder in Total Slack field
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="Total Slack", Test:="contains", Value:="?", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts every task whose Type is Fixed Units or Fixed Work, that is, anything other than
    ''' Fixed Duration.
    ''' </summary>
    Public Sub Check_OBTEREL_NonFixDurs(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find tasks whose type is not fixed duration and assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: Type is not Fixed Duration
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="Type", Test:="does not equal", Value:="Fixed Duration", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

    ''' <summary>
    ''' Counts unfinished tasks whose Predecessors, Successors or Total Slack text contains an e.
    ''' For example, a link written as 3FS+2ed contains e.
    ''' </summary>
    Public Sub Check_OBTEREL_ElapsedDurs(ByVal check As InspectCheckData)
        Try
            ' in ProjectApp.ActiveProject, find unfinished tasks that use elapsed durations or lags and assign a yes/no value to the Success field

            ' clear existing values and initialize count to 0 (zero)
            check.Count = 0

            ' optional filter creation: elapsed qualifier e in Predecessors, Successors or Total Slack, and not finished
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Create:=True, OverwriteExisting:=True,
                FieldName:="Predecessors", Test:="contains", Value:="e", ShowInMenu:=False, ShowSummaryTasks:=False)
            ' Each Or row widens the match within the first group. A task matches if any one of
            ' the three fields contains e.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Successors", Test:="contains", Value:="e", Operation:="Or", ShowSummaryTasks:=False)
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, FieldName:="", NewFieldName:="Total Slack", Test:="contains", Value:="e", Operation:="Or", ShowSummaryTasks:=False)
            ' Parenthesis starts a new group, so the And applies to the whole Or group. The result
            ' is (P or S or TS contains e) And Actual Finish is NA.
            ProjectApp.FilterEdit(Name:=FILTERNAME, TaskFilter:=True, Parenthesis:=True, FieldName:="", NewFieldName:="Actual Finish", Test:="equals", Value:="NA", Operation:="And", ShowSummaryTasks:=False)
            ' Apply the optional filter created above
            If Not SafeFilter(FILTERNAME) Then Return

            ' activate the Gantt sheet and get all tasks in the active selection
            ProjectApp.SelectSheet()
            Dim tsks As MSProject.Tasks = ProjectApp.ActiveSelection.Tasks

            ' store the result
            If tsks IsNot Nothing Then
                check.Count = tsks.Count
                InsertCurrentTag(check.Tag, tsks, Nothing)
            End If

            ' Bonus (alt) scoring: pass when no tasks are found
            check.AltCountScore = (check.Count = "0")

            ' Reapply the All Tasks filter
            SafeFilter("All Tasks")

        Catch ex As Exception
            Throw ex ' pass exception to the caller for handling
        End Try

    End Sub

End Class
End Namespace
