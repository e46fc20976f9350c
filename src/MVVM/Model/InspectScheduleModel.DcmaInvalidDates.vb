' Scores a schedule check that finds tasks whose dates conflict with the project's status date.
' These are tasks with a planned Start or Finish before that date but no actual recorded, and
' tasks with an Actual Start or Actual Finish after it. The method rebuilds one named Project
' filter through successive FilterEdit calls, applies it through SafeFilter, selects the visible
' rows and tags them with the check's tag. When exclusions are on, it rebuilds the filter for
' excluded tasks that fail the same tests, tags them with EXCLUDE_TAG prefixed to the tag, and
' records their count. It then writes count, denominator, percentage, goal and pass flag onto the
' InspectCheckData.
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Office.Interop.MSProject.Task
Imports ScheduleAssistant.MVVM.Model.InspectScheduleModel
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.MVVM.ViewModel.InspectScheduleViewModel
Imports System.Linq.Expressions
Imports System.Windows.Controls
Imports System.Windows.Markup.XmlnsDictionary
Imports System.Xml.Linq

Namespace MVVM.Model

    Partial Public Class InspectScheduleModel



        ''' <summary>
        ''' Results go onto check rather than a return value; check.ExcludeCode, check.Tag and the
        ''' shared UseExclusions flag decide what is filtered and how rows are tagged.
        ''' </summary>
        Public Sub Check_DCMA_InvalidDates(check As InspectCheckData)

            ' Holds a task count, not a time span; it becomes check.Count and the numerator of the
            ' percentage.
            Dim duration As Double = 0
            Dim tasks As Tasks = Nothing
            ' Target count; the check passes only when the counted tasks equal this zero.
            Dim intend As Long = 0

            Try

                ' Set first so that, with exclusions on and no excluded task selected, Excluded
                ' reads 0.
                check.Excluded = 0

                ' All four date tests below compare against this status date.
                Dim datadate As Date = ProjectApp.ActiveProject.StatusDate


                '' Tag tasks whose start or finish dates are invalid relative to the status date
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT, , True)

                ' The call above recreates the filter, overwriting any earlier definition, and
                ' opens the first of four groups joined by Or. This first group catches tasks
                ' planned to start before the status date that have no Actual Start.
                If UseExclusions Then
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
                Else
                    ' Shows a dash instead of a count when exclusions are off.
                    check.Excluded = "-"
                End If


                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Start", "Is less than", datadate, "And")
                ' "NA" is how Project shows an unset actual date, so this keeps only tasks not yet
                ' started.
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Start", "equals", "NA", "And")

                ' Passing True for the parenthesis argument opens a new group joined with Or. Each
                ' group repeats the DCMAXTOT and exclusion tests because And conditions do not
                ' carry across groups.
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , True, , "", EmptyTextFieldName, "does not contain", DCMAXTOT, "Or")

                If UseExclusions Then
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
                End If

                ' Second group: planned Finish before the status date with no Actual Finish.
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Finish", "Is less than", datadate, "And")
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And")

                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , True, , "", EmptyTextFieldName, "does not contain", DCMAXTOT, "Or")

                If UseExclusions Then
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
                End If

                ' Third group: an Actual Start after the status date; the "does not equal NA" test
                ' requires that an actual is present.
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Start", "Is greater than", datadate, "And")
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Start", "does not equal", "NA", "And")

                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , True, , "", EmptyTextFieldName, "does not contain", DCMAXTOT, "Or")

                If UseExclusions Then
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
                End If

                ' Fourth group: an Actual Finish after the status date.
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Finish", "Is greater than", datadate, "And")
                ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Finish", "does not equal", "NA", "And")

                ' If SafeFilter returns False the method leaves without setting Count, Percent or
                ' Score, so the check keeps its earlier values.
                If Not SafeFilter(InspectScheduleModel.FILTERNAME) Then
                    Exit Sub
                End If

                ' Selecting the sheet makes ActiveSelection hold the rows the filter left visible.
                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    ' Since duration starts at 0, this is just the number of matched tasks.
                    duration = duration + tasks.Count
                    InsertCurrentTag(check.Tag, tasks, Nothing)
                End If

                ' Mark currently excluded tasks as included but with X-
                If UseExclusions Then
                    ' The same four groups are rebuilt with "contains" for the exclusion code, so
                    ' only tasks excluded from the check that still fail it are matched. They are
                    ' reported separately and do not add to duration.
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT, , True)

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")

                    ' filter previous dates
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Start", "Is less than", datadate, "And")
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Start", "equals", "NA", "And")

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , True, , "", EmptyTextFieldName, "does not contain", DCMAXTOT, "Or")

                    If UseExclusions Then
                        ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                    End If

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Finish", "Is less than", datadate, "And")
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And")

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , True, , "", EmptyTextFieldName, "does not contain", DCMAXTOT, "Or")

                    If UseExclusions Then
                        ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                    End If

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Start", "Is greater than", datadate, "And")
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Start", "does not equal", "NA", "And")

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , True, , "", EmptyTextFieldName, "does not contain", DCMAXTOT, "Or")

                    If UseExclusions Then
                        ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                    End If

                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Finish", "Is greater than", datadate, "And")
                    ProjectApp.FilterEdit(InspectScheduleModel.FILTERNAME, True, , , , , "", "Actual Finish", "does not equal", "NA", "And")

                    ' A failure here also skips the result fields, though tasks from the first
                    ' pass are already tagged.
                    If Not SafeFilter(InspectScheduleModel.FILTERNAME) Then
                        Exit Sub
                    End If

                    ProjectApp.SelectSheet()
                    tasks = ProjectApp.ActiveSelection.Tasks
                    If tasks IsNot Nothing Then
                        ' Prefixing EXCLUDE_TAG keeps these marks apart from those on counted
                        ' tasks.
                        InsertCurrentTag(EXCLUDE_TAG + check.Tag, tasks, Nothing)
                        check.Excluded = tasks.Count
                    End If
                End If

                check.Count = duration
                check.Denom = _dcmaDivTOT
                ' Example: 3 matched tasks with _dcmaDivTOT of 150 give 3 / 150 * 100 = 2.00
                ' percent.
                check.Percent = Math.Round(duration / _dcmaDivTOT * 100, 2)
                check.Goal = "  = " & intend
                ' The second = is a comparison, so Score is True only when no task is counted.
                check.Score = duration = intend

            Catch ex As Exception
                ' Any failure from the Project calls reaches the caller; fields already written on
                ' check stay as set.
                Throw ex
            End Try

        End Sub

    End Class

End Namespace
