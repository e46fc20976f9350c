' Drives Microsoft Project through its interop Application to put date constraints on milestone
' tasks and to remove them again, reporting progress to the view model and problems in message
' boxes owned by the view window. Both public operations first call CheckView, then gather tasks
' with GetMilestoneTasks, which filters on the configured milestone field and reads the selected
' rows. SetMajorEvents copies each task's target date into its constraint under the configured
' type; ReleaseMajorEvents resets each task to As Soon As Possible. The constructor leaves
' Settings unset, and it must be assigned before either operation.
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.WindowsAPICodePack

Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel


Namespace MVVM.Model


    Public Class SetReleaseMajorEventsModel


#Region "Commands"
#End Region

#Region "Members"

        Private _ViewWindow As SetReleaseMajorEventsView
        Private _ViewModel As SetReleaseMajorEventsViewModel
        Private _ProjectApp As Application
        ''' <summary>
        ''' Supplies the milestone, target-date and constraint-type fields; if it is Nothing or
        ''' invalid, SetMajorEvents stops with a prompt.
        ''' </summary>
        Private _Settings As SetReleaseMajorEventsViewModel.SetReleaseMajorEventsSettings
        Private _title As String = "Set/Release Milestones"
        ''' <summary>
        ''' Name of the Project filter that is created or overwritten on every GetMilestoneTasks
        ''' call.
        ''' </summary>
        Private _myFilter As String = "Set Release Milestones Filter"


        Public Property ViewWindow() As SetReleaseMajorEventsView
            Get
                Return _ViewWindow
            End Get
            Set(ByVal value As SetReleaseMajorEventsView)
                _ViewWindow = value
            End Set
        End Property

        Public Property ViewModel() As SetReleaseMajorEventsViewModel
            Get
                Return _ViewModel
            End Get
            Set(ByVal value As SetReleaseMajorEventsViewModel)
                _ViewModel = value
            End Set
        End Property

        Public Property ProjectApp() As Application
            Get
                Return _ProjectApp
            End Get
            Set(ByVal value As Application)
                _ProjectApp = value
            End Set
        End Property

        Public Property Settings() As SetReleaseMajorEventsViewModel.SetReleaseMajorEventsSettings
            Get
                Return _Settings
            End Get
            Set(ByVal value As SetReleaseMajorEventsViewModel.SetReleaseMajorEventsSettings)
                _Settings = value
            End Set
        End Property

#End Region

        Public Sub New(ByVal viewWindow As SetReleaseMajorEventsView, ByVal viewModel As SetReleaseMajorEventsViewModel,
                       ByVal objProject As Application)
            Me.ViewWindow = viewWindow
            Me.ViewModel = viewModel

            Me.ProjectApp = objProject
        End Sub

#Region "Public Function"

        ''' <summary>
        ''' Checks run in order (settings, view, task list), and each one ends the call with a
        ''' message; only after all three pass is calculation switched off and each task
        ''' constrained.
        ''' </summary>
        Public Sub SetMajorEvents()

            If Me.Settings Is Nothing OrElse Not Me.Settings.IsValid Then
                Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "Please fill in the required settings for 'Milestone Field', 'Set to Target Date', and 'Set to Constraint Type'.",
                        _title, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Exclamation), Me.ViewWindow)

                Return
            End If

            If CheckView() = False Then
                Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "Project must have a task view loaded to use this utility. Please set the top pane of Project to a task based view and try again.",
                        _title,
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation),
                    Me.ViewWindow)
                Return
            End If

            Dim oProgressText As String
            Dim oTasks As List(Of Task) = GetMilestoneTasks()
            If oTasks Is Nothing OrElse oTasks.Count = 0 Then
                Message.ShowMessage(
                    New ShowMessageBoxArgs(
                        "There are no milestone tasks. Please check your Milestone Field to ensure at least one task has a value.",
                        _title,
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation),
                    Me.ViewWindow)
                Return
            End If

            ' Calculation is set to manual so Project does not recalculate after every constraint
            ' change; Finally puts the saved mode back even when the loop throws.
            Dim _origCalcState As PjCalculation = Me.ProjectApp.Calculation
            Me.ProjectApp.Calculation = PjCalculation.pjManual

            Try

                ' iCount is the last index, so 3 tasks run idx 0 to 2 and report 1 of 3, 2 of 3, 3
                ' of 3. Progress is reported before the skip checks, so skipped tasks still
                ' advance it.
                Dim iCount As Integer = oTasks.Count - 1

                For idx As Integer = 0 To iCount
                    oProgressText = String.Format("{0} of {1} milestones set.", idx + 1, iCount + 1)
                    Me.ViewModel.UpdateProgress(idx + 1, iCount + 1, oProgressText)

                    Dim oTask As Task = oTasks.Item(idx)
                    If oTask Is Nothing Then Continue For

                    ' Summary tasks are skipped with one message box per task, so several such
                    ' tasks produce several prompts.
                    If oTask.Summary Then
                        Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            $"You cannot constrain a summary task. Task ID {oTask.ID} will be skipped.",
                            _title,
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation),
                        Me.ViewWindow)

                        Continue For
                    End If

                    ' The target field comes back as text; IsDate decides whether it can become a
                    ' constraint date, and tasks whose text is not a date are skipped with a
                    ' message.
                    Dim oTargetDate As String = oTask.GetField(Me.Settings.TargetDateFieldId)

                    If Not IsDate(oTargetDate) Then
                        Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            $"Each task must have a valid target date to set. Task ID {oTask.ID} will be skipped.",
                            _title,
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation),
                        Me.ViewWindow)

                        Continue For
                    End If

                    oTask.ConstraintType = Me.Settings.ConstraintTypeText
                    oTask.ConstraintDate = oTargetDate

                Next
            Catch ex As Exception
                ' Any error stops the remaining tasks and is logged against the view window, not
                ' rethrown.
                Dim er As New ErrorLogger(Me.ViewWindow)
                er.LogException(ex, False)
            Finally
                ' A failure while restoring calculation is swallowed, so it cannot replace the
                ' outcome of the loop.
                Try
                    ProjectApp.Calculation = _origCalcState
                Catch ex As Exception
                    ' Do nothing.
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Does not check Settings itself; if Settings is Nothing, GetMilestoneTasks throws and the
        ''' Catch below logs it. Calculation mode is left unchanged here, and summary tasks are not
        ''' skipped.
        ''' </summary>
        Public Sub ReleaseMajorEvents()


            Try
                If CheckView() = False Then
                    Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            "Project must have a task view loaded to use this utility. Please set the top pane of Project" & _
                            " to a task based view and try again.",
                            _title, System.Windows.Forms.MessageBoxButtons.OK,
                            System.Windows.Forms.MessageBoxIcon.Exclamation), Me.ViewWindow)
                    Return
                End If

                Dim oTasks As List(Of Task) = GetMilestoneTasks()
                If oTasks Is Nothing OrElse oTasks.Count = 0 Then
                    Message.ShowMessage(
                        New ShowMessageBoxArgs(
                            "There are no milestone tasks. Please check your Milestone Field to ensure at least one task has a value.",
                            _title,
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation),
                        Me.ViewWindow)
                    Return
                End If

                ' Progress is reported after each task is released, counting from 1 up to the task
                ' total.
                Dim iProgress As Integer = 1
                Dim iTotal As Integer = oTasks.Count
                For Each oTask As Task In oTasks
                    oTask.ConstraintType = "As Soon As Possible"

                    Dim oProgressText As String = String.Format("{0} of {1} milestones released.", iProgress, iTotal)
                    Me.ViewModel.UpdateProgress(iProgress, iTotal, oProgressText)
                    iProgress += 1

                Next

            Catch ex As Exception
                Dim er As New ErrorLogger(Me.ViewWindow)
                er.LogException(ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Rebuilds the filter to keep tasks whose milestone field is not empty, applies it,
        ''' selects the whole sheet and returns the selected tasks without Nothing entries. It
        ''' returns Nothing when the selection has no task collection, rethrows any error, and
        ''' leaves the filter applied in Project.
        ''' </summary>
        Private Function GetMilestoneTasks() As List(Of Task)
            Dim oTasks = New List(Of Task)
            Try
                AddinModule.CurrentInstance.InitializeProject()
                ' The three True arguments are TaskFilter, Create and OverwriteExisting, so a task
                ' filter with this name is created or replaced each time; the field constant is
                ' converted to the field name the filter expects.
                ProjectApp.FilterEdit(_myFilter, True, True, True,
                                                     FieldName:=ProjectApp.FieldConstantToFieldName(Me.Settings.MajorEventFieldId),
                                                     Test:="does not equal", Value:="")
                ProjectApp.FilterApply(_myFilter)
                ' Selecting the whole sheet makes ActiveSelection.Tasks cover every row the filter
                ' left visible.
                ProjectApp.SelectSheet()

                Dim oSelection As Tasks = ProjectApp.ActiveSelection.Tasks

                If oSelection Is Nothing Then Return Nothing

                For Each oTask In oSelection
                    If Not oTask Is Nothing Then oTasks.Add(oTask)
                Next
            Catch ex As Exception
                Throw ex
            End Try
            Return oTasks
        End Function

        ''' <summary>
        ''' Returns True only when the active window's top pane shows a task sheet or Gantt screen,
        ''' and then activates that pane and selects a row, so later selection calls act on it. Any
        ''' interop error counts as no task view.
        ''' </summary>
        Private Function CheckView() As Boolean
            Try
                If Me.ProjectApp.ActiveWindow.TopPane.View.Screen = PjViewScreen.pjTaskSheet Or
                    Me.ProjectApp.ActiveWindow.TopPane.View.Screen = PjViewScreen.pjGantt Then
                    ' View is a table based view.
                    Me.ProjectApp.WindowActivate(TopPane:=True)
                    Me.ProjectApp.SelectRow(Row:=0)
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region
    End Class
End Namespace
