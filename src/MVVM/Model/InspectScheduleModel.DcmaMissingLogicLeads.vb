Imports System.Drawing.Imaging
Imports System.Threading
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Common
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
    Partial Public Class InspectScheduleModel

        Public Sub Check_DCMA_MissingLogic(ByVal check As InspectScheduleViewModel.InspectCheckData)

            Try
                Dim counter As Double = 0
                ' Pass mark as a percentage: the check passes at or below 5 percent.
                Dim target As Long = 5
                Dim dcmaTasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing

                check.Excluded = 0
                ' Create and OverwriteExisting are True, so this call starts the filter afresh and
                ' drops the previous check's criteria.
                ProjectApp.FilterEdit(FILTERNAME,, True, True,
                            FieldName:=EmptyTextFieldName,
                            Test:="does not contain",
                            Value:=DCMAXNAF)
                If (UseExclusions) Then
                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:=ExclusionsFieldName,
                                        Test:="does not contain", Value:=check.ExcludeCode, Operation:="And")
                Else
                    ' With exclusions off, Excluded shows "-" rather than a count.
                    check.Excluded = "-"
                End If

                ' use the autofilter tests to run the intricate selections quicker
                ' this DCMA test selects tasks without both preds and succ
                ProjectApp.FilterEdit(FILTERNAME,,,, True,
                            NewFieldName:="Predecessors",
                            Test:="equals", Value:="", Operation:="And")

                ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:="Successors",
                        Test:="equals", Value:="", Operation:="Or")

                ' run the filter to display matching tasks but suppress the confirmation dialog which
                ' is not valid when suppressing the filter dialog (commentary on the Microsoft interface!)
                ' so we have to ignore the error if the filter contains no tasks
                If (SafeFilter(FILTERNAME) = False) Then
                    ' When nothing matches, the method returns here and Count, Percent and Score
                    ' are not written by this run.
                    Return
                End If

                ProjectApp.SelectSheet()
                dcmaTasks = ProjectApp.ActiveSelection.Tasks
                If (dcmaTasks IsNot Nothing) Then
                    ' Only tasks not carrying the exclusion code are counted, because the
                    ' exclusions were filtered out above.
                    counter = dcmaTasks.Count

                    ' put a tag in so taskreports can be run easilly
                    InsertCurrentTag(check.Tag, dcmaTasks, Nothing)

                End If

                If (UseExclusions) Then
                    ' Rebuild the filter to select only the excluded tasks with missing logic, so
                    ' they can be counted and tagged apart.
                    ProjectApp.FilterEdit(FILTERNAME,, True, True,
                            FieldName:=EmptyTextFieldName,
                            Test:="does not contain", Value:=DCMAXNAF)
                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:=ExclusionsFieldName,
                                        Test:="contains", Value:=check.ExcludeCode, Operation:="And")
                    ' and exclude tasks without both p/s : treat them as missing logic
                    ProjectApp.FilterEdit(FILTERNAME,,,, True,
                            NewFieldName:="Predecessors",
                            Test:="equals", Value:="", Operation:="And")

                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:="Successors",
                            Test:="equals", Value:="", Operation:="Or")

                    ' run the filter to display matching tasks but suppress the confirmation dialog which
                    ' is not valid when suppressing the filter dialog (commentary on the Microsoft interface!)
                    ' so we have to ignore the error if the filter contains no tasks
                    If (SafeFilter(FILTERNAME) = False) Then
                        ' When no excluded task matches, the method returns here before the
                        ' results below are written.
                        Return
                    End If

                    ProjectApp.SelectSheet()
                    dcmaTasks = ProjectApp.ActiveSelection.Tasks

                    If (dcmaTasks IsNot Nothing) Then
                        check.Excluded = dcmaTasks.Count
                        ' put a tag in so taskreports can be run easilly
                        InsertCurrentTag($"{EXCLUDE_TAG}{check.Tag}", dcmaTasks, Nothing)
                    End If
                End If

                ' insert results
                check.Goal = " <= " & target
                check.Denom = _dcmaDivNAF
                check.Count = CStr(counter)
                ' For example, 12 tasks against a denominator of 400 gives 3, which passes against
                ' 5.
                check.Percent = CStr(Math.Round((counter / _dcmaDivNAF) * 100, 2))
                ' Percent is a string and is converted to a number for the comparison.
                check.Score = (check.Percent <= target)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Sub Check_DCMA_Leads(ByVal check As InspectScheduleViewModel.InspectCheckData)

            Dim counter As Double = 0
            Dim dcmaDIV As Double = 0
            Dim dcmaTasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing
            Dim dcmaTask As Microsoft.Office.Interop.MSProject.Task = Nothing
            Dim pArray As Object()
            ' Any lead fails this check, because the goal is exactly 0 percent.
            Dim target As Long = 0
            Dim ix As Integer = 0

            Try
                check.Excluded = 0
                ProjectApp.FilterEdit(FILTERNAME,, True, True,
                        FieldName:=EmptyTextFieldName,
                        Test:="does not contain",
                        Value:=DCMAXNAF)
                If (UseExclusions) Then
                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:=ExclusionsFieldName,
                                        Test:="does not contain", Value:=check.ExcludeCode, Operation:="And")
                Else
                    check.Excluded = "-"
                End If

                ' this test selects tasks with predecessors
                ProjectApp.FilterEdit(FILTERNAME,,,,
                            NewFieldName:="Predecessors",
                            Test:="does not equal", Value:="", Operation:="And")

                ' run the filter to display matching tasks but suppress the confirmation dialog which
                ' is not valid when suppressing the filter dialog (commentary on the Microsoft interface!)
                ' so we have to ignore the error if the filter contains no tasks
                If (SafeFilter(FILTERNAME) = False) Then
                    Return
                End If

                ProjectApp.SelectSheet()
                dcmaTasks = ProjectApp.ActiveSelection.Tasks
                If (dcmaTasks IsNot Nothing) Then
                    ' denominator is the number of predecessor relationships
                    For Each dcmaTask In dcmaTasks
                        If (dcmaTask IsNot Nothing) Then

                            ' Predecessors is a comma separated list with one entry per link, so
                            ' "3,5FS+2d" counts as 2. The filter keeps only tasks with
                            ' predecessors, so every split has at least one entry.
                            pArray = Split(dcmaTask.Predecessors, ",")
                            ' The denominator counts links, not tasks, so a task with three
                            ' predecessors adds 3.
                            counter += UBound(pArray) + 1

                        End If
                    Next
                End If

                ' need to grab the Denominator for this test before applying the filter
                ' that excludes the exclusions
                ProjectApp.FilterEdit(FILTERNAME,, True, True,
                            FieldName:=EmptyTextFieldName,
                            Test:="does not contain", Value:=DCMAXNAF, Operation:="And")
                If (UseExclusions) Then
                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:=ExclusionsFieldName,
                                              Test:="does not contain", Value:=check.ExcludeCode, Operation:="And")
                End If

                ' to isolate the leads use the negative lags filter and exclude from that the ends with positive lags
                ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:="Predecessors",
                            Test:="contains", Value:="-", Operation:="And")

                ' run the filter to display matching tasks but suppress the confirmation dialog which
                ' is not valid when suppressing the filter dialog (commentary on the Microsoft interface!)
                ' so we have to ignore the error if the filter contains no tasks
                If (SafeFilter(FILTERNAME) = False) Then
                    Return
                End If

                ProjectApp.SelectSheet()
                ' put a tag in so taskreports can be run easilly
                dcmaTasks = ProjectApp.ActiveSelection.Tasks
                If (dcmaTasks IsNot Nothing) Then
                    ' Tag the tasks before counting, so a report run on this tag lists every task
                    ' that has a lead.
                    InsertCurrentTag(check.Tag, dcmaTasks, Nothing)
                    For Each dcmaTask In dcmaTasks
                        If (dcmaTask IsNot Nothing) Then
                            pArray = Split(dcmaTask.Predecessors, ",")
                            For ix = LBound(pArray) To UBound(pArray)
                                ' An entry holding "-", such as "7FS-1d", is a negative lag and
                                ' counts as one lead. A task with several such links adds one for
                                ' each.
                                If InStr(pArray(ix), "-") > 0 Then
                                    dcmaDIV += 1
                                End If
                            Next
                        End If
                    Next
                Else
                    ' When nothing is selected, the lead count is zero.
                    dcmaDIV = 0
                End If

                If (UseExclusions) Then
                    ProjectApp.FilterEdit(FILTERNAME,, True, True,
                            FieldName:=EmptyTextFieldName,
                            Test:="does not contain", Value:=DCMAXNAF, Operation:="And")
                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:=ExclusionsFieldName,
                                              Test:="contains", Value:=check.ExcludeCode, Operation:="And")
                    ProjectApp.FilterEdit(FILTERNAME,,,, NewFieldName:="Predecessors",
                                Test:="contains", Value:="-", Operation:="And")

                    ' run the filter to display matching tasks but suppress the confirmation dialog which
                    ' is not valid when suppressing the filter dialog (commentary on the Microsoft interface!)
                    ' so we have to ignore the error if the filter contains no tasks
                    If (SafeFilter(FILTERNAME) = False) Then
                        Return
                    End If

                    ProjectApp.SelectSheet()
                    dcmaTasks = ProjectApp.ActiveSelection.Tasks
                    If (dcmaTasks IsNot Nothing) Then
                        ' put a tag in so taskreports can be run easilly
                        InsertCurrentTag($"{EXCLUDE_TAG}{check.Tag}", dcmaTasks, Nothing)

                        For Each dcmaTask In dcmaTasks
                            If (dcmaTask IsNot Nothing) Then


                                pArray = Split(dcmaTask.Predecessors, ",")
                                For ix = LBound(pArray) To UBound(pArray)
                                    If InStr(pArray(ix), "-") > 0 Then
                                        ' Excluded leads are counted per link, the same way as the
                                        ' main count, so the two figures can be compared.
                                        check.Excluded += 1
                                    End If
                                Next
                            End If
                        Next
                    End If


                End If

                ' insert results
                check.Count = CStr(dcmaDIV)
                check.Denom = counter ' count of predecessors
                ' With no predecessor links the percent is set to "0", which avoids dividing by
                ' zero.
                If (counter <> 0) Then
                    check.Percent = CStr(Math.Round((dcmaDIV / counter) * 100, 2))
                Else
                    check.Percent = "0"
                End If

                check.Goal = " = " & target
                ' The score passes only when no lead is counted. For example, 1 lead in 30000
                ' links rounds to 0.00 but still fails.
                check.Score = (dcmaDIV = target)

            Catch ex As Exception
                Throw ex
            End Try
        End Sub
    End Class
End Namespace
