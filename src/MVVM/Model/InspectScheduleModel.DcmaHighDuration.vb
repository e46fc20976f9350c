' Scores a high-duration check against the active Microsoft Project schedule by rebuilding one
' named task filter in up to three passes and counting the tasks each pass leaves selected. The
' first pass gives the denominator, the second counts and tags tasks whose baseline duration
' exceeds the limit, and an optional third counts and tags such tasks that carry the check's
' exclusion code. All passes share the start cutoff computed from the status date, and results are
' written onto the passed check object.
Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

    ''' <summary>
    ''' If any SafeFilter call fails, the method exits early, leaving Excluded at zero and Count,
    ''' Percent and Score unchanged.
    ''' </summary>
    Public Sub Check_DCMA_HighDurs(ByVal check As InspectScheduleViewModel.InspectCheckData)
        Dim denominator As Double = 0
        ' goal is the highest passing percentage; goal2 is the baseline-duration limit, joined to
        ' the unit text from GetDurationDisplay(7).
        Dim goal As Long = 5
        Dim goal2 As Long = 44

        Dim startDate As Date
        Dim errEncountered As Boolean

        Dim tasks As Tasks = Nothing

        Dim lNumerator As Double = 0

        Try
            check.Excluded = 0

            startDate = ProjectApp.ActiveProject.StatusDate

            ' Project's DateAdd counts minutes on the project calendar, so the cutoff is the
            ' status date moved forward by working time rather than clock time.
            startDate = ProjectApp.DateAdd(startDate, MINSINHOUR * ProjectApp.ActiveProject.HoursPerDay * 60)

            ' get count of schedule activities 
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF)
            ' The first FilterEdit call creates or overwrites the filter, and each later call adds
            ' a criterion joined with "And".
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            End If

            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Start", "Is less than", startDate, "And")

            errEncountered = Not SafeFilter(FILTERNAME)
            If errEncountered Then Exit Sub

            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                denominator = tasks.Count
            End If

            ' get number of  High Durations 
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF)
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            End If
            ' Apart from the filter's opening criterion, this pass repeats the denominator's
            ' criteria and adds the duration test, so its tasks are a subset of the denominator.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Duration", "Is greater than", (goal2 & GetDurationDisplay(7)), "And")

            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Start", "Is less than", startDate, "And")

            errEncountered = Not SafeFilter(FILTERNAME)
            If errEncountered Then Exit Sub

            ProjectApp.SelectSheet()
            tasks = ProjectApp.ActiveSelection.Tasks
            If tasks IsNot Nothing Then
                lNumerator = tasks.Count
                ' Tagging happens only when a selection exists, so an empty result leaves the
                ' count at zero.
                InsertCurrentTag(check.Tag, tasks, Nothing)
            End If

            If UseExclusions Then
                ' number of tasks excluded by Client Accepted Durations
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXNAF)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                ' This pass also drops tasks whose EvtFieldName equals "PP", which the earlier
                ' passes do not test.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", EvtFieldName, "does not equal", "PP", "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Duration", "Is greater than", (goal2 & GetDurationDisplay(7)), "And")

                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Start", "Is less than", startDate, "And")

                errEncountered = Not SafeFilter(FILTERNAME)
                If errEncountered Then Exit Sub

                ProjectApp.SelectSheet()
                tasks = ProjectApp.ActiveSelection.Tasks
                If tasks IsNot Nothing Then
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tasks, Nothing)
                    check.Excluded = tasks.Count
                End If
            End If

            check.Count = lNumerator
            check.Denom = denominator
            ' For example, 3 high-duration tasks out of 60 give 5.0, which meets the goal; 4 out
            ' of 60 give 6.67, which fails.
            check.Percent = Math.Round(lNumerator / denominator * 100, 2)
            check.Goal = " <= " & goal
            check.Score = check.Percent <= goal
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
End Namespace
