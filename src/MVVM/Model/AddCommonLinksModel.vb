Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
''' <summary>
''' Links the tasks selected in the host application to the checked common links, reports failures,
''' and can remove the links it created.
''' </summary>
Public Class AddCommonLinksModel

#Region "Private Members and Related Public Properties"
    Private _title As String = "Add Common Links"

    Public Property ViewWindow As AddCommonLinksView

    'This is populated in the ViewModel and updated whenever the User marks a
    '  Common Link row as selected to apply.
    Public Property CommonLinkList As ObservableCollection(Of AddCommonLinksViewModel.AddCommonLinkData)

#End Region

#Region "Constructor"
    Public Sub New(viewWindow As AddCommonLinksView)
        Me.ViewWindow = viewWindow
    End Sub

#End Region

#Region "Apply Common Link"

    'Description:
    '
    '  Takes in the direction argument from the view model to determine if a 
    '  Predecessor link or Succcesor link will be applied from the selected tasks.
    '  Calls a validator function to ensure the application environment is 
    '  capable of applying links, then loops through each task in the selection
    '  to see which links need to be applied...avoiding duplicate task UIDs and
    '  the Common Link UID in the list in a relationship (either pred or succ) to
    '  the selected task. When a link can be applied, it creates a log item for
    '  whether the link application was successful or not. After all links have 
    '  been evaluated and applied as-able, the function checks the logs to determine
    '  if there are errors. It returns those to the user if so and assesses whether
    '  they want to undo the changes the application made.
    '
    'Parameters:
    '
    '  direction As CommonLinkApplyDirection - Enumeration to determine whether
    '    predecessor links or successor links are being applied from the slected 
    '    tasks.
    '
    Public Sub ApplyLink(direction As CommonLinkApplyDirection)

        Dim objProject As Microsoft.Office.Interop.MSProject.Application = AddinModule.CurrentInstance.HostApplication
        Dim activeProject As Microsoft.Office.Interop.MSProject.Project = objProject.ActiveProject
        Dim selectedTasks As Microsoft.Office.Interop.MSProject.Tasks = objProject.ActiveSelection?.Tasks
        ' Read before the Try so the Finally block always has a mode to restore, even when
        ' validation exits early.
        Dim currentKeyboardStart As PjCalculation = objProject.Calculation
        ' Filled by IsValidLink through ByRef for each task/link pair before it is used.
        Dim taskToLink As Task = Nothing
        Dim selectedLinks As New List(Of AddCommonLinksViewModel.AddCommonLinkData)
        Dim results As New List(Of LinkResultsData)

        Try

            ' This fills selectedLinks by reference. When it returns False, nothing has been
            ' linked and the calculation mode is unchanged.
            If Not IsValidEnvironment(objProject, activeProject, selectedTasks, selectedLinks) Then Exit Sub

            currentKeyboardStart = objProject.Calculation
            ' Manual calculation stops a recalculation after every single link. The Finally block
            ' restores the saved mode on every exit path.
            objProject.Calculation = PjCalculation.pjManual

            ' Every selected task is paired with every selected link. Each pair adds one result
            ' row, so 3 tasks and 2 links give 6 rows.
            For Each task As Task In selectedTasks

                For Each link In selectedLinks

                    'Skip if the link is invalid for some reason.
                    If Not IsValidLink(taskToLink, task, link, activeProject, results) Then Continue For

                    Try
                        If direction = 0 Then
                            task.LinkPredecessors(taskToLink, LinkTypeTextToEnum(link.SelectedLinkType))

                        ElseIf direction = CommonLinkApplyDirection.Successor Then
                            task.LinkSuccessors(taskToLink, LinkTypeTextToEnum(link.SelectedLinkType))
                        End If

                    Catch ex As Exception
                        ' A failed link is logged and the loop goes on to the next link instead of
                        ' stopping the whole run.
                        Dim logItem As LinkResultsData = GetResultData(task, link, False, "The task is already linked indirectly through another task chain.")
                        results.Add(logItem)
                        Continue For
                    End Try

                    Dim logItem2 As LinkResultsData = GetResultData(task, link, True, "Link applied successfully.")
                    results.Add(logItem2)

                Next

            Next

            'Handle failures in the results and return a message to the User.
            If results.Any(Function(t) t.Result = "FAIL") Then

                ' Sorting on the result text puts "FAIL" rows ahead of "SUCCESS" rows.
                results = results.OrderBy(Function(t) t.Result).ToList
                Dim msg As String = "The process could not apply the selected links to all the selected tasks. " &
                    "Please review the issues below and choose whether to Undo every created link " &
                    "or accept the entire link application as it is."

                Dim proceed = (New ErrorResultsView(msg, _title & " Results", _ViewWindow.Icon, results.Cast(Of Object).ToList, "OK", "Undo Changes") With {.Owner = _ViewWindow}).ShowDialog()

                ' Only links logged as SUCCESS are removed. Failed pairs never created anything.
                If Not proceed Then
                    UndoLinks(results, activeProject, direction)
                End If

            Else

                ' Reached only when every pair succeeded, so each link was added to each task.
                Dim msg As String = $"All done. Added {selectedLinks.Count} links to {selectedTasks.Count} tasks."
                Message.ShowMessage(New ShowMessageBoxArgs(msg, _title,
                                            MessageBoxButtons.OK, MessageBoxIcon.Information), _ViewWindow)
            End If


        Catch ex As Exception
            ' Unexpected errors are logged rather than thrown. The Finally block still restores
            ' calculation.
            Dim logger As New ErrorLogger(_ViewWindow)
            logger.LogException(ex, False)

        Finally
            If objProject IsNot Nothing Then objProject.Calculation = currentKeyboardStart
        End Try


    End Sub

#End Region

#Region "Private Validator Methods"

    Private Function IsValidEnvironment(ByRef objProject As Application, ByRef activeProject As Project, ByRef selectedTasks As Tasks, ByRef selectedLinks As List(Of AddCommonLinksViewModel.AddCommonLinkData)) As Boolean

        ' ActiveSelection?.Tasks gives Nothing when there is no selection.
        If selectedTasks Is Nothing Then

            Message.ShowMessage(New ShowMessageBoxArgs("There are no actively selected tasks.", _title,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning), _ViewWindow)
            Return False

        End If

        If activeProject Is Nothing OrElse activeProject.Tasks Is Nothing Then
            Message.ShowMessage(New ShowMessageBoxArgs("There is no active project.", _title,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning), _ViewWindow)
            Return False
        End If

        If Not CommonLinkList.Any(Function(t) t.Selected) Then
            Message.ShowMessage(New ShowMessageBoxArgs("There are no selected links selected to apply.", _title,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning), _ViewWindow)
            Return False
        End If

        ' Taken as a list, so later ticking in CommonLinkList does not change this run.
        selectedLinks = CommonLinkList.Where(Function(t) t.Selected).ToList

        'Link missing from current project...can't apply links to it. Ask the User to remove
        '  the UIDs for those links before proceeding. Common Links lacking UIDs can be linked 
        '  across projects...
        For Each link As AddCommonLinksViewModel.AddCommonLinkData In selectedLinks
            Try
                ' UniqueID throws for a UID that is not in the project. The run stops at the first
                ' missing UID, before any link is made.
                Dim uidTest As Task = activeProject.Tasks.UniqueID(link.UID)
            Catch ex As Exception
                Message.ShowMessage(New ShowMessageBoxArgs($"The Unique ID {link.UID} ('{link.Name}') does not exist in the current project. " &
                                                           "Please verify that the links in your list apply to your active schedule. " &
                                                           "If so, remove the Unique IDs that no longer exist from the selection and try again.",
                                                           _title, MessageBoxButtons.OK, MessageBoxIcon.Warning), _ViewWindow)
                Return False
            End Try
        Next

        Return True

    End Function

#End Region

#Region "Private Helper Methods"

    ''' <summary>
    ''' Checks one task/link pair. When the pair is valid, it sets taskToLink by reference.
    ''' Otherwise it logs exactly one FAIL row and returns False. Blank task rows arrive as Nothing.
    ''' </summary>
    Private Function IsValidLink(ByRef taskToLink As Task, task As Task, taskData As AddCommonLinksViewModel.AddCommonLinkData, activeProject As Project, results As List(Of LinkResultsData)) As Boolean

        If task Is Nothing Then
            Dim logItem As LinkResultsData = GetResultData(task, taskData, False, "Blank task rows cannot be linked.")
            results.Add(logItem)
            Return False
        ElseIf task.UniqueID = taskData.UID Then
            Dim logItem As LinkResultsData = GetResultData(task, taskData, False, "The task cannot link to itself.")
            results.Add(logItem)
            Return False
        ElseIf Split(task.UniqueIDPredecessors & "," & task.UniqueIDSuccessors, ",").Select(Function(s) New String(s.Trim().TakeWhile(Function(c) Char.IsDigit(c)).ToArray())).Contains(CStr(taskData.UID)) Then
            Dim logItem As LinkResultsData = GetResultData(task, taskData, False, "The task is already linked directly.")
            results.Add(logItem)
            Return False
        End If

        Try
            ' taskToLink is only assigned when the lookup succeeds.
            taskToLink = activeProject.Tasks.UniqueID(taskData.UID)
        Catch ex As Exception
            Dim logItem As LinkResultsData = GetResultData(task, taskData, False, "The link does not exist in the active project.")
            results.Add(logItem)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' For successor runs, the link is removed from the common task's predecessors. This is the
    ''' same relationship the successor link made, seen from the other side.
    ''' </summary>
    Private Sub UndoLinks(results As List(Of LinkResultsData), activeProject As Project, direction As CommonLinkApplyDirection)

        Dim successResults As IEnumerable(Of LinkResultsData) = results.Where(Function(t) t.Result = "SUCCESS")
        Dim tasksTbl As Tasks = activeProject.Tasks
        Dim task As Task

        If successResults IsNot Nothing AndAlso
                successResults.Count <> 0 AndAlso
                tasksTbl IsNot Nothing AndAlso
                activeProject.Tasks.Count <> 0 Then

            For Each item As LinkResultsData In successResults
                Try
                    task = tasksTbl.UniqueID(item.Task_UID)
                    Dim linkTask As Task = tasksTbl.UniqueID(item.Link_UID)

                    If direction = 0 Then
                        task.UnlinkPredecessors(linkTask)
                    Else
                        linkTask.UnlinkPredecessors(task)

                    End If

                Catch ex As Exception
                    'Skip items that were removed by the User, etc
                    'Or if they no longer exist.
                    Continue For
                End Try
            Next

        End If

    End Sub

    ''' <summary>
    ''' Builds one results row. A Nothing task gets -1 IDs and a placeholder name so blank rows can
    ''' still be listed.
    ''' </summary>
    Private Function GetResultData(task As Task, taskToLink As AddCommonLinksViewModel.AddCommonLinkData, success As Boolean, text As String) As LinkResultsData

        Dim resultItem As New LinkResultsData

        If success Then
            resultItem.Result = "SUCCESS"
        Else
            resultItem.Result = "FAIL"
        End If

        resultItem.Error_Text = text
        resultItem.Link_ID = taskToLink.ID
        resultItem.Link_UID = taskToLink.UID
        resultItem.Link_Name = taskToLink.Name

        If task Is Nothing Then
            resultItem.Task_ID = -1
            resultItem.Task_UID = -1
            resultItem.Task_Name = "Blank task row."
        Else
            resultItem.Task_ID = task.ID
            resultItem.Task_UID = task.UniqueID
            resultItem.Task_Name = task.Name
        End If

        Return resultItem

    End Function

    ''' <summary>
    ''' Turns the two-letter link type text from the list into the interop enum.
    ''' </summary>
    Private Function LinkTypeTextToEnum(typeText As String) As PjTaskLinkType

        Select Case typeText
            Case "FS"
                Return PjTaskLinkType.pjFinishToStart
            Case "FF"
                Return PjTaskLinkType.pjFinishToFinish
            Case "SS"
                Return PjTaskLinkType.pjStartToStart
            Case "SF"
                Return PjTaskLinkType.pjStartToFinish
        End Select

        'Default to FS if the Link Type isn't found...
        Return PjTaskLinkType.pjFinishToStart

    End Function

    ''' <summary>
    ''' One row of the results grid. Result holds "SUCCESS" or "FAIL", and both the failure check
    ''' and the undo match those exact strings.
    ''' </summary>
    Public Class LinkResultsData

        Public Property Result As String
        Public Property Task_ID As Long
        Public Property Task_UID As Long
        Public Property Task_Name As String
        Public Property Error_Text As String
        Public Property Link_ID As Long
        Public Property Link_UID As Long
        Public Property Link_Name As String

    End Class

#End Region

End Class
End Namespace
