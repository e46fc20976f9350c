' Renames Microsoft Project tasks so that each whitespace-separated word starts with a capital
' letter, unless it matches a selected exclusion entry. TitleCaseText takes either every task in
' the active project or the current selection, cleans each name with RemoveInvalidWhitespace,
' capitalizes it with ApplyPascalCase (which uses CapitalizeChar), and writes it back through the
' view's dispatcher. Progress goes to the view model for each task, and the cancellation token is
' checked before each one. Calculation and screen updating are switched off during the run and
' restored in the Finally block.
Imports Microsoft.Office.Interop
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
    Public Class TitleCaseTextModel
        Private _title As String = "Adjust Text"
        Public Property ViewWindow As TitleCaseTextView
        Public Property ViewModel As TitleCaseTextViewModel
        ''' <summary>
        ''' Only entries with Selected set count, and they must match a whole word exactly,
        ''' including case. This must be assigned before TitleCaseText runs, because ApplyPascalCase
        ''' reads it for every word.
        ''' </summary>
        Public Property ExcludeList As ObjectModel.ObservableCollection(Of TitleCaseTextViewModel.TitleCaseExclusionData)
        Public Property AllTasks As Boolean
        Public Property SelectedTasks As Boolean

        Public Sub New(ByVal viewWindow As TitleCaseTextView,
                       ByVal viewModel As TitleCaseTextViewModel)
            Me.ViewWindow = viewWindow
            Me.ViewModel = viewModel
        End Sub

        Public Sub TitleCaseText(ByVal cancelToken As Threading.CancellationToken)
            Dim app As MSProject.Application = CType(AddinModule.CurrentInstance.HostApplication, MSProject.Application)
            Dim proj As MSProject.Project = If(app Is Nothing, Nothing, app.ActiveProject)
            Dim tsks As MSProject.Tasks = Nothing
            Dim msg As String = ""

            If proj Is Nothing Then
                msg = "There is no active project loaded."
                Message.ShowMessage(New ShowMessageBoxArgs(msg, _title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
                Exit Sub
            End If

            ' AllTasks is checked first, so it wins when both flags are set.
            If Me.AllTasks = True Then
                tsks = proj.Tasks
            ElseIf Me.SelectedTasks = True Then
                tsks = app.ActiveSelection.Tasks
            Else
                msg = "Select whether the Adjust Text should run against all tasks or the selected tasks in the schedule."
                Message.ShowMessage(New ShowMessageBoxArgs(msg, _title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation), ViewWindow)
                Exit Sub
            End If

            ' The user's calculation mode is saved here so the Finally block can restore it after
            ' switching to manual.
            Dim userCalc As MSProject.PjCalculation = app.Calculation

            Try
                Dim taskCount As Integer = tsks.Count
                Dim currTask As Integer = 1

                app.Calculation = MSProject.PjCalculation.pjManual
                app.ScreenUpdating = False

                ' Empty entries are skipped but still counted, so the progress text still reaches
                ' taskCount.
                For Each t As MSProject.Task In tsks
                    cancelToken.ThrowIfCancellationRequested()

                    ViewModel.UpdateProgress(currTask, taskCount, $"{currTask} of {taskCount} tasks adjusted")
                    currTask += 1

                    If t IsNot Nothing Then
                        Dim val As String = t.Name
                        val = RemoveInvalidWhitespace(val)
                        If Not String.IsNullOrWhiteSpace(val) Then
                            val = ApplyPascalCase(val)
                            ' The new name is written through the view's Dispatcher, so the change
                            ' runs on the window's thread even when this loop runs elsewhere.
                            ViewWindow.Dispatcher.Invoke(Sub() t.Name = val)
                        End If
                    End If
                Next

                ' msg is set only after the loop finishes, so a cancelled or failed run shows no
                ' completion message.
                msg = $"All done. {taskCount} adjustments made."
            Catch oce As OperationCanceledException
            Catch ex As Exception
                Dim logger As New Core.ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            Finally
                app.Calculation = userCalc
                app.ScreenUpdating = True
                ' Reporting 0 of 1 with empty text resets the progress display.
                ViewModel.UpdateProgress(0, 1, "")

                If Not String.IsNullOrEmpty(msg) Then
                    Message.ShowMessage(New ShowMessageBoxArgs(msg, _title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information), ViewWindow)
                End If
            End Try
        End Sub

        Private Function ApplyPascalCase(ByVal val As String) As String
            Try
                ' The captured whitespace runs are kept in the array, so Join writes the spaces
                ' and line breaks back as they were: "big\nbox" becomes "Big\r\nBox".
                Dim words() As String = Text.RegularExpressions.Regex.Split(val, "(\s+)")

                For i As Integer = 0 To words.Count - 1
                    ' Whitespace tokens also pass through here. They are left unchanged because
                    ' their first character is not a letter.
                    If Not ExcludeList.Any(Function(adjTxtData As TitleCaseTextViewModel.TitleCaseExclusionData) adjTxtData.Selected = True And adjTxtData.ExcludeText = words(i)) Then
                        If words(i).Length <> 0 Then 'This shouldnt be possible however I was getting a random index error.
                            ' A one-character word uses ToUpper, which handles any letter. Longer
                            ' words go through CapitalizeChar, which changes only a to z.
                            If words(i).Length = 1 Then
                                words(i) = words(i).ToUpper
                            Else
                                Dim c As Char = words(i).Substring(0, 1)
                                c = CapitalizeChar(c)
                                words(i) = c + words(i).Substring(1, words(i).Length - 1)
                            End If
                        End If
                    End If
                Next

                val = String.Join("", words)

                Return val
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Private Function CapitalizeChar(ByVal c As Object) As Char
            If Char.IsLetter(c) Then
                If c >= "a"c And c <= "z"c Then
                    ' The letter is shifted by 32 code points, so "b" (98) becomes 98 - 97 + 65 =
                    ' 66, which is "B".
                    Return ChrW(AscW(c) - 97 + 65)
                Else
                    Return c
                End If
            Else
                Return c
            End If
        End Function

        Private Function RemoveInvalidWhitespace(ByVal val As String) As String
            ' Non-breaking spaces become ordinary spaces and zero-width spaces are removed before
            ' trimming. Any other run of spaces or tabs within a line becomes one space.
            val = val.Replace(ChrW(160), " ").Replace(ChrW(8203), "")
            val = val.Trim
            val = Text.RegularExpressions.Regex.Replace(val, "[^\S\r\n]+", " ")
            ' Each run of line breaks becomes a single CRLF, which also removes blank lines:
            ' "a\r\n\r\nb" becomes "a\r\nb".
            val = Text.RegularExpressions.Regex.Replace(val, "[\r\n]+", vbCrLf)
            Return val
        End Function
    End Class
End Namespace
