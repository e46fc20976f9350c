' Snapshots milestone constraints and deadlines, clears them so checks can run, then writes them
' back by task ID. It also tags tasks by appending comma-wrapped keys to a text custom field and
' filters the view on those keys. PrepareProjForAuto saves the calculation mode, date format and
' current filter into shared fields before changing them, and RestoreProjAuto reads those same
' fields back, so the two must be called as a pair in that order. Small helpers cover unit names,
' duplicate checks, column letters and unique-ID lookup.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Imports ScheduleAssistant.MVVM.ViewModel.SettingsViewModel
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.Core.SmartTable
Imports System.IO

Namespace MVVM.Model
Partial Public Class InspectScheduleModel

#Region "Variables"

#End Region


#Region "Settings Safety"

    ''' <summary>
    ''' Grows the array by one slot per non-null task; lCount starts at -1 so the first task lands
    ''' at index 0, and three tasks leave lCount at 2 with a three-element array. Date fields are
    ''' copied only when IsDate holds, otherwise they keep their default. Returns Nothing for an
    ''' empty task set or on any exception, so callers must check before handing the result to
    ''' ResetMilestones.
    ''' </summary>
    Private Function StoreMilestones(oFilteredTasks As MSProject.Tasks)

        Dim aMilestones() As Milestone = Nothing

        Try
            Dim lCount As Int64
            Dim oTask As MSProject.Task

            lCount = -1

            For Each oTask In oFilteredTasks
                If Not oTask Is Nothing Then
                    lCount = lCount + 1
                    ReDim Preserve aMilestones(lCount)

                    aMilestones(lCount).ID = oTask.ID

                    If IsDate(oTask.ConstraintDate) Then aMilestones(lCount).ConstDate = oTask.ConstraintDate

                    If IsNumeric(oTask.ConstraintType) Then aMilestones(lCount).ConstType = CInt(oTask.ConstraintType)

                    If IsDate(oTask.Deadline) Then aMilestones(lCount).Deadline = oTask.Deadline

                End If
            Next

            If lCount >= 0 Then
                Return aMilestones
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Discards each task's constraint by setting it to As Soon As Possible and clears the deadline
    ''' by writing "NA", so StoreMilestones must capture the values first or they are lost.
    ''' </summary>
    Private Sub ReleaseMilestones(oFilteredTasks As MSProject.Tasks)

        Try
            Dim oTask As MSProject.Task

            For Each oTask In oFilteredTasks
                If Not oTask Is Nothing Then
                    oTask.ConstraintType = MSProject.PjConstraint.pjASAP
                    oTask.Deadline = "NA"
                End If
            Next

        Catch ex As Exception
            Call ShowMessage(New ShowMessageBoxArgs("The process failed to release the milestones in your project. Please close the file without saving and contact OBTEREL for assistance.", _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the saved values back through ActiveProject.Tasks(ID), so task IDs must not have
    ''' changed since StoreMilestones ran. The constraint type is written before the constraint
    ''' date. Any failure, including a Nothing array reaching LBound, ends in the warning message
    ''' rather than an exception.
    ''' </summary>
    Private Sub ResetMilestones(oMilestones() As Milestone)

        Try
            Dim lCount As Long
            For lCount = LBound(oMilestones) To UBound(oMilestones)
                If IsNumeric(oMilestones(lCount).ConstType) Then ProjectApp.ActiveProject.Tasks(oMilestones(lCount).ID).ConstraintType = oMilestones(lCount).ConstType
                If IsDate(oMilestones(lCount).ConstDate) Then ProjectApp.ActiveProject.Tasks(oMilestones(lCount).ID).ConstraintDate = oMilestones(lCount).ConstDate
                If IsDate(oMilestones(lCount).Deadline) Then ProjectApp.ActiveProject.Tasks(oMilestones(lCount).ID).Deadline = oMilestones(lCount).Deadline
            Next
        Catch ex As Exception
            Call ShowMessage(New ShowMessageBoxArgs("The milestone field and constraints were not restored properly after performing the check. Please close the file without saving and contact OBTEREL.", _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
        End Try

    End Sub

#End Region

#Region "Custom Field Tag Functions"
    ''' <summary>
    ''' Makes two CustomFieldPropertiesEx calls on the tag field and retries both as a unit. Only
    ''' the two listed COM HRESULTs are retried, and any other error propagates at once.
    ''' </summary>
    Private Sub RemoveCurrentTags()
        Try
            Dim maxRetries As Integer = 5
            Dim retryDelay As Integer = 250
            Dim attempts As Integer = 0

            ' Delays run 250, 500, 1000, 1000 and 1000 ms. The sixth failure exceeds maxRetries
            ' and rethrows, so there are at most six tries and 3750 ms of waiting.
            While True
                Try
                    ProjectApp.CustomFieldPropertiesEx(
                        ProjectApp.FieldNameToFieldConstant(EmptyTextFieldName, 0),
                        2, 10, False, , False)
                    ProjectApp.CustomFieldPropertiesEx(
                        ProjectApp.FieldNameToFieldConstant(EmptyTextFieldName, 0),
                        0, 10, False, , False)
                    Exit While

                Catch comEx As System.Runtime.InteropServices.COMException When comEx.HResult = &H80010105 OrElse comEx.HResult = &H8001010A
                    attempts += 1
                    If attempts > maxRetries Then
                        Throw comEx
                    End If
                    System.Threading.Thread.Sleep(retryDelay)
                    retryDelay = Math.Min(1000, retryDelay * 2)
                End Try
            End While

        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each key is stored wrapped in commas so the Contains test matches whole keys only. For
    ''' example, a field holding ",LAG," tagged with "LA" becomes ",LAG,,LA,", because ",LA," does
    ''' not occur inside ",LAG,". Tagging an already present key leaves the field unchanged.
    ''' </summary>
    Private Sub InsertCurrentTag(tagKey As String, Optional tasksToTag As MSProject.Tasks = Nothing, Optional tagTask As MSProject.Task = Nothing)
        Dim tagSeparator As String = ","
        Try
            Dim currentText As String

            ' When a collection is passed, the loop reuses tagTask as its variable, so any single
            ' task passed alongside it is ignored.
            If Not tasksToTag Is Nothing Then
                For Each tagTask In tasksToTag
                    If Not tagTask Is Nothing Then
                        currentText = tagTask.GetField(Settings.EmptyTextFieldId)
                        Dim tagKeyText As String = tagSeparator & tagKey & tagSeparator

                        If Not currentText.Contains(tagKeyText) Then
                            tagTask.SetField(Settings.EmptyTextFieldId, currentText + tagKeyText)
                        End If
                    End If
                Next
            Else
                If Not tagTask Is Nothing Then
                    currentText = tagTask.GetField(Settings.EmptyTextFieldId)
                    Dim tagKeyText As String = tagSeparator & tagKey & tagSeparator

                    If Not currentText.Contains(tagKeyText) Then
                        tagTask.SetField(Settings.EmptyTextFieldId, currentText + tagKeyText)
                    End If
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the filter named by FILTERNAME to match ",tag," with "contains", the same
    ''' delimiters InsertCurrentTag writes, and then applies it. Nothing happens when the tag field
    ''' name is Nothing. If applying fails, SafeFilter has already warned the user and selection is
    ''' skipped.
    ''' </summary>
    Public Sub ViewCheckResult(tag As String)
        Dim tagSeparator As String = ","
        If Not EmptyTextFieldName Is Nothing Then
            Try
                ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , EmptyTextFieldName, , "contains", tagSeparator & tag & tagSeparator, , False, False)

                If Not SafeFilter(FILTERNAME) Then
                    Exit Sub
                End If

                ProjectApp.SelectBeginning()
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves the current settings before overwriting them, since RestoreProjAuto puts back exactly
    ''' these fields.
    ''' </summary>
    Public Sub PrepareProjForAuto()

        ProjectApp.ScreenUpdating = False
        ProjectApp.DisplayAlerts = False

        _calculationMode = ProjectApp.Calculation
        _defaultDateFormat = ProjectApp.DefaultDateFormat

        _userFilter = ProjectApp.ActiveProject.CurrentFilter

        ' Recalculates while calculation is still automatic, so values are current before the
        ' switch to manual freezes them.
        ProjectApp.CalculateProject()
        ProjectApp.Calculation = MSProject.PjCalculation.pjManual
        ProjectApp.DefaultDateFormat = MSProject.PjDateFormat.pjDate_mm_dd_yy_hh_mmAM

        ProjectApp.ActiveProject.Activate()
        SafeFilter("All Tasks")

        Try      'If the active view is Resource Sheet, this triggers a runtime error which causes the entire "PerformTask" sub to fail.
            ' Expanding every outline level keeps tasks under collapsed summaries from being
            ' skipped by later loops over the view.
            ProjectApp.OutlineShowAllTasks()
        Catch excom As COMException
            If Err.Number = 1100 Then
                'CATCH: Ignore error in this circumstance.
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Depends on PrepareProjForAuto having filled the saved fields. The filter is reapplied only
    ''' when _restoreFilter is set, and an empty saved filter falls back to "All Tasks".
    ''' </summary>
    Public Sub RestoreProjAuto()

        Try
            ProjectApp.ScreenUpdating = True
            ProjectApp.DisplayAlerts = True

            ProjectApp.Calculation = _calculationMode
            ProjectApp.DefaultDateFormat = _defaultDateFormat

            ' If an explicit filter restore is requested
            If _restoreFilter Then
                If String.IsNullOrEmpty(_userFilter) Then
                    SafeFilter("All Tasks")
                Else
                    SafeFilter(_userFilter)
                End If
            End If

            Try
                ProjectApp.OutlineShowAllTasks()
            Catch excom As COMException
                If Err.Number = 1100 Then
                    'CATCH: Ignore error in this circumstance.
                End If
            End Try

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Reports failure through its return value and a warning message instead of an exception, so
    ''' callers decide whether to stop.
    ''' </summary>
    Private Function SafeFilter(Optional sFilterName As String = "All Tasks") As Boolean
        Try
            ProjectApp.FilterApply(sFilterName)
            Return True
        Catch ex As Exception
            Call ShowMessage(New ShowMessageBoxArgs("The utility failed to apply a filter to the schedule. " _
                                     & "Please ensure the top pane in Project is in a task-based view, " _
                                     & "and that you are not in Task Edit mode.", _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
            Return False
        End Try
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Any constant other than the five listed returns an empty string rather than failing.
    ''' </summary>
    Private Function GetDurationDisplay(lConstant As Long) As String
        Select Case lConstant
            Case 3
                Return "minutes"
            Case 5
                Return "hours"
            Case 7
                Return "days"
            Case 9
                Return "weeks"
            Case 11
                Return "months"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Compares every pair of distinct indices and returns True at the first equal pair. A single
    ''' element, or all-distinct values, returns False. The result is a boxed Boolean.
    ''' </summary>
    Private Function HasDuplicates(sValues() As String)
        Dim lCount1 As Long
        Dim lCount2 As Long
        Dim bValue As Object = False

        For lCount1 = LBound(sValues) To UBound(sValues)
            For lCount2 = LBound(sValues) To UBound(sValues)
                If sValues(lCount1) = sValues(lCount2) And lCount1 <> lCount2 Then
                    bValue = True
                    Return bValue
                End If
            Next
        Next
        Return bValue
    End Function

    ''' <summary>
    ''' Takes a zero-based index and covers up to two letters. For example, 0 gives "A" and 25 gives
    ''' "Z". For 26, the index becomes 27, so Int(26/26)+64 yields "A" and (26 Mod 26)+65 yields
    ''' "A", giving "AA". For 51 the result is "AZ".
    ''' </summary>
    Private Function ColumnLetter(ColumnNumber As Integer) As String
        ColumnNumber = ColumnNumber + 1
        If ColumnNumber > 26 Then
            ColumnLetter = Chr(Int((ColumnNumber - 1) / 26) + 64) & Chr(((ColumnNumber - 1) Mod 26) + 65)
        Else
            ColumnLetter = Chr(ColumnNumber + 64)
        End If
    End Function

    ''' <summary>
    ''' Linear scan that stops at the first matching UniqueID; an empty set returns False.
    ''' </summary>
    Private Function UIDExists(ByRef oTaskSet As MSProject.Tasks, lUID As Long)
        Dim bValue As Object = False
        For Each oTask As MSProject.Task In oTaskSet
            If oTask.UniqueID = lUID Then
                bValue = True
                Exit For
            End If
        Next
        Return bValue
    End Function

#End Region

End Class
End Namespace
