' Traces dependency paths through the active Microsoft Project schedule and records the results in
' custom task fields. It also finds predecessor links that other links already imply and writes
' them to an Excel workbook. GetValues must run first: it turns the settings profile's field
' choices into the field names and constants that the trace, clear and release routines read.
' CheckCR decides whether one task reaches another by trying a temporary dependency, and
' TraceBetween and RedundantLinkReport build on that test, while TraceForward and TraceBackward
' walk successors or predecessors one level at a time. Release_Milestone saves and lifts
' constraints and deadlines that Restore_Milestones later puts back; most failures are logged, and
' trace failures raise bStopTrace.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Namespace MVVM.Model
''' <summary>
''' State lives in instance fields between calls, so the same instance must serve GetValues, the
''' trace calls, and Restore_Milestones after Release_Milestone.
''' </summary>
Public Class NetworkTraceModel

    ''' <summary>
    ''' Release_Milestone and TraceBetween redefine this single Project filter each time they use
    ''' it: the first FilterEdit call creates or overwrites it, and the second adds an And
    ''' criterion.
    ''' </summary>
    Private Const sMYfilter As String = "Filter_Network_Trace"
    ''' <summary>
    ''' Caption of every message box this class shows.
    ''' </summary>
    Private Const _title As String = "Network Trace"

    Private sArray As Object()
    ''' <summary>
    ''' Rows of the redundant-link report, sized 10001 by 7 in RedundantLinkReport; rows are filled
    ''' from index 1, and columns are the ixl* indexes below.
    ''' </summary>
    Private xlArray As Object
    ''' <summary>
    ''' Number of filled xlArray rows; Output_To_Excel writes rows 1 through this value, and
    ''' RedundantLinkReport resets it to 0 before each scan.
    ''' </summary>
    Private ixlCount As Long

    ''' <summary>
    ''' Read only when RedundantLinkReport runs with bLimited set.
    ''' </summary>
    Private iRLRPredThresh As Integer   ' Redundant Link Report - Predecessor Threshold (number of predecessors that will be evaluated at once)
    Private iRLRCountThresh As Integer  ' Redundant Link Report - Excel Row Count Threshold (number of COUNT records that will be listed as redundant)


    ' EXCEL SPECIFIC CONST DECLARATIONS ... instead of referring to Excel with each script, the declarations have been copied here
    Const ixlCols As Integer = 6
    ''' <summary>
    ''' Column indexes into xlArray's second dimension. ixlCols is the upper bound used when the
    ''' array is sized, so index 6 (ixlDeleted) still fits.
    ''' </summary>
    Const ixlFromID As Integer = 0
    Const ixlFromUID As Integer = 1
    Const ixlFromName As Integer = 2
    Const ixlToID As Integer = 3
    Const ixlToUID As Integer = 4
    Const ixlToName As Integer = 5
    Const ixlDeleted As Integer = 6

    ''' <summary>
    ''' Passed to Borders, LineStyle, Weight and ColorIndex on the late-bound Excel object in
    ''' Output_To_Excel.
    ''' </summary>
    Const xlEdgeleft As Integer = 7
    Const xlThin As Integer = 2
    Const xlContinuous As Integer = 1
    Const xlAutomatic As Integer = -4105
    Const xlEdgeTop As Integer = 8
    Const xlEdgeBottom As Integer = 9
    Const xlEdgeRight As Integer = 10
    Const xlInsideVertical As Integer = 11
    Const xlInsideHorizontal As Integer = 12

    ''' <summary>
    ''' Pattern value for the interior of the header cells.
    ''' </summary>
    Const xlSolid As Integer = 1

    ''' <summary>
    ''' Filled by Release_Milestone with one row per task from index 1: UniqueID, original
    ''' constraint type and original constraint date. Row 0 stays empty, and Restore_Milestones
    ''' reads the rows back.
    ''' </summary>
    Private vMilestones As Object
    ''' <summary>
    ''' Same layout for deadlines, with two columns per row: UniqueID and original deadline.
    ''' </summary>
    Private vDeadlines As Object

    ''' <summary>
    ''' Name and constant pairs set by GetValues from the settings profile. The names drive filters
    ''' and messages, and the constants drive GetField, SetField and custom-field calls.
    ''' </summary>
    Private sEndingField As String
    Private lEndingFieldID As Long
    Private sTraceField As String
    ''' <summary>
    ''' Verify_Trace_Field reassigns this from sTraceField without the remapping that GetValues
    ''' applies.
    ''' </summary>
    Private lTraceFieldID As Long
    Private sDurationField As String
    Private lDurationFieldID As Long
    Private sTargetDate As String
    Private lTargetDateID As Long
    Private sSecondaryField As String
    Private lSecondaryFieldID As Long

    ''' <summary>
    ''' Set to True by the trace routines and by addTotalSlack on an error or a full trace field.
    ''' Nothing in this class sets it back to False, so it stays True for the life of the instance.
    ''' </summary>
    Private bStopTrace As Boolean

    Private dAfterStartFrom As DateTime
    Private dAfterFinishFrom As DateTime
    Private dAfterStartTo As DateTime
    Private dAfterFinishTo As DateTime

    ''' <summary>
    ''' Must be assigned before the public routines run; it supplies status-bar text and, in
    ''' RedundantLinkReport, the prepare and end_prepare calls.
    ''' </summary>
    Public ViewModel As ViewModel.NetworkTraceViewModel
    ''' <summary>
    ''' Passed as the owner of every message box.
    ''' </summary>
    Public ViewWindow As View.NetworkTraceView

    Private _errorLogger As Core.ErrorLogger = New Core.ErrorLogger(Nothing)

    ''' <summary>
    ''' Resolved from the add-in's host the first time it is read, unless a caller has assigned a
    ''' value; later reads return the cached object.
    ''' </summary>
    Public Property ProjectApp() As Microsoft.Office.Interop.MSProject.Application
        Get
            If _projectApp Is Nothing Then
                _projectApp = DirectCast(AddinModule.CurrentInstance.HostApplication, MSProject.Application)
            End If
            Return _projectApp
        End Get
        Set(ByVal value As Microsoft.Office.Interop.MSProject.Application)
            _projectApp = value
        End Set
    End Property
    Private _projectApp As Microsoft.Office.Interop.MSProject.Application

    ''' <summary>
    ''' Each profile field ID is turned into a field name and then back into a constant, so the
    ''' constant passes through SafeFieldNameToFieldConst's remapping. A zero ID gives an empty
    ''' name, and an empty name leaves the matching constant field holding whatever it held before.
    ''' </summary>
    Public Sub GetValues(ByVal settingsProfile As ViewModel.SettingsViewModel.SettingsProfile)
        Try
            sEndingField = SafeFieldConstToFieldName(settingsProfile.MajorEventFieldId)
            sTraceField = SafeFieldConstToFieldName(settingsProfile.NetworkTraceCodeFieldId)
            sDurationField = SafeFieldConstToFieldName(settingsProfile.NetworkTraceFloatFieldId)
            sTargetDate = SafeFieldConstToFieldName(settingsProfile.PriorFinishFieldId)
            sSecondaryField = SafeFieldConstToFieldName(settingsProfile.EmptyTextFieldId)

            If sEndingField <> "" Then lEndingFieldID = SafeFieldNameToFieldConst(sEndingField)
            If sTraceField <> "" Then lTraceFieldID = SafeFieldNameToFieldConst(sTraceField)
            If sDurationField <> "" Then lDurationFieldID = SafeFieldNameToFieldConst(sDurationField)
            If sTargetDate <> "" Then lTargetDateID = SafeFieldNameToFieldConst(sTargetDate)
            If sSecondaryField <> "" Then lSecondaryFieldID = SafeFieldNameToFieldConst(sSecondaryField)
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    Public ReadOnly Property IsStopTrace() As Boolean
        Get
            Return bStopTrace
        End Get
    End Property

    Public ReadOnly Property TargetDateFieldID() As Long
        Get
            Return lTargetDateID
        End Get
    End Property

    ''' <summary>
    ''' Empties the trace field on all tasks, and with includeSlackFields also empties the duration
    ''' and secondary fields. Each field gets a formula that is an empty string literal, is switched
    ''' to formula mode so that value is applied, and is then switched back to no attribute so later
    ''' SetField calls can write to it.
    ''' </summary>
    Public Sub ClearTraceFields(ByVal includeSlackFields As Boolean)
        Try
            ProjectApp.CustomFieldSetFormula(lTraceFieldID, """""")
            ProjectApp.CustomFieldProperties(lTraceFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeFormula, MSProject.PjSummaryCalc.pjCalcFormula, False, False)
            ProjectApp.CustomFieldProperties(lTraceFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, MSProject.PjSummaryCalc.pjCalcNone, False, False)

            If includeSlackFields Then
                ProjectApp.CustomFieldSetFormula(lDurationFieldID, """""")
                ProjectApp.CustomFieldProperties(lDurationFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeFormula, MSProject.PjSummaryCalc.pjCalcFormula, False, False)
                ProjectApp.CustomFieldProperties(lDurationFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, MSProject.PjSummaryCalc.pjCalcNone, False, False)

                ProjectApp.CustomFieldSetFormula(lSecondaryFieldID, """""")
                ProjectApp.CustomFieldProperties(lSecondaryFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeFormula, MSProject.PjSummaryCalc.pjCalcFormula, False, False)
                ProjectApp.CustomFieldProperties(lSecondaryFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, MSProject.PjSummaryCalc.pjCalcNone, False, False)
            End If
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' Zero means no field was chosen and gives an empty string. Any failure in the conversion is
    ''' logged and also gives an empty string.
    ''' </summary>
    Private Function SafeFieldConstToFieldName(ByVal oFieldConst As Object) As String
        Try
            If oFieldConst = 0 Then
                SafeFieldConstToFieldName = ""
            Else
                SafeFieldConstToFieldName = ProjectApp.FieldConstantToFieldName(oFieldConst)
            End If
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            SafeFieldConstToFieldName = ""
        End Try
    End Function


    ''' <summary>
    ''' An empty name gives 0, and any failure is logged and gives 0. The constant Project returns
    ''' is then matched against a fixed set: the base value 188744979 plus offsets 0, 1, 3, 4 and so
    ''' on up to 31, each replaced by a paired constant. For example, 188744982 (the base plus 3)
    ''' returns 188744162. Any other constant is returned unchanged.
    ''' </summary>
    Private Function SafeFieldNameToFieldConst(ByVal sFieldName As String) As Long
        Try
            If sFieldName = "" Then
                SafeFieldNameToFieldConst = 0
            Else
                SafeFieldNameToFieldConst = ProjectApp.FieldNameToFieldConstant(sFieldName)
                Select Case SafeFieldNameToFieldConst
                    Case 188744979 : Return 188743723
                    Case 188744979 + 3 : Return 188744162
                    Case 188744979 + 6 : Return 188744173
                    Case 188744979 + 9 : Return 188744184
                    Case 188744979 + 12 : Return 188744195
                    Case 188744979 + 15 : Return 188744206
                    Case 188744979 + 18 : Return 188744224
                    Case 188744979 + 21 : Return 188744235
                    Case 188744979 + 24 : Return 188744246
                    Case 188744979 + 27 : Return 188744257
                    Case 188744979 + 30 : Return 188744268
                    Case 188744979 + 31 : Return 188744269
                    Case 188744979 + 1 : Return 188743724
                    Case 188744979 + 4 : Return 188744163
                    Case 188744979 + 7 : Return 188744174
                    Case 188744979 + 10 : Return 188744185
                    Case 188744979 + 13 : Return 188744196
                    Case 188744979 + 16 : Return 188744207
                    Case 188744979 + 19 : Return 188744225
                    Case 188744979 + 22 : Return 188744236
                    Case 188744979 + 25 : Return 188744247
                    Case 188744979 + 28 : Return 188744258
                End Select

            End If
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            SafeFieldNameToFieldConst = 0
        End Try

    End Function

    ''' <summary>
    ''' Writes propValue to a named custom document property of the given project. An
    ''' ArgumentException from the lookup is treated as the property not existing yet, so the
    ''' property is created with the given type. A NullReferenceException is reported to the user as
    ''' no active project, and other errors are logged.
    ''' </summary>
    Private Sub SetCustomDocumentProperty(projectSetTo As Microsoft.Office.Interop.MSProject.Project, propName As String, propValue As Object, docType As Microsoft.Office.Core.MsoDocProperties)
        Try
            projectSetTo.CustomDocumentProperties(propName).Value = propValue
        Catch ex As NullReferenceException
            Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Cannot set custom document property because there is no active project. Please contact OBTEREL for assistance.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
        Catch ex As ArgumentException
            projectSetTo.CustomDocumentProperties.Add(Name:=propName, LinkToContent:=False, Type:=docType, Value:=propValue)
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Expands every outline level so that filters and selections see all tasks. Errors are
    ''' ignored, so a view that cannot expand outlines does not stop the caller.
    ''' </summary>
    Private Sub Do_OutlineShowAllTasks()
        Try
            ProjectApp.OutlineShowAllTasks()
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Moves to the first row, then reports whether the active selection gives a numeric task
    ''' count. If reading the count throws, the result is False, and Release_Milestone uses that to
    ''' skip a filter that matched nothing.
    ''' </summary>
    Private Function AreThereRecords() As Boolean
        Try
            ProjectApp.SelectBeginning()

            If IsNumeric(ProjectApp.ActiveSelection.Tasks.Count) Then
                AreThereRecords = True
            Else
                AreThereRecords = False
            End If
        Catch ex As Exception
            AreThereRecords = False
        End Try

    End Function

    ''' <summary>
    ''' Uses the success of SelectSheet as the test; a successful call also leaves the whole sheet
    ''' selected.
    ''' </summary>
    Private Function InGanttMode() As Boolean
        Try
            ProjectApp.SelectSheet()
            InGanttMode = True
        Catch ex As Exception
            InGanttMode = False
        End Try
    End Function

    ''' <summary>
    ''' Tests whether a dependency path already leads from oFromTask to oToTask by briefly adding
    ''' oToTask as a predecessor of oFromTask. If that Add throws, for example because the new link
    ''' would close a loop, the Catch returns True. If the link is accepted, it is deleted again and
    ''' the result is False. The predecessor counts before and after are compared, and a link that
    ''' was not added or not removed is logged.
    ''' </summary>
    Public Function CheckCR(oFromTask As Object, oToTask As Object) As Boolean

        Try
            Dim lCount As Integer

            ' Baseline count, used after Add and after Delete to confirm the trial link appeared
            ' and then disappeared.
            lCount = oFromTask.PredecessorTasks.Count

            ' If oToTask is already a direct predecessor of oFromTask (an entry such as "12",
            ' "12SS" or "12FS+2 days"), the result is False without any trial link being added.
            If Split(oFromTask.Predecessors, ",").Select(Function(s) New String(s.Trim().TakeWhile(Function(c) Char.IsDigit(c)).ToArray())).Contains(CStr(oToTask.ID)) Then
                CheckCR = False
            Else

                Dim oDependency As Object
                ' If a path already runs from oFromTask to oToTask, this link would make the
                ' network circular. Project then raises an error, and control jumps to the Catch.
                oDependency = oFromTask.TaskDependencies.Add(From:=oToTask, Type:=1)
                If lCount = oFromTask.PredecessorTasks.Count Then
                    CheckCR = False
                    _errorLogger.LogException(New Exception("Unexpected process error (" & oFromTask.ID & ":" & oToTask.ID & "). An added dependency was not recognized. Close this project file without saving."), False)
                    Exit Function
                End If

                ' Removing the trial link leaves the schedule as it was whenever the test finishes
                ' without an error.
                oDependency.Delete()

                If lCount <> oFromTask.PredecessorTasks.Count Then
                    CheckCR = False
                    _errorLogger.LogException(New Exception("Unexpected process error (" & oFromTask.ID & ":" & oToTask.ID & "). An added dependency was unable to be removed. Close this project file without saving."), False)
                    Exit Function
                End If

                ' Reaching this point means the link was accepted, so no path was found.
                CheckCR = False
            End If
        Catch ex As Exception
            ' Any exception counts as a path existing.
            CheckCR = True
        End Try

    End Function

    ''' <summary>
    ''' Lifts scheduling restrictions on unfinished tasks. Each unfinished task with a value in the
    ''' ending field has its constraint type and date saved in vMilestones and is set to As Soon As
    ''' Possible. Each unfinished task with a deadline then has the deadline saved in vDeadlines and
    ''' cleared. The schedule is recalculated at the end so the freed dates take effect.
    ''' </summary>
    Public Sub Release_Milestone()
        Try
            ' do setup output
            Dim bSomeUnfinishedMilestones As Boolean = False

            ViewModel.StatBar("Releasing Major Events")
            ' unconditionally turn on all tasks
            Do_OutlineShowAllTasks()
            ProjectApp.FilterApply("ALL TASKS")
            ' Number fields are filtered as not equal to 0, and any other field type is compared
            ' as greater than a string of spaces. Both variants add an And test that Actual Finish
            ' is NA, so only unfinished tasks match.
            If InStr(sEndingField, "Number") Then
                ProjectApp.FilterEdit(sMYfilter, True, True, True, , , sEndingField, , "does not equal", "0", , False, False)
                ProjectApp.FilterEdit(sMYfilter, True, , , , , "", "Actual Finish", "equals", "NA", "And", , False)
            Else
                ProjectApp.FilterEdit(sMYfilter, True, True, True, , , sEndingField, , "is greater than", "                  ", , False, False)
                ProjectApp.FilterEdit(sMYfilter, True, , , , , "", "Actual Finish", "equals", "NA", "And", , False)
            End If

            ProjectApp.FilterApply(sMYfilter)

            Dim i As Integer
            Dim ts As Object

            If AreThereRecords() Then
                ProjectApp.SelectSheet()
                ' Row 0 is left unused. Rows 1 to Count receive the saved values, where Count
                ' comes from the selection that SelectSheet made.
                ReDim vMilestones(ProjectApp.ActiveSelection.Tasks.Count, 2)
                i = 1

                For Each ts In ProjectApp.ActiveSelection.Tasks
                    ' A matched task that is already finished, or that has a blank ending field,
                    ' shows the filter did not take effect. The flag triggers the warning after
                    ' both passes.
                    If IsDate(ts.ActualFinish) Or Trim(ts.GetField(ProjectApp.FieldNameToFieldConstant(sEndingField))) = "" Then bSomeUnfinishedMilestones = True

                    vMilestones(i, 0) = ts.UniqueID
                    vMilestones(i, 1) = ts.ConstraintType
                    vMilestones(i, 2) = ts.ConstraintDate

                    ' The original constraint is already stored in vMilestones, so
                    ' Restore_Milestones can put it back.
                    ts.ConstraintType = "As Soon As Possible"
                    i = i + 1
                Next
            Else
                ' This enum value is not an array, so Restore_Milestones' IsArray test skips the
                ' milestone restore.
                vMilestones = VariantType.Null
            End If

            ViewModel.StatBar("Releasing Deadlines")
            ' Reuses the same filter name, now matching unfinished tasks that have any deadline.
            ProjectApp.FilterEdit(sMYfilter, True, True, True, , , "Deadline", , "does not equal", "NA", , False, False)
            ProjectApp.FilterEdit(sMYfilter, True, , , , , "", "Actual Finish", "equals", "NA", "And", , False)

            ProjectApp.FilterApply(sMYfilter)

            If AreThereRecords() Then
                ProjectApp.SelectSheet()
                ReDim vDeadlines(ProjectApp.ActiveSelection.Tasks.Count, 1)
                i = 1

                For Each ts In ProjectApp.ActiveSelection.Tasks
                    vDeadlines(i, 0) = ts.UniqueID
                    vDeadlines(i, 1) = ts.Deadline

                    ' NA clears the deadline.
                    ts.Deadline = "NA"
                    i = i + 1
                Next
            Else
                vDeadlines = VariantType.Null
            End If

            If bSomeUnfinishedMilestones Then Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("The Filter_Network_Trace filter is not being accepted by MS Project. Please ensure your Gantt view is not corrupted and will accept filters.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
            ProjectApp.CalculateAll()
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Puts back what Release_Milestone saved. Each task is found by UniqueID, so ID or outline
    ''' changes in between do not affect the lookup. Rows whose stored UniqueID is not numeric are
    ''' skipped. The saved arrays are kept, so a second call applies the same values again.
    ''' </summary>
    Public Sub Restore_Milestones()
        Try
            Dim i As Integer

            If Not vMilestones Is Nothing And IsArray(vMilestones) Then
                ViewModel.StatBar("Restoring Major Events")

                ' UBound without a dimension argument gives the row bound, which matches the Count
                ' used in the ReDim.
                For i = 1 To UBound(vMilestones)
                    If IsNumeric(vMilestones(i, 0)) Then
                        ProjectApp.ActiveProject.Tasks.UniqueID(vMilestones(i, 0)).ConstraintType = vMilestones(i, 1)
                        ProjectApp.ActiveProject.Tasks.UniqueID(vMilestones(i, 0)).ConstraintDate = vMilestones(i, 2)
                    End If
                Next
            End If

            If Not vDeadlines Is Nothing And IsArray(vDeadlines) Then
                ViewModel.StatBar("Restoring Deadlines")

                For i = 1 To UBound(vDeadlines)
                    If IsNumeric(vDeadlines(i, 0)) Then
                        ProjectApp.ActiveProject.Tasks.UniqueID(vDeadlines(i, 0)).Deadline = vDeadlines(i, 1)
                    End If
                Next
            End If

            ProjectApp.CalculateAll()
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Marks every task on a path from startUID to endUID with the text Trace in the trace field,
    ''' then filters the view to those non-summary tasks and sorts by Start, then Finish. Summary
    ''' tasks are rejected, and so are pairs where CheckCR finds no path from the start to the end.
    ''' From the end task the code walks predecessors one level at a time. A predecessor is tagged
    ''' and expanded only when it is not yet tagged and CheckCR confirms the start reaches it, so
    ''' branches that do not descend from the start are never explored.
    ''' </summary>
    Public Sub TraceBetween(ByVal startUID As Long, ByVal endUID As Long)
        Try
            Dim sViewMode As String
            Dim oFoward As Object
            Dim oReverse As Object

            Dim iMax As Integer
            Dim iNew As Integer
            Dim i As Integer
            Dim j As Integer

            ' tag the trace start and assign the required tag ... then trace the items in question
            ' trace is complete when all paths have been traced from start to check

            sViewMode = "Trace"
            oFoward = ProjectApp.ActiveProject.Tasks.UniqueID(startUID)
            oReverse = ProjectApp.ActiveProject.Tasks.UniqueID(endUID)
            iMax = 0
            iNew = 0

            If oFoward.Summary = True Or oReverse.Summary = True Then
                Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Tracing using summary tasks is not allowed.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
            Else

                If CheckCR(oFoward, oReverse) = False Then
                    Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("The activities entered do not intersect.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                Else
                    ' Clears the trace field on all tasks with the same three steps as
                    ' ClearTraceFields, so only this run's tags remain.
                    ProjectApp.CustomFieldSetFormula(lTraceFieldID, """""")
                    ProjectApp.CustomFieldProperties(lTraceFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeFormula, MSProject.PjSummaryCalc.pjCalcFormula, False, False)
                    ProjectApp.CustomFieldProperties(lTraceFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, MSProject.PjSummaryCalc.pjCalcNone, False, False)

                    oFoward.SetField(lTraceFieldID, sViewMode)
                    oReverse.SetField(lTraceFieldID, sViewMode)

                    Dim lEndID(), lHolder() As Object
                    Dim oTask As Object = Nothing
                    ReDim lEndID(1)
                    lEndID(1) = endUID
                    iMax = 1
                    Do While True
                        ' Holds the UniqueIDs found in one level. More than 10000 new tasks in one
                        ' level raises an index error, which ends the trace through the Catch.
                        ReDim lHolder(10000)
                        For i = 1 To iMax
                            ViewModel.StatBar("Processing " & i & " of " & iMax)
                            ' The start task is tagged beforehand, so it is never expanded and the
                            ' walk stops there.
                            For Each oTask In ProjectApp.ActiveProject.Tasks.UniqueID(lEndID(i)).PredecessorTasks
                                If oTask.GetField(lTraceFieldID) <> sViewMode Then
                                    If CheckCR(oFoward, oTask) Then
                                        oTask.SetField(lTraceFieldID, sViewMode)
                                        iNew = iNew + 1
                                        lHolder(iNew) = oTask.UniqueID
                                    End If
                                End If
                            Next
                        Next
                        ' No newly tagged task means the frontier is empty. Example: end E has
                        ' predecessors C and D, and only C descends from start S. Level 1 tags C;
                        ' level 2 reaches S, which is already tagged, so iNew is 0 and the loop
                        ' exits.
                        If iNew = 0 Then Exit Do
                        ReDim lEndID(iNew)
                        For j = 1 To iNew
                            lEndID(j) = lHolder(j)
                        Next
                        iMax = iNew
                        iNew = 0
                    Loop

                    ' The filter shows tasks whose trace field equals Trace and that are not
                    ' summaries.
                    ProjectApp.FilterEdit(sMYfilter, True, True, True, , , sTraceField, , "equals", sViewMode, , False, False)
                    ProjectApp.FilterEdit(sMYfilter, True, , , , , "", "Summary", "equals", "No", "And", , False)
                    ProjectApp.FilterApply(sMYfilter)
                    ProjectApp.Sort("Start", , "Finish", , , , , False)
                End If

            End If
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the rows collected in xlArray to a new, hidden Excel workbook through late binding,
    ''' formats and sorts it, saves it next to the project file and then shows Excel. Columns A to C
    ''' hold the From task and E to G the To task, with column D left blank as a spacer. On an error
    ''' the Excel instance is told to quit.
    ''' </summary>
    Public Sub Output_To_Excel()
        Dim objExcel As Object = Nothing
        Try
            Dim sExcelRange As String
            Dim sExcelFileName As String
            Dim lCount As Integer

            ViewModel.StatBar("Opening Excel Interface")
            objExcel = CreateObject("Excel.Application")

            ViewModel.StatBar("Creating redundant Links Report")
            objExcel.Workbooks.Add()
            objExcel.Application.Visible = False
            objExcel.Application.DisplayAlerts = False

            ' Relies on the new workbook containing a sheet named Sheet1.
            objExcel.Sheets("Sheet1").Name = "Redundant Links"

            objExcel.Range("A1").FormulaR1C1 = "From ID"
            objExcel.Range("B1").FormulaR1C1 = "From UID"
            objExcel.Range("C1").FormulaR1C1 = "From Name"
            objExcel.Range("E1").FormulaR1C1 = "To ID"
            objExcel.Range("F1").FormulaR1C1 = "To UID"
            objExcel.Range("G1").FormulaR1C1 = "To Name"

            sExcelRange = "G"

            objExcel.Columns("A:" & sExcelRange).Select()

            ' Thin continuous borders are applied on every outer edge and inner line of columns A
            ' to G.
            With objExcel.Selection.Borders(xlEdgeleft)
                .LineStyle = xlContinuous
                .Weight = xlThin
                .ColorIndex = xlAutomatic
            End With

            With objExcel.Selection.Borders(xlEdgeTop)
                .LineStyle = xlContinuous
                .Weight = xlThin
                .ColorIndex = xlAutomatic
            End With

            With objExcel.Selection.Borders(xlEdgeBottom)
                .LineStyle = xlContinuous
                .Weight = xlThin
                .ColorIndex = xlAutomatic
            End With

            With objExcel.Selection.Borders(xlEdgeRight)
                .LineStyle = xlContinuous
                .Weight = xlThin
                .ColorIndex = xlAutomatic
            End With

            With objExcel.Selection.Borders(xlInsideVertical)
                .LineStyle = xlContinuous
                .Weight = xlThin
                .ColorIndex = xlAutomatic
            End With

            With objExcel.Selection.Borders(xlInsideHorizontal)
                .LineStyle = xlContinuous
                .Weight = xlThin
                .ColorIndex = xlAutomatic
            End With

            ' Highlights and bolds the header cells, leaving the spacer column D out.
            objExcel.Range("A1:C1,E1:" & sExcelRange & "1").Select()
            objExcel.Range("E1").Activate()

            With objExcel.Selection.Interior
                .ColorIndex = 6
                .Pattern = xlSolid
            End With

            objExcel.Selection.Font.Bold = True

            ' Freezing at row 2 keeps the header row visible while scrolling.
            objExcel.Rows("2:2").Select()
            objExcel.ActiveWindow.FreezePanes = True
            ' The sheet row is lCount + 1 because row 1 holds the headers.
            For lCount = 1 To ixlCount
                ViewModel.StatBar("Writing to Excel row " & lCount & " of " & ixlCount)
                objExcel.Cells(lCount + 1, 1).Value = xlArray(lCount, ixlFromID)
                objExcel.Cells(lCount + 1, 2).Value = xlArray(lCount, ixlFromUID)
                objExcel.Cells(lCount + 1, 3).Value = xlArray(lCount, ixlFromName)
                objExcel.Cells(lCount + 1, 4).Value = " "
                objExcel.Cells(lCount + 1, 5).Value = xlArray(lCount, ixlToID)
                objExcel.Cells(lCount + 1, 6).Value = xlArray(lCount, ixlToUID)
                objExcel.Cells(lCount + 1, 7).Value = xlArray(lCount, ixlToName)
            Next

            objExcel.Cells.Select()
            ' Sorts the sheet on column A, then on column E.
            objExcel.Selection.Sort(Key1:=objExcel.Range("A2"), Order1:=1, Key2:=objExcel.Range("E2"), Order2:=1, Header:=1, OrderCustom:=1, MatchCase:=False, Orientation:=1, DataOption1:=0, DataOption2:=0)

            objExcel.Cells.EntireColumn.AutoFit()
            objExcel.Range("A2").Select()

            'SAVEAS: Overwrites the file if exists
            sExcelFileName = ProjectApp.ActiveProject.Path & "\" & Replace(ProjectApp.ActiveProject.Name, ".mpp", " Redundant-links.xls")
            If System.IO.Directory.Exists(sExcelFileName) Then
                Kill(sExcelFileName)
            End If
            ' DisplayAlerts is still False at this point, so Excel does not prompt before
            ' replacing a file.
            objExcel.Application.ActiveWorkbook.SaveAs(sExcelFileName, 56)

            objExcel.Visible = True
            objExcel.DisplayAlerts = True
            ' Dropping the reference leaves Excel running and visible for the user.
            objExcel = Nothing
            ViewModel.StatBar("")
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            If objExcel IsNot Nothing Then objExcel.Quit()
        End Try
    End Sub


    ''' <summary>
    ''' Tags startUID and every task reachable through successor links with tagText, one level per
    ''' pass. Without bAppend, a task is tagged only when its field is empty, and tasks that already
    ''' hold a value are neither changed nor expanded, so an earlier tag wins. With bAppend, the
    ''' field is a comma-wrapped list such as ",A,B,", and a task is expanded only if ",tag," is not
    ''' in it yet. A failure or a full field sets bStopTrace and ends the trace early.
    ''' </summary>
    Public Sub TraceForward(ByVal startUID As Long, ByVal tagText As String, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal bAppend As Boolean)
        ' tags the successors of the from activity for normal traces

        ' trace is complete when all paths have been traced from start to check
        Dim iMax As Integer
        Dim iNew As Integer
        Dim i As Integer
        Dim j As Integer

        Try
            iMax = 0
            iNew = 0
            Dim renIndex As Integer = 0

            ' The first-level array is sized from the start task's successor count; index 0 stays
            ' unused.
            Dim lEndID(ProjectApp.ActiveProject.Tasks.UniqueID(startUID).SuccessorTasks.Count) As Object

            If bAppend Then
                ProjectApp.ActiveProject.Tasks.UniqueID(startUID).SetField(lTraceFieldID, "," & tagText & ",")
            Else
                ProjectApp.ActiveProject.Tasks.UniqueID(startUID).SetField(lTraceFieldID, tagText)
            End If

            Dim oTask As Object
            ' Direct successors are tagged here and always queued for the next level, whether or
            ' not they already held a value.
            For Each oTask In ProjectApp.ActiveProject.Tasks.UniqueID(startUID).SuccessorTasks
                renIndex = renIndex + 1
                lEndID(renIndex) = oTask.uniqueID
                iMax = iMax + 1

                Dim currentField As String = oTask.GetField(lTraceFieldID)

                If bAppend Then
                    If currentField = "" Then
                        oTask.SetField(lTraceFieldID, "," & tagText & ",")
                    Else
                        oTask.SetField(lTraceFieldID, currentField & tagText & ",")
                    End If
                Else
                    If currentField = "" Then oTask.SetField(lTraceFieldID, tagText)
                End If
            Next

            Dim lHolder() As Object
            Do While True
                ' Up to 60000 tasks can be found per level. Beyond that, the index error is caught
                ' and logged, and the trace ends with bStopTrace set.
                ReDim lHolder(60000)
                For i = 1 To iMax
                    ViewModel.StatBar("Trace forward item " & currentCount & " of " & totalCount & " (" & i & ":" & iMax & ")")
                    For Each oTask In ProjectApp.ActiveProject.Tasks.UniqueID(lEndID(i)).SuccessorTasks
                        Dim currentField As String = oTask.GetField(lTraceFieldID)
                        If bAppend Then
                            ' Wrapping in commas makes the test exact: tag A is not found inside
                            ' ",AB,".
                            If InStr(1, currentField, "," & tagText & ",") = 0 Then
                                iNew = iNew + 1
                                lHolder(iNew) = oTask.UniqueID
                                If currentField = "" Then
                                    oTask.SetField(lTraceFieldID, "," & tagText & ",")
                                Else
                                    ' Example: ",A," gaining tag B becomes ",A,B," (5 characters).
                                    ' If the result would pass 255 characters, the trace halts
                                    ' with bStopTrace set.
                                    If Len(currentField & tagText & ",") > 255 Then
                                        Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Trace field " & sTraceField & " has exceeded its 255 character limit. Try tracing less items or assigning shorter trace codes.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                                        bStopTrace = True
                                        Exit Sub
                                    End If
                                    oTask.SetField(lTraceFieldID, currentField & tagText & ",")
                                End If
                            End If
                        Else
                            ' Without bAppend, only untagged tasks are claimed and expanded.
                            If currentField = "" Then
                                iNew = iNew + 1
                                lHolder(iNew) = oTask.UniqueID
                                oTask.SetField(lTraceFieldID, tagText)
                            End If
                        End If
                    Next
                Next
                ' No new tasks in this pass means every reachable successor has been handled.
                If iNew = 0 Then Exit Do
                ReDim lEndID(iNew)
                For j = 1 To iNew
                    lEndID(j) = lHolder(j)
                Next
                iMax = iNew
                iNew = 0
            Loop

            iMax = 0

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            bStopTrace = True
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors TraceForward over predecessor links and adds a third mode. With bSlackTrace set and
    ''' bAppend not set, each reached task goes through addTotalSlack and gets tagText in the
    ''' secondary field, which marks it as visited for this tag. In that mode a task is expanded
    ''' again whenever its secondary field differs from tagText, even if its trace field already
    ''' holds a value. bAppend takes precedence when both flags are set.
    ''' </summary>
    Public Sub TraceBackward(ByVal endUID As Long, ByVal tagText As String, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal bAppend As Boolean, ByVal bSlackTrace As Boolean)
        Dim iMax As Integer
        Dim iNew As Integer
        Dim i As Integer
        Dim j As Integer

        Try
            iMax = 0
            iNew = 0
            Dim renIndex As Integer = 0

            Dim lEndID(ProjectApp.ActiveProject.Tasks.UniqueID(endUID).PredecessorTasks.Count) As Object

            If bAppend Then
                ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lTraceFieldID, "," & tagText & ",")
            ElseIf bSlackTrace Then
                ' The end task has its slack recorded too, before its predecessors are visited.
                addTotalSlack(endUID, tagText)
                ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lSecondaryFieldID, tagText)
            Else
                ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lTraceFieldID, tagText)
            End If

            Dim oTask As Object
            ' Direct predecessors are handled in the same three modes and are always queued.
            For Each oTask In ProjectApp.ActiveProject.Tasks.UniqueID(endUID).PredecessorTasks
                renIndex = renIndex + 1
                lEndID(renIndex) = oTask.UniqueID
                iMax = iMax + 1

                Dim currentField As String = oTask.GetField(lTraceFieldID)

                If bAppend Then
                    If currentField = "" Then
                        oTask.SetField(lTraceFieldID, "," & tagText & ",")
                    Else
                        oTask.SetField(lTraceFieldID, currentField & tagText & ",")
                    End If
                ElseIf bSlackTrace Then
                    addTotalSlack(oTask.UniqueID, tagText)
                    oTask.SetField(lSecondaryFieldID, tagText)
                Else
                    If currentField = "" Then oTask.SetField(lTraceFieldID, tagText)
                End If
            Next

            Dim lHolder() As Object
            Do While True
                ReDim lHolder(60000)
                For i = 1 To iMax
                    ViewModel.StatBar("Trace backward item " & currentCount & " of " & totalCount & " (" & i & ":" & iMax & ")")

                    For Each oTask In ProjectApp.ActiveProject.Tasks.UniqueID(lEndID(i)).PredecessorTasks

                        Dim currentField As String = oTask.GetField(lTraceFieldID)
                        If bAppend Then
                            If InStr(1, currentField, "," & tagText & ",") = 0 Then
                                iNew = iNew + 1
                                lHolder(iNew) = oTask.UniqueID
                                If currentField = "" Then
                                    oTask.SetField(lTraceFieldID, "," & tagText & ",")
                                Else
                                    If Len(currentField & tagText & ",") > 255 Then
                                        Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Trace field " & sTraceField & " has exceeded its 255 character limit. Try tracing less items or assigning shorter trace codes.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                                        bStopTrace = True
                                        Exit Sub
                                    End If
                                    oTask.SetField(lTraceFieldID, currentField & tagText & ",")
                                End If
                            End If
                        Else
                            ' In slack mode the trace field does not gate the visit, because
                            ' addTotalSlack may rewrite it; only the secondary field decides
                            ' whether the task was already reached for this tag.
                            If currentField = "" Or bSlackTrace Then
                                Dim currentSecondary As Object = oTask.GetField(lSecondaryFieldID)
                                If currentSecondary <> tagText And bSlackTrace Then
                                    iNew = iNew + 1
                                    lHolder(iNew) = oTask.UniqueID
                                    addTotalSlack(oTask.UniqueID, tagText)
                                    oTask.SetField(lSecondaryFieldID, tagText)
                                ElseIf currentField = "" And bSlackTrace = False Then
                                    iNew = iNew + 1
                                    lHolder(iNew) = oTask.UniqueID
                                    oTask.SetField(lTraceFieldID, tagText)
                                End If
                            End If
                        End If
                    Next
                Next
                ' The loop ends when a pass finds no new predecessors.
                If iNew = 0 Then Exit Do
                ReDim lEndID(iNew)
                For j = 1 To iNew
                    lEndID(j) = lHolder(j)
                Next
                iMax = iNew
                iNew = 0
            Loop

            iMax = 0
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            bStopTrace = True
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the smallest total slack, in whole days, seen for a task across slack traces, and
    ''' writes the tag of the trace that produced that minimum into the trace field. TotalSlack is
    ''' in minutes, so 960 minutes on an 8-hour day gives 960 / 60 / 8 = 2 days; CInt rounds halves
    ''' to even, so 2.5 gives 2. An empty duration field counts as no value yet. Equal or larger
    ''' slack leaves both fields unchanged.
    ''' </summary>
    Public Sub addTotalSlack(ByVal endUID As Long, ByVal tagText As String)
        Dim existingValue As Integer

        Try
            Dim totalSlackDays As Integer
            totalSlackDays = CInt(ProjectApp.ActiveProject.Tasks.UniqueID(endUID).TotalSlack / 60 / ProjectApp.ActiveProject.HoursPerDay)

            If ProjectApp.ActiveProject.Tasks.UniqueID(endUID).GetField(lDurationFieldID) <> "" Then
                existingValue = CInt(ProjectApp.ActiveProject.Tasks.UniqueID(endUID).GetField(lDurationFieldID))
                If totalSlackDays < existingValue Then
                    ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lDurationFieldID, totalSlackDays)
                    ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lTraceFieldID, tagText)
                End If
            Else
                ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lDurationFieldID, totalSlackDays)
                ProjectApp.ActiveProject.Tasks.UniqueID(endUID).SetField(lTraceFieldID, tagText)

            End If

        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            bStopTrace = True
        End Try
    End Sub


    ''' <summary>
    ''' Accepts the trace field only if its name starts with Text, compared without regard to case.
    ''' StrComp returns a nonzero value on any mismatch, which VB treats as True, so an empty name
    ''' also fails and shows the message. On success, lTraceFieldID is read again straight from
    ''' Project, without the remapping in SafeFieldNameToFieldConst, and the field's attribute is
    ''' set to none.
    ''' </summary>
    Public Function Verify_Trace_Field() As Boolean
        Try
            Verify_Trace_Field = False

            If StrComp(Left(sTraceField, 4), "Text", vbTextCompare) Then
                Verify_Trace_Field = False
                Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Please identify a Trace Code Field for this schedule in your Settings Profile.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)

            Else

                lTraceFieldID = ProjectApp.FieldNameToFieldConstant(sTraceField)
                ProjectApp.CustomFieldProperties(lTraceFieldID, MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, MSProject.PjSummaryCalc.pjCalcNone, False, False)
                Verify_Trace_Field = True
            End If
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            Verify_Trace_Field = False
        End Try
    End Function

    ''' <summary>
    ''' Looks for predecessor links that other links already imply. For each task that has not
    ''' started and has at least two predecessors, every pair of its predecessors pt and tt is
    ''' tested with CheckCR(pt, tt). Example: task S has predecessors P and T, and P already leads
    ''' to T, so the P-to-S link is listed with P as From and S as To. At most one row is recorded
    ''' per pt. The results go to Excel; otherwise a message says none were found.
    ''' </summary>
    Public Sub RedundantLinkReport(ByVal bLimited As Boolean)
        Try
            If Verify_Trace_Field() = False Then Exit Sub

            'turn off screenupdating
            ViewModel.prepare()

            ixlCount = 0

            Dim pt, st, tt As Microsoft.Office.Interop.MSProject.Task
            Dim i As Integer
            Dim iPredCount As Integer
            Dim iMax As Integer
            Dim j As Integer
            Dim k As Integer
            Dim bThresholdReached As Boolean = False

            iMax = ProjectApp.ActiveProject.Tasks.Count

            ' Capacity is 10000 rows. More findings raise an index error that the Catch handles,
            ' and the Catch also calls end_prepare.
            ReDim xlArray(10000, ixlCols)

            i = 0
            For Each st In ProjectApp.ActiveProject.Tasks
                i = i + 1
                ViewModel.StatBar("Evaluating " & i & " of " & iMax)

                If Not st Is Nothing Then
                    If Not IsDate(st.ActualStart) Then
                        iPredCount = st.PredecessorTasks.Count
                        If iPredCount > 1 Then
                            ' Limited mode evaluates only the first iRLRPredThresh predecessors in
                            ' each loop. The clamped iPredCount is used only in the status text.
                            If bLimited And iPredCount > iRLRPredThresh Then iPredCount = iRLRPredThresh
                            j = 0
                            For Each pt In st.PredecessorTasks
                                j = j + 1
                                If bLimited Then
                                    If j > iRLRPredThresh Then
                                        Exit For
                                    End If
                                End If
                                k = 0
                                For Each tt In st.PredecessorTasks
                                    k = k + 1
                                    If bLimited Then
                                        If k > iRLRPredThresh Then
                                            Exit For
                                        End If
                                    End If
                                    ViewModel.StatBar("Evaluating " & i & " of " & iMax & " (" & j & ":" & iPredCount & "," & k & ":" & iPredCount & ")")
                                    ' A predecessor is never paired with itself.
                                    If pt.UniqueID <> tt.UniqueID Then
                                        If CheckCR(pt, tt) Then
                                            ixlCount = ixlCount + 1
                                            xlArray(ixlCount, ixlFromID) = pt.ID
                                            xlArray(ixlCount, ixlFromUID) = pt.UniqueID
                                            xlArray(ixlCount, ixlFromName) = pt.Name
                                            xlArray(ixlCount, ixlToID) = st.ID
                                            xlArray(ixlCount, ixlToUID) = st.UniqueID
                                            xlArray(ixlCount, ixlToName) = st.Name
                                            ' Limited mode stops the whole scan once
                                            ' iRLRCountThresh rows are recorded; both outer loops
                                            ' check bThresholdReached.
                                            If bLimited And ixlCount = iRLRCountThresh Then
                                                bThresholdReached = True
                                            End If
                                            ' One finding per pt is enough, so the scan moves on
                                            ' to the next pt.
                                            Exit For
                                        End If
                                    End If
                                Next
                                If bThresholdReached Then Exit For
                            Next
                        End If
                    End If
                End If
                If bThresholdReached Then Exit For
            Next

            If ixlCount <> 0 Then
                ' output to Excel
                Output_To_Excel()
            Else
                Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("No redundant links identified.", _title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
            End If

            'turn on screenupdating
            ViewModel.end_prepare()
            ViewModel.StatBar("")

            ' Shown after either outcome, but skipped when an exception reaches the Catch.
            Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Process Complete!", _title, MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)
        Catch ex As Exception
            _errorLogger.LogException(ex, False)
            ViewModel.end_prepare()
        End Try
    End Sub
End Class
End Namespace
