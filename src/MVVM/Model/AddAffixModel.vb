Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel
Imports MSP = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
    ''' <summary>
    ''' Prepends or appends the selected affixes to the names of the tasks selected in Project. Any
    ''' task whose new name would exceed 255 characters is skipped and listed.
    ''' </summary>
    Public Class AddAffixModel

        Private _title As String = "Add Affix"
        Private _ViewWindow As View.AddAffixView
        ''' <summary>
        ''' GetTotalAffix reads the entry for the switch being applied, so each switch used must
        ''' have a key here.
        ''' </summary>
        Private _AffixList As Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixViewModel.AddAffixData))

        Public Sub New(viewWindow As View.AddAffixView)
            Me.ViewWindow = viewWindow
        End Sub

        Public Property ViewWindow As View.AddAffixView
            Get
                Return _ViewWindow
            End Get
            Set
                _ViewWindow = Value
            End Set
        End Property

        Public Property AffixList As Dictionary(Of AffixSwitch, ObservableCollection(Of AddAffixViewModel.AddAffixData))
            Get
                Return _AffixList
            End Get
            Set
                _AffixList = Value
            End Set
        End Property

#Region "Apply Affix Methods"
        Public Sub ApplyAffix(switch As AffixSwitch)
            Dim objProject As MSP.Application = AddinModule.CurrentInstance.HostApplication
            Dim selectedTasks As MSP.Tasks = Nothing
            Dim currentTask As MSP.Task
            Dim affix As String = ""
            Dim resultMessage As String = ""
            Dim newName As StringBuilder
            ' If the method exits before the current mode is read, Finally sets calculation to
            ' automatic.
            Dim origCalc As MSP.PjCalculation = MSP.PjCalculation.pjAutomatic
            Dim tasksTooLong As List(Of AddAffixResultData) = Nothing
            Dim taskData As AddAffixResultData
            Dim taskCount As Integer = 0

            Try
                ' Validate the input and selected tasks
                If Not ValidateAndInitializeInputs(switch, affix, objProject, selectedTasks) Then
                    ' Exit Sub inside Try still runs Finally, which restores calculation and
                    ' screen updating.
                    Exit Sub
                End If

                If selectedTasks Is Nothing Then Exit Sub

                ' Store the initial state (Automatic or Manual calculation mode)
                origCalc = objProject.Calculation
                ' Manual calculation avoids a reschedule after each rename. Finally restores the
                ' saved mode even if a rename throws.
                objProject.Calculation = MSP.PjCalculation.pjManual

                ' Set screen updating to false for performance optimization
                objProject.ScreenUpdating = False

                ' Loop through selected tasks and apply the prefix to each task name
                For Each currentTask In selectedTasks
                    ' Blank rows in a Project selection come back as Nothing.
                    If currentTask IsNot Nothing Then

                        ' Add affix to current task name
                        newName = New StringBuilder()
                        Select Case switch
                            Case AffixSwitch.Prefix
                                newName.Append(affix)
                                newName.Append(currentTask.Name)

                            Case AffixSwitch.Suffix
                                newName.Append(currentTask.Name)
                                newName.Append(affix)

                        End Select

                        ' Checked per task. For example, a 250-character name with a 10-character
                        ' prefix is 260, so it is listed instead of renamed while other tasks are
                        ' still renamed.
                        If newName.Length > 255 Then

                            ' If prefix/suffix would put this task name over the limit, create an error data item
                            If tasksTooLong Is Nothing Then
                                tasksTooLong = New List(Of AddAffixResultData)
                            End If
                            taskData = New AddAffixResultData With {
                                .Task_ID = currentTask.ID,
                                .Task_UID = currentTask.UniqueID,
                                .Task_Name = currentTask.Name}

                            tasksTooLong.Add(taskData)

                        Else

                            ' Otherwise, apply the affix to the task name
                            taskCount += 1
                            currentTask.Name = newName.ToString

                        End If
                    End If
                Next

                ' All done. Display results to the user.
                If tasksTooLong Is Nothing Then

                    ' No errors
                    resultMessage = String.Format("All done. Updated {0} task names.", taskCount)

                Else

                    ' There were errors but also some successful task name changes
                    resultMessage = String.Format("The process finished, but the {0} could not be applied to the tasks below due the 255-character limit for Task Names.", switch.ToString.ToLower)
                    ' resultMessage stays set, so Finally shows it again in a message box after
                    ' this dialog closes.
                    Dim errorResultsWindow As New ErrorResultsView(resultMessage, _title & " Results", ViewWindow.Icon, tasksTooLong.Cast(Of Object).ToList, "OK", "Cancel") With {
                        .Owner = ViewWindow
                    }
                    errorResultsWindow.CancelButton.Visibility = Visibility.Hidden
                    errorResultsWindow.ShowDialog()
                End If

            Catch ex As Exception
                Dim logger As New ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            Finally

                ' Revert the calculation mode to its initial state
                objProject.Calculation = origCalc

                ' Revert screen updating to true
                objProject.ScreenUpdating = True

                ' Empty if the method stopped before the loop finished, so no summary is shown
                ' then.
                If Not String.IsNullOrEmpty(resultMessage) Then
                    Message.ShowMessage(New ShowMessageBoxArgs(resultMessage, _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information), ViewWindow)
                End If

            End Try

        End Sub

        ' Method to validate the affix text and get the selected tasks
        Private Function ValidateAndInitializeInputs(switch As AffixSwitch, ByRef affixToApply As String,
                                                     objProject As MSP.Application, ByRef selectedTasks As MSP.Tasks) As Boolean

            affixToApply = GetTotalAffix(switch)
            If affixToApply.Length = 0 Then
                ' Error message already displayed in GetTotalAffix method
                Return False
            End If

            Try
                ' ActiveSelection can throw when nothing is selected, so a throw and a Nothing
                ' result lead to the same message.
                selectedTasks = objProject.ActiveSelection.Tasks
                If selectedTasks Is Nothing Then Throw New Exception()
            Catch ex As Exception
                Message.ShowMessage(New ShowMessageBoxArgs("There are no actively selected tasks in Project. " &
                                                           $"Please select tasks to apply the {switch.ToString.ToLower} to.",
                                                           _title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Exclamation), ViewWindow)
                Return False
            End Try

            Return True

        End Function

        ' Helper method to build the total affix text (prefix or suffix) based on selected AddAffixData items
        Private Function GetTotalAffix(switch As AffixSwitch) As String
            Dim totalAffix As New StringBuilder
            Dim selectedObjectExists As Boolean = False
            Dim errorMessage As StringBuilder = Nothing

            Try

                ' Selected texts join in list order, e.g. "A-" then "01 " give "A-01 ".
                For Each item In AffixList.Item(switch)
                    If item.Selected Then
                        selectedObjectExists = True
                        totalAffix.Append(item.Text)

                        ' Only the combined affix is checked here. The task name is added to it
                        ' later in ApplyAffix.
                        If totalAffix.Length > 255 Then
                            errorMessage = New StringBuilder

                            errorMessage.Append(String.Format("The total length of the selected {0}es ", switch.ToString.ToLower))
                            errorMessage.Append("is greater than 255 characters and cannot be applied. ")
                            errorMessage.Append(String.Format("Try unchecking some selected {0}es.", switch.ToString.ToLower))
                        End If

                    End If
                Next

                If Not selectedObjectExists Then
                    ' Display an error message if no prefix is selected
                    errorMessage = New StringBuilder
                    errorMessage.Append(String.Format("Select at least one {0} to apply.", switch.ToString.ToLower))
                End If

                If errorMessage IsNot Nothing Then
                    Message.ShowMessage(New ShowMessageBoxArgs(errorMessage.ToString, _title,
                                    Forms.MessageBoxButtons.OK,
                                    Forms.MessageBoxIcon.Warning), ViewWindow)
                    ' An empty string is how callers learn the affix is invalid. The warning has
                    ' already been shown here.
                    Return ""
                End If

                Return totalAffix.ToString

            Catch ex As Exception
                Throw ex
            End Try

        End Function

#End Region

#Region "Inner Classes"

        ''' <summary>
        ''' Row type for the error dialog's list of tasks left unrenamed.
        ''' </summary>
        Public Class AddAffixResultData

            Public Property Task_ID As Long
            Public Property Task_UID As Long
            Public Property Task_Name As String

        End Class

#End Region

    End Class
End Namespace
