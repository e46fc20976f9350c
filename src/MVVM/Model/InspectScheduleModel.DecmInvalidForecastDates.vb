Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports System.Globalization.CultureInfo

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

#Region "Members"

#End Region

#Region "Check DECM InvalSF"

    Public Sub Check_DECM_InvalSF(ByVal check As MVVM.ViewModel.InspectScheduleViewModel.InspectCheckData)
        'method implements DECM Inspection of...
        'Contract Schedule
        'V1 p.72 for MSP 2003=>NDS 3.3.16.6.2.1
        'SNAP 'Score_Schedule_PM3.2.3_Invalid_Higher_Tier_Version'
        '*time-phased activities that are forecast and actually start on a date earlier than the status date, and should have
        'actuals starting on those dates.  (this rule does not apply to LOE activities)
        'time-phased activities that are forecast and actually finish on a date earlier than the status date, and should have
        'actuals finishing on those dates.
        Dim currDate As Date
        Dim ts As Tasks = Nothing
        'number of activities that should have actual start and/or finish - tasks with Summary=No, or is not LOE, are past their start or finish date(StatusDate)
        Dim intCkCount As Double = 0

        Try
            Dim DECM_inspect_div As Long


            currDate = ProjectApp.ActiveProject.StatusDate

            check.Excluded = 0
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", "And", , False)
            If UseExclusions = True Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName,
                    "does not contain", check.ExcludeCode, "And", , False)
            Else
                ' A dash marks the excluded count as not applicable rather than zero.
                check.Excluded = "-"
            End If

            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Start",
                    "Is less than", currDate, "And", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start",
                   "equals", "NA", "And", , False)
            'summary = no
            ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", SUMM_SHEET,
                  "equals", "No", "Or", , False)
            ' The exclusion test must be repeated here because the Or group does not carry over
            ' the rows of the first group.
            If UseExclusions = True Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName,
                    "does not contain", check.ExcludeCode, "And", , False)
            End If
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Finish",
                   "Is less than", currDate, "And", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish",
                  "equals", "NA", "And", , False)
            ' When the filter cannot be applied, Count, Percent and Score are left untouched.
            If SafeFilter(FILTERNAME) = False Then Return
            ProjectApp.SelectSheet()
            ts = ProjectApp.ActiveSelection.Tasks
            ' With no rows shown the selection can be Nothing, and the count stays zero.
            If Not ts Is Nothing Then
                intCkCount = ts.Count
                InsertCurrentTag(check.Tag, ts, Nothing)
            End If
            ' This second pass overwrites the same named filter to count only the tasks that carry
            ' the exclusion code, and these are not tagged.
            If UseExclusions = True Then
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , SUMM_SHEET, , "equals", "No", "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName,
                    "contains", check.ExcludeCode, "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Start",
                    "Is less than", currDate, "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start",
                       "equals", "NA", "And", , False)
                'summary = no
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , "", SUMM_SHEET,
                      "equals", "No", "Or", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName,
                    "contains", check.ExcludeCode, "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Finish",
                       "Is less than", currDate, "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish",
                      "equals", "NA", "And", , False)
                If SafeFilter(FILTERNAME) = False Then Return
                ProjectApp.SelectSheet()
                ts = ProjectApp.ActiveSelection.Tasks
                If Not ts Is Nothing Then
                    check.Excluded = ts.Count
                End If
            End If

            check.Count = intCkCount

            check.Denom = _decmDiv
            ' Rounded to two places, for example 5 flagged tasks out of 200 gives 2.5.
            check.Percent = Math.Round(intCkCount / _decmDiv * 100, 2)
            check.Goal = " " & " = " & DECM_inspect_div
            ' This compares rather than assigns, so the check passes only when the count equals
            ' the goal value shown in Goal.
            check.Score = check.Count = DECM_inspect_div

        Catch ex As Exception
            Throw ex
        End Try


    End Sub

#End Region

End Class
End Namespace
