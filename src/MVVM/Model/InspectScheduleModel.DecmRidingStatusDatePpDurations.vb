' Runs two DECM schedule checks in Microsoft Project and fills the supplied InspectCheckData with
' count, exclusions, denominator, percent, goal and pass/fail. Each query works the same way:
' rebuild the named filter FILTERNAME through FilterEdit, apply it with SafeFilter, select the
' sheet and read ActiveSelection.Tasks. The active project and the filter therefore change at
' every step. The riding-status-date check switches between the current and prior schedules,
' matches tasks by UniqueID, tags the matches in the current schedule and appends rows to
' _savedRunData.RidingStatusList. The proposal-phase check runs on whichever project is active,
' and two helpers convert between working days and minutes.
Imports System.Diagnostics.Eventing.Reader
Imports System.Linq.Expressions
Imports System.Security.Policy
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Win32
Imports OPDECActCom64
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel
Imports MSO = Microsoft.Office.Core


Namespace MVVM.Model
Partial Class InspectScheduleModel


#Region "Check Functions"

    ''' <summary>
    ''' Counts non-summary tasks whose forecast is riding the status date in both schedules. In the
    ''' start pass, a task's unstarted Start sits within three working days after the status date in
    ''' both the current and prior schedules. In the finish pass, a task was started by the prior
    ''' status date, is still unfinished now, and its remaining duration moved by two days or less.
    ''' </summary>
    Public Sub Check_DECM_RideSD(check As InspectScheduleViewModel.InspectCheckData)
        'COULD BE ACTUAL - NOT ACTUAL
        'need to be careful with this - it weights longer tasks more - so not a good denominator

        Dim sgStatusDateCurrent As Date
        Dim sgStatusDatePrior As Date

        Dim lngCount As Long = 0
        Dim lngExclusions As Long = 0
        Dim tskRidingStatusNows As Tasks = Nothing
        Dim tskRidingStatusPriorStartCL As Tasks = Nothing

        Dim tskMatch As Task = Nothing
        ' The limit is a percentage: the check passes when at most 1 percent of the denominator is
        ' flagged.
        Dim sngScoreLim As Long = 1
        Dim lngResults As Integer()
        Dim lngIndex As Long = 0

        Try
            ' Placeholders are set first, so any early Exit Sub below leaves "-" values and a
            ' failing score.
            check.Count = "-"
            check.Excluded = "-"
            check.Percent = "-"
            check.Score = False

            ' With no prior schedule the check is skipped silently; only a missing status date
            ' raises a warning.
            If _imsPrior Is Nothing Then
                Exit Sub
            End If

            If Not IsDate(_imsCurr.StatusDate) Or Not IsDate(_imsPrior.StatusDate) Then
                Message.ShowMessage(New ShowMessageBoxArgs("The Prior schedule provided did Not have a Status Date. Both schedules must have a Status Date for the 'Forecast Dates Riding the Status Date'check to run. This check will be skipped.", _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            sgStatusDateCurrent = _imsCurr.StatusDate
            sgStatusDatePrior = _imsPrior.StatusDate

            'START RIDING SATUS DATE--------------------------------

            '=====================================================================
            'Tasks with Forecast Start riding the current status date
            '=====================================================================
            _imsCurr.Activate()
            ' Create and overwrite are passed only on this first call, so it starts a fresh
            ' filter. The later calls append criteria rows joined by "And".
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,, , "Actual Start",, "equals", "NA", "And")
            'Or it could be IsNA (not completed, not started))
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Start", "is greater than", CStr(sgStatusDateCurrent), "And")

            ' The window's end is HoursPerDay × MINSINHOUR × 3, added to the status date by
            ' Project's DateAdd as working time.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Start", "is less than", CStr(ProjectApp.DateAdd(sgStatusDateCurrent, ProjectApp.ActiveProject.HoursPerDay * MINSINHOUR * 3)), "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And")

            If SafeFilter(FILTERNAME) = False Then
                Exit Sub
            End If
            ProjectApp.SelectSheet()
            tskRidingStatusNows = ProjectApp.ActiveSelection.Tasks

            'test DECM - Summary tasks do not have a date - so can never meet this condition - 
            'but must be removed from the DENOMINATOR as well
            '-------------------------------------------------------------

            If Not tskRidingStatusNows Is Nothing Then

                '-----------
                'This is an array of integer to hold the UIDs of those tasks with the Start acutal NA on Current
                ReDim lngResults(tskRidingStatusNows.Count - 1)
                ' Only the current schedule's UniqueIDs are kept, so the prior schedule's tasks
                ' can be matched by UID after the other project is activated.
                lngIndex = 0
                For Each tskMatch In tskRidingStatusNows
                    lngResults(lngIndex) = tskMatch.UniqueID
                    lngIndex = lngIndex + 1
                Next tskMatch


                ' The same window is rebuilt around the prior status date, so a task counts only
                ' if it rode the status date in both periods.
                _imsPrior.Activate()
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,, , "Actual Start",, "equals", "NA", "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Start", "is greater than", CStr(sgStatusDatePrior), "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Start", "is less than", CStr(ProjectApp.DateAdd(sgStatusDatePrior, ProjectApp.ActiveProject.HoursPerDay * MINSINHOUR * 3)), "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And")

                If SafeFilter(FILTERNAME) = False Then
                    Exit Sub
                End If

                ProjectApp.SelectSheet()
                tskRidingStatusPriorStartCL = ProjectApp.ActiveSelection.Tasks

                If Not tskRidingStatusPriorStartCL Is Nothing Then
                    For Each tskMatch In tskRidingStatusPriorStartCL
                        ' Array.IndexOf returns -1 when the UID is absent and LBound of this
                        ' zero-based array is 0, so the test means "this UID is also in the
                        ' current list".
                        If Array.IndexOf(lngResults, tskMatch.UniqueID) <> LBound(lngResults) - 1 Then
                            If Not UseExclusions OrElse (UseExclusions And InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName)), check.ExcludeCode) = 0) Then
                                lngCount = lngCount + 1
                                ' The tag and the exported forecast come from the current
                                ' schedule's task with the same UniqueID. The prior task supplies
                                ' only the prior forecast and remaining duration.
                                InsertCurrentTag(check.Tag, Nothing, _imsCurr.Tasks.UniqueID(tskMatch.UniqueID))
                                _savedRunData.RidingStatusList.Add(New RidingStatusExportData With {.ID = tskMatch.ID, .UID = tskMatch.UniqueID, .IssueType = "Start", .CurrentForecast = _imsCurr.Tasks.UniqueID(tskMatch.UniqueID).Start,
                                                                                                    .CurrentRemDur = Common.FormatDuration(_imsCurr.Tasks.UniqueID(tskMatch.UniqueID).RemainingDuration, _imsCurr),
                                                                                                    .PriorForecast = tskMatch.Start, .PriorRemDur = Common.FormatDuration(tskMatch.RemainingDuration, _imsPrior)})
                            Else
                                ' Tasks carrying the exclude code are tallied separately and never
                                ' added to the count.
                                If UseExclusions AndAlso InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName)), check.ExcludeCode) > 0 Then
                                    lngExclusions = lngExclusions + 1
                                End If
                            End If
                        End If
                    Next tskMatch
                End If
            End If
            '=====================================================================
            '=====================================================================
            'Tasks with Forecast Finish riding the current status date
            '=====================================================================
            _imsCurr.Activate()
            ' The finish pass rebuilds the filter on the current schedule: unfinished tasks with
            ' an actual start on or before the prior status date.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,, , "Actual Finish",, "equals", "NA", "And")
            'Or it could be IsNA (not completed, not started))
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "is less than or equal to", sgStatusDatePrior, "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Start", "does not equal", "NA", "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And")
            If SafeFilter(FILTERNAME) = False Then
                Exit Sub
            End If

            ProjectApp.SelectSheet()
            tskRidingStatusNows = ProjectApp.ActiveSelection.Tasks

            '-----------
            'This is an array of integer to hold the UIDs of those tasks with the Actual Start acutal NA on Current
            If Not tskRidingStatusNows Is Nothing Then
                ' lngResults is rebuilt here. If this selection is Nothing, the prior-schedule
                ' pass below is skipped.
                ReDim lngResults(tskRidingStatusNows.Count - 1)
                lngIndex = 0
                For Each tskMatch In tskRidingStatusNows
                    lngResults(lngIndex) = tskMatch.UniqueID
                    lngIndex = lngIndex + 1
                Next tskMatch

                ' On the prior schedule, any started non-summary task is a candidate; the UID
                ' match narrows it to the current list.
                _imsPrior.Activate()
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,, , "Actual Start",, "does not equal", "NA", "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", SUMM_SHEET, "equals", "No", "And")
                If SafeFilter(FILTERNAME) = False Then
                    Exit Sub
                End If
                ProjectApp.SelectSheet()
                tskRidingStatusPriorStartCL = ProjectApp.ActiveSelection.Tasks

                If Not tskRidingStatusPriorStartCL Is Nothing Then
                    For Each tskMatch In tskRidingStatusPriorStartCL
                        If Array.IndexOf(lngResults, tskMatch.UniqueID) <> LBound(lngResults) - 1 Then
                            ' Remaining durations are in minutes and converted with MinsToDays.
                            ' For example, at 8 hours per day, prior 4800 and current 4320 differ
                            ' by 480 minutes, which is 1 day, so the task counts.
                            If MinsToDays(Math.Abs(tskMatch.RemainingDuration - _imsCurr.Tasks.UniqueID(tskMatch.UniqueID).RemainingDuration), ProjectApp.ActiveProject.HoursPerDay) <= 2 Then
                                ' A task whose EmptyTextFieldName field in the prior schedule
                                ' already contains check.Tag is neither counted nor excluded.
                                If (Not UseExclusions OrElse (UseExclusions AndAlso InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName)), check.ExcludeCode) = 0)) And InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(EmptyTextFieldName)), check.Tag) = 0 Then
                                    lngCount = lngCount + 1
                                    InsertCurrentTag(check.Tag, Nothing, _imsCurr.Tasks.UniqueID(tskMatch.UniqueID))
                                    _savedRunData.RidingStatusList.Add(New RidingStatusExportData With {.ID = tskMatch.ID, .UID = tskMatch.UniqueID, .IssueType = "Finish", .CurrentForecast = _imsCurr.Tasks.UniqueID(tskMatch.UniqueID).Finish,
                                                                   .CurrentRemDur = Common.FormatDuration(_imsCurr.Tasks.UniqueID(tskMatch.UniqueID).RemainingDuration, _imsCurr), .PriorForecast = tskMatch.Finish, .PriorRemDur = Common.FormatDuration(tskMatch.RemainingDuration, _imsPrior)})
                                Else
                                    ' Exclusions are counted here only for tasks that passed the
                                    ' two-day test, lack the tag, and carry the exclude code.
                                    If (UseExclusions AndAlso InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(ExclusionsFieldName)), check.ExcludeCode) > 0) And InStr(tskMatch.GetField(ProjectApp.FieldNameToFieldConstant(EmptyTextFieldName)), check.Tag) = 0 Then
                                        lngExclusions = lngExclusions + 1
                                    End If
                                End If
                            End If
                        End If
                    Next tskMatch
                End If
            End If
            '=====================================================================

            _imsCurr.Activate()

            check.Count = CStr(lngCount)
            ' The percentage uses the class-level _decmDiv as the denominator, not the number of
            ' tasks examined.
            check.Denom = _decmDiv
            check.Excluded = CStr(lngExclusions)
            ' For example, 3 flagged tasks with _decmDiv of 400 give 0.75, which is within the 1
            ' percent goal.
            check.Percent = CStr(Math.Round(lngCount / _decmDiv * 100, 2))
            check.Goal = " <= " & sngScoreLim
            check.Score = CDbl(check.Percent) <= sngScoreLim

        Catch exc As Exception
            Throw exc
        End Try
    End Sub

    ''' <summary>
    ''' Measures what share of tasks whose EvtFieldName field equals "PP" have a baseline duration
    ''' of "1" or less, and tags them. The check passes when that share is 10 percent or lower.
    ''' </summary>
    Public Sub Check_DECM_ZeroDurPP(check As InspectScheduleViewModel.InspectCheckData)

        ' 2.3. Zero Duration Proposal Phase Milestones
        ' PASS The Proposal Phase Milestones listed are to have a zero duration. This means that that PP milestones are NOT passed thru the normal duration computations.

        Dim tskMatch As Tasks = Nothing

        Dim sngPropMileZeroDur As Double = 0
        Dim sngPropMileZeroDurDenom As Double = 0
        Dim sngScoreLim As Long = 10
        Try
            ' Excluded tasks are dropped from the base filter itself, so they affect neither the
            ' denominator nor the count.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True,, , EvtFieldName,, "equals", "PP", "And") 'set up a filter on the PP Milestones and the Baseline Duration is NA - or zero during the SAFE phase (1 in this case)
            If UseExclusions Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "does not contain", check.ExcludeCode, "And")
            Else
                check.Excluded = "-"
            End If

            If SafeFilter(FILTERNAME) = False Then
                Exit Sub
            End If
            ProjectApp.SelectSheet()
            tskMatch = ProjectApp.ActiveSelection.Tasks

            ' An empty selection sets the denominator to 1, which avoids division by zero and
            ' yields 0 percent.
            If Not tskMatch Is Nothing Then sngPropMileZeroDurDenom = tskMatch.Count Else sngPropMileZeroDurDenom = 1

            ' Appending this row narrows the existing PP filter rather than replacing it, so the
            ' count is always a subset of the denominator.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Duration", "is less than or equal to", "1", "And")
            If SafeFilter(FILTERNAME) = False Then
                Exit Sub
            End If
            ProjectApp.SelectSheet()
            tskMatch = ProjectApp.ActiveSelection.Tasks

            If Not tskMatch Is Nothing Then
                sngPropMileZeroDur = tskMatch.Count
                InsertCurrentTag(check.Tag, tskMatch, Nothing)
            End If

            'Now compute the excluded
            If UseExclusions Then
                ' The excluded tally uses its own fresh filter and matches a baseline duration
                ' equal to "0", not "1" or less as in the count.
                ProjectApp.FilterEdit(FILTERNAME, True, True, True,, , EvtFieldName,, "equals", "PP", "And") 'set up a filter on the PP Milestones and the Baseline Duration is NA - or zero during the SAFE phase
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", ExclusionsFieldName, "contains", check.ExcludeCode, "And")
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Duration", "equals", "0", "And")
                If SafeFilter(FILTERNAME) = False Then
                    Exit Sub
                End If
                ProjectApp.SelectSheet()
                tskMatch = ProjectApp.ActiveSelection.Tasks
                If Not tskMatch Is Nothing Then check.Excluded = tskMatch.Count
            End If

            check.Count = CStr(sngPropMileZeroDur)
            check.Denom = sngPropMileZeroDurDenom
            ' For example, 2 matches out of 20 PP tasks give 10, which passes; 3 would give 15,
            ' which fails.
            check.Percent = CStr(Math.Round(sngPropMileZeroDur / sngPropMileZeroDurDenom * 100, 2))
            check.Goal = " <= " & sngScoreLim
            check.Score = CDbl(check.Percent) <= sngScoreLim 'worse or equal

        Catch exc As Exception
            Throw exc
        End Try
    End Sub

#End Region

#Region "Support Functions"
    Private Sub OpenSubformDisplay()
    End Sub

    ''' <summary>
    ''' Converts working days to minutes using the project's hours per day; for example, 2 days at 8
    ''' hours gives 960.
    ''' </summary>
    Private Function DaystoMins(ByVal sgDays As Single, ByVal sgHoursInDay As Single) As Single
        DaystoMins = sgDays * sgHoursInDay * 60
    End Function
    ''' <summary>
    ''' Inverse of DaystoMins: 960 minutes at 8 hours per day gives 2 days. The zero-check-free
    ''' division assumes a nonzero hours-per-day value.
    ''' </summary>
    Private Function MinsToDays(ByVal sgMinutes As Single, ByVal sgHoursInDay As Single) As Single
        MinsToDays = sgMinutes / (60 * sgHoursInDay)
    End Function
#End Region

End Class
End Namespace
