' Computes the Baseline Execution Index check and prepares prerequisites for the DECM checks. Both
' work by rebuilding one named Project filter, applying it, selecting the sheet and counting
' ActiveSelection.Tasks. Check_DCMA_BEI counts tasks baselined to finish by the status date and
' those of them already finished, stores the ratio in _savedRunData.BEI and fills the check's
' display fields; with exclusions on, it also tags and counts excluded tasks. DECMChecksPrep sets
' _decmDiv from the count of unfinished non-summary tasks and asks once for a prior file when a
' selected DECM check needs one, otherwise deselecting those checks.
#Region "Imports"

Imports System.IO
Imports System.Windows.Controls
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject


Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.Win32

#End Region
Namespace MVVM.Model
Partial Public Class InspectScheduleModel

    Public Sub Check_DCMA_BEI(ByVal check As InspectScheduleViewModel.InspectCheckData)

        ' Denominator and numerator counts of the index; goalPercent is the pass threshold in
        ' percent, so 95 means an index of at least 0.95.
        Dim onTimeDenom As Long = 0
        Dim onTimeNum As Long = 0
        Dim tasksList As Tasks = Nothing
        Dim beiIndex As Single = 0
        Dim goalPercent As Long = 95
        Dim exCount As Long

        Try
            Dim statusDate As Date = ProjectApp.ActiveProject.StatusDate

            'Denominator Check – Determine, count and list tasks with early, on time or late Baseline Finish before the Status Date.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT, , , False)
            ' Excluded tasks are filtered out here so they never enter the index; they are counted
            ' separately further down.
            If UseExclusions = True Then ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "does not contain", check.ExcludeCode, "And", , False)
            ' The fifth FilterEdit argument opens a new parenthesised group, so the "Or" row that
            ' follows combines with this row inside that group.
            ProjectApp.FilterEdit(FILTERNAME, True, , , True, , , "Baseline Finish", "equals", "NA", "And", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "is less than or equal to", ProjectApp.ActiveProject.StatusDate, "Or", , False)

            ' If the filter cannot be applied the method returns early, leaving the check and the
            ' saved run data unchanged.
            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()
            ' The filtered, selected rows become the task collection to count; a Nothing result
            ' leaves the count at zero.
            tasksList = ProjectApp.ActiveSelection.Tasks

            If tasksList IsNot Nothing Then
                onTimeDenom = tasksList.Count
            End If

            'Numerator Check – Of the tasks with early, on time or late Baseline Finish before the Status Date, determine, count and list the number with early, on time or late actual finishes before the Status Date.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT, "And", , False)
            If UseExclusions = True Then ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "does not contain", check.ExcludeCode, "And", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , True, , , "Baseline Finish", "equals", "NA", "And", , False)
            ' The numerator group adds a non-empty Actual Finish on or before the status date to
            ' the denominator criteria.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Actual Finish", "does not equal", "NA", "Or", , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Actual Finish", "is less than or equal to", ProjectApp.ActiveProject.StatusDate, "And", , False)
            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()
            tasksList = ProjectApp.ActiveSelection.Tasks

            If tasksList IsNot Nothing Then
                onTimeNum = tasksList.Count
            End If

            ' For example 48 finished out of 50 baselined gives 0.96; a zero denominator yields 0
            ' instead of a division error.
            If onTimeDenom <> 0 Then
                beiIndex = CSng(onTimeNum / onTimeDenom)
            Else
                beiIndex = 0
            End If

            ' The raw counts and the index are kept for the run record whether or not exclusions
            ' are on.
            _savedRunData.BEI.BaselineFinishes = onTimeDenom
            _savedRunData.BEI.ActualFinishes = onTimeNum
            _savedRunData.BEI.Index = beiIndex

            If UseExclusions Then

                'Exclusion Denominator Check – Of the tasks with early, on time or late Baseline Finish before the Status Date, tag and count the ones carrying the exclusion code.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT, , , False)
                ' Same criteria as the denominator, but now selecting tasks that do carry the
                ' exclusion code.
                If UseExclusions = True Then ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "contains", check.ExcludeCode, "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , , "Baseline Finish", "equals", "NA", "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "Is less than Or equal to", ProjectApp.ActiveProject.StatusDate, "Or", , False)
                If Not SafeFilter(FILTERNAME) Then Return
                ProjectApp.SelectSheet()
                tasksList = ProjectApp.ActiveSelection.Tasks

                If tasksList IsNot Nothing Then
                    ' Every excluded baselined task is tagged at once, and exCount starts from
                    ' their number.
                    InsertCurrentTag(EXCLUDE_TAG & check.Tag, tasksList, Nothing)
                    exCount = tasksList.Count
                End If

                'Exclusion Numerator Check – Of the excluded tasks with Baseline Finish before the Status Date, tag and count the ones with an actual finish that are not tagged yet.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "does not contain", DCMAXTOT, "And", , False)
                If UseExclusions = True Then ProjectApp.FilterEdit(FILTERNAME, True, , , , , , ExclusionsFieldName, "contains", check.ExcludeCode, "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , True, , , "Baseline Finish", "equals", "NA", "And", , False)
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Baseline Finish", "Is less than Or equal to", ProjectApp.ActiveProject.StatusDate, "Or", , False)
                ' This pass narrows the excluded tasks to those with an actual finish.
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , , "Actual Finish", "does not equal", "NA", "And", , False)
                If Not SafeFilter(FILTERNAME) Then Return
                ProjectApp.SelectSheet()
                tasksList = ProjectApp.ActiveSelection.Tasks

                If tasksList IsNot Nothing Then
                    ' Only tasks whose exclusion field lacks this check's tag are tagged and
                    ' counted, so a task already tagged by the pass above is not counted twice.
                    For Each t As MSProject.Task In tasksList
                        Dim exCodesCurr As String = t.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName))

                        If Not exCodesCurr.Contains(EXCLUDE_TAG & check.Tag) Then
                            InsertCurrentTag(EXCLUDE_TAG & check.Tag, Nothing, t)
                            exCount += 1
                        End If

                    Next

                End If

                ' Excluded is only updated when exclusions are in use.
                check.Excluded = exCount.ToString

            End If

            ' This check reports a ratio rather than a count, so Count and Denom get the fixed
            ' markers "-" and -1 and the index goes into Percent.
            check.Count = "-"
            check.Denom = -1
            check.Percent = CStr(Math.Round(beiIndex, 2))
            ' With goalPercent 95 the goal reads " >= 0.95", matching the rounded index shown in
            ' Percent.
            check.Goal = " >= " & CStr(goalPercent / 100)
            ' For example 0.96 gives 96 >= 95, so the check passes.
            check.Score = beiIndex * 100 >= goalPercent

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Must run before the DECM checks: it sets _decmDiv and decides whether prior-file checks can
    ''' run.
    ''' </summary>
    Private Sub DECMChecksPrep()

        Dim tasksList As Tasks = Nothing

        Try

            ViewModel.UpdateProgress(0, 1, "Gathering prerequisite data for DECM checks...")

            ' Selects unfinished tasks (empty Actual Finish) that are not summary rows.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , "Actual Finish", , "equals", "NA", , , False)
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , , SUMM_SHEET, "equals", "No", "And", , False)

            If Not SafeFilter(FILTERNAME) Then Return
            ProjectApp.SelectSheet()
            tasksList = ProjectApp.ActiveSelection.Tasks

            If tasksList IsNot Nothing Then
                ' When no selection is returned, _decmDiv falls back to 1 rather than 0.
                _decmDiv = tasksList.Count
            Else
                _decmDiv = 1
            End If

            For Each selCheck As InspectScheduleViewModel.InspectCheckData In Checks.Where(Function(ck) ck.Selected = True)
                If selCheck.GroupName.IndexOf("DECM") <> -1 Then
                    ' The code between the parentheses is taken from the check name, for example
                    ' "(X1)" gives "X1", and looked up in NEEDPRIORDECM; the user is only prompted
                    ' when no prior file is loaded yet.
                    If _imsPrior Is Nothing And InStr(NEEDPRIORDECM, Mid(selCheck.Name, InStr(selCheck.Name, "(") + 1, InStr(selCheck.Name, ")") - 2)) > 0 Then
                        _imsPrior = Message.GetProjectFileFromUser(ViewWindow, ProjectApp, "Select the Prior File to compare against.")
                        If _imsPrior IsNot Nothing Then
                            ' An empty PriorFileName records that the user gave no prior file.
                            _savedRunData.PriorFileName = _imsPrior.Name
                        Else
                            _savedRunData.PriorFileName = String.Empty
                        End If
                        ' Reactivates the current schedule so later filters act on it and not on
                        ' the prior file.
                        _imsCurr.Activate()
                        ' One prompt serves every check, so the loop stops at the first one
                        ' needing the prior file.
                        Exit For
                    End If
                End If
            Next

            ' Without a prior file, every DECM check that needs one is deselected, selected or
            ' not, so it is skipped later.
            If _imsPrior Is Nothing Then

                For Each check As InspectScheduleViewModel.InspectCheckData In Checks
                    If check.GroupName.IndexOf("DECM") > -1 Then
                        If InStr(NEEDPRIORDECM, Mid(check.Name, InStr(check.Name, "(") + 1, InStr(check.Name, ")") - 2)) > 0 Then
                            'dont run this check
                            check.Selected = False
                        End If
                    End If
                Next

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
End Namespace
