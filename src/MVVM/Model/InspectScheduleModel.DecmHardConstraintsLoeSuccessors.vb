#Region "Imports"

Imports System.Threading
Imports System.Windows
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.ViewModel


Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel

#End Region

Namespace MVVM.Model
Partial Public Class InspectScheduleModel



    ''' <summary>
    ''' Ten approved consraint types
    ''' </summary>
    Public Sub Check_DECM_HardConst(check As InspectCheckData)

        ' Counts unfinished, non-summary tasks that have one of four hard constraint types. The
        ' percent is taken against _decmDiv, not against a count from this filter.
        Dim resTasks As MSProject.Tasks = Nothing

        Dim countTasks As Double = 0.0

        Dim goal As Long = 0

        Try
            ' Reset so that an excluded count from an earlier call is not kept.
            check.Excluded = 0  ' count of excluded tasks

            '★ DENOM Tasks: must set filter for every count.
            '  Filter denom tasks.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, "Actual Finish", , "equals", "NA")
            ' The call above creates the filter and overwrites any existing one. Each later call
            ' adds a criterion joined by And or Or.
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", SUMM_SHEET, "equals", "No", "And")

            '                      exclusion field, (criterion test, value, And/Or)
            ' value is codefield in Exclusion dictionary.
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And") ' for denominator.
            Else
                ' A dash is shown in place of a count when exclusions are off.
                check.Excluded = "-" ' Do not insert count of excluded tasks
            End If

            '★ NUMER: Filter numer tasks.
            ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", "Constraint Type", "equals", "Start No Later Than", "And")
            ' The line above opens a bracketed group (the fifth argument is True). The four types
            ' are joined by Or inside the group, and the group is joined by And to the earlier
            ' criteria.
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Constraint Type", "equals", "Finish No Later Than", "Or")
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Constraint Type", "equals", "Must Start On", "Or")
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Constraint Type", "equals", "Must Finish On", "Or")
            ' On failure the check returns with Count, Percent and Score left unset.
            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ' ★ NUMER: Select, count. Insert heading, tags. 
            '   NOTE: Leave filter settings, in case of later use.
            ProjectApp.SelectSheet()
            resTasks = ProjectApp.ActiveSelection.Tasks
            If resTasks IsNot Nothing Then
                ' Selecting the whole filtered sheet gives every matching task. With no selection,
                ' countTasks stays 0.
                countTasks = resTasks.Count
                Me.InsertCurrentTag(check.Tag, resTasks, Nothing)
            End If

            ' ★ EXCLUSIONS: (If used)
            '   Filter explicit (NOT: contains) exclusions (numer/denom): could be good task data with bad/old/inconsistent field usage
            '   Insert X- tags on excluded tasks. Add X-count of them to X-y above. Don't count excluded tasks as part of y or %
            If UseExclusions Then

                ' Exclude Denom tasks
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, "Actual Finish", , "equals", "NA")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", SUMM_SHEET, "equals", "No", "And")
                ' This is "contains" where the first pass used "does not contain", so it picks
                ' exactly the tasks the first count left out.
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And") '(code is field name)

                ' Exclude numerators.
                ProjectApp.FilterEdit(FILTERNAME, True,,, True,, "", "Constraint Type", "equals", "Start No Later Than", "And")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Constraint Type", "equals", "Finish No Later Than", "Or")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Constraint Type", "equals", "Must Start On", "Or")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Constraint Type", "equals", "Must Finish On", "Or")
                If Not SafeFilter(FILTERNAME) Then
                    Exit Sub
                End If

                ' Select, count, insert tags
                ProjectApp.SelectSheet()
                resTasks = ProjectApp.ActiveSelection.Tasks
                If resTasks IsNot Nothing Then
                    Me.InsertCurrentTag(Model.InspectScheduleModel.EXCLUDE_TAG & check.Tag, resTasks, Nothing)
                    check.Excluded = resTasks.Count
                End If
            End If


            check.Count = countTasks
            check.Denom = _decmDiv
            ' This is Double division, so a zero _decmDiv gives Infinity or NaN rather than an
            ' exception.
            check.Percent = Math.Round(countTasks / _decmDiv * 100, 2)
            check.Goal = "  = " & goal  ' set project option 
            ' With goal fixed at 0, the check passes only when no tasks are counted.
            check.Score = (countTasks = goal)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Numerator: unfinished LOE tasks, not excluded, with at least one successor that is not LOE.
    ''' Denominator: all unfinished, non-excluded LOE tasks.
    ''' </summary>
    Public Sub Check_DECM_LOESucc(check As InspectCheckData)

        Dim countTasks As Double = 0.0
        Dim denomTasks As Double = 0.0

        Dim opTasks As MSProject.Tasks = Nothing
        Dim succTasks As MSProject.Tasks = Nothing
        Dim nextTask As MSProject.Task = Nothing
        Dim excludedCount As Double = 0.0
        Dim goal As Long = 0


        Try
            check.Excluded = 0  ' count of excluded tasks

            ' Denom: LOE tasks
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, EvtFieldName, , "equals", "LOE")
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Actual Finish", "equals", "NA", "And")
            ' Incremental filtering upward is faster

            '                      exclusion field, (criterion test, value, And/Or)
            ' value is codefield in Exclusion dictionary.
            If UseExclusions Then       ' for denominator
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            Else
                check.Excluded = "-" ' Do not insert count of excluded tasks
            End If
            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ProjectApp.SelectSheet()
            opTasks = ProjectApp.ActiveSelection.Tasks

            If opTasks IsNot Nothing Then
                ' The denominator is taken before the successor criterion is added. The numerator
                ' filter is therefore a subset of this one.
                denomTasks = opTasks.Count
            Else
                denomTasks = 1  'avoid DIV0  #SHOULD NEVER HAPPEN
            End If

            ' Numerator: Must have successor
            ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Successors", "does not equal", "", "And")
            If Not SafeFilter(FILTERNAME) Then
                Exit Sub
            End If

            ProjectApp.SelectSheet()  ' Contains both Denominator and Numerator
            opTasks = ProjectApp.ActiveSelection.Tasks

            If opTasks IsNot Nothing Then
                For Each nextTask In opTasks
                    succTasks = nextTask.SuccessorTasks
                    If succTasks IsNot Nothing Then
                        For Each successor As MSProject.Task In succTasks
                            ' Exit For counts each LOE task once. For example, an LOE task with
                            ' two non-LOE successors and one LOE successor adds 1.
                            If successor.GetField(ProjectApp.FieldNameToFieldConstant(EvtFieldName)) <> "LOE" Then
                                countTasks += 1
                                InsertCurrentTag(check.Tag, Nothing, nextTask)
                                Exit For
                            End If
                        Next successor
                    End If
                Next
            End If

            If UseExclusions Then
                ' Exclusions or not, handle numerator and denominator in one filtered tree

                ProjectApp.FilterEdit(FILTERNAME, True, True, True,,, EvtFieldName, , "equals", "LOE")
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Actual Finish", "equals", "NA", "And")
                ' "contains" selects the LOE tasks that the denominator filter left out.
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", ExclusionsFieldName, "contains", check.ExcludeCode, "And") '(code is field name)

                'Keep track of excluded counts per check.
                ' foreach denominator task
                ' this doesn't really need to be able to handle numerator tasks.

                ' Denom: excluded tasks
                ' Where X- tag and no successor or successor not LOE.
                ' This could be done in one filter by opt.DecmSuccExceptLOE and embedding .DECM_NoSucc but ugly and unnecessary. If
                ' .DECM_NoSucc count > 0 then add like .DECM_LOESucc)

                ' Add counts of tasks numerator excludes for denominator
                ' For each task with successor:
                ProjectApp.FilterEdit(FILTERNAME, True,,,,, "", "Successors", "does not equal", "", "And")
                If Not SafeFilter(FILTERNAME) Then
                    Exit Sub
                End If
                ProjectApp.SelectSheet()  ' Contains both Denominator and Numerator
                opTasks = ProjectApp.ActiveSelection.Tasks

                If opTasks IsNot Nothing Then
                    For Each nextTask In opTasks
                        succTasks = nextTask.SuccessorTasks
                        If succTasks IsNot Nothing Then
                            For Each successor As MSProject.Task In succTasks
                                If successor.GetField(ProjectApp.FieldNameToFieldConstant(EvtFieldName)) <> "LOE" Then
                                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, Nothing, nextTask)
                                    excludedCount += 1
                                    Exit For
                                End If
                            Next successor
                        End If
                    Next
                End If
                ' This counts only excluded LOE tasks that would have met the numerator rule, not
                ' every excluded LOE task.
                check.Excluded = excludedCount

            End If


            check.Count = countTasks
            check.Denom = denomTasks
            ' For example, 3 counted out of 12 LOE tasks gives 25.
            check.Percent = Math.Round(countTasks / denomTasks * 100, 2)
            check.Goal = "  = " & goal  ' set project option 
            check.Score = (countTasks = goal)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
End Namespace
