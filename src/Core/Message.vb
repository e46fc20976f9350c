Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports Microsoft.Office.Interop

Namespace Core
    ''' <summary>
    ''' A collection of commonly called functions when displaying information to the user.
    ''' </summary>
    ''' <remarks>Moved to a module for ease of use.</remarks>
    Module Message

        ''' <summary>
        ''' Displays a message to the user.
        ''' </summary>
        ''' <remarks>Combines functionality of the MessageBox.Show() and Window.Show() functions.
        ''' Created to solve non-UI thread invokation of MessageBox.Show()</remarks>
        Public Sub ShowMessage(ByVal messageBoxArgs As ShowMessageBoxArgs, Optional viewWindow As Window = Nothing)

            ' Without a window there is no dispatcher to marshal to, so the box is shown on the
            ' calling thread with no owner. Either way the answer goes back through
            ' messageBoxArgs.Result, and callers read it from the same args object.
            If viewWindow Is Nothing Then

                ' No view was passed, just show the message box
                messageBoxArgs.Result = MessageBox.Show(messageBoxArgs.Message, messageBoxArgs.Title, messageBoxArgs.Buttons, messageBoxArgs.Icon)

            Else

                ' Marshall the call over to the UI thread
                viewWindow.Dispatcher.Invoke(Sub() messageBoxArgs.Result = MessageBox.Show(viewWindow, messageBoxArgs.Message, messageBoxArgs.Title, messageBoxArgs.Buttons, messageBoxArgs.Icon))
            End If

        End Sub

        ''' <summary>
        ''' Returns Nothing when the user cancels or picks a file whose name matches the active
        ''' project. Otherwise it returns the opened project. The picker starts in the active
        ''' project's folder, so an active project is required.
        ''' </summary>
        Public Function GetProjectFileFromUser(ByRef parentWindow As Window, ByVal projectApp As MSProject.Application, ByVal dialogTitle As String) As MSProject.Project

            Try

                ' Get user schedule-to-import
                Dim projectFile As String = GetUserFile(parentWindow, dialogTitle, "Microsoft Project Files (*.mpp)|*.mpp", 1, projectApp.ActiveProject.Path & "\")

                If projectFile = "" Then
                    Return Nothing
                Else

                    ' Only the file name is compared, not the full path, so a same-named file in
                    ' another folder is also refused.
                    If Path.GetFileName(projectFile) = projectApp.ActiveProject.Name Then
                        ShowMessage(New ShowMessageBoxArgs("The file selected has the same filename as the currently open schedule. " &
                                                           "Please select a different project file or rename one of the schedules.", dialogTitle, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Exclamation), parentWindow)
                        Return Nothing
                    Else
                        ' Open the selected file

                        ' Disable macros (project files could potentially contain a virus)
                        Dim _AutoSecSetting As Microsoft.Office.Core.MsoAutomationSecurity = projectApp.AutomationSecurity
                        ' Macros are forced off only for this open. The previous setting is saved
                        ' just above and put back right after FileOpenEx.
                        projectApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable

                        Try
                            ' The second argument opens the file read-only.
                            projectApp.FileOpenEx(projectFile, True)
                        Finally
                            ' Reset the automation security setting
                            projectApp.AutomationSecurity = _AutoSecSetting
                        End Try

                        ' The project is looked up by the same path that was opened.
                        Return projectApp.Projects(projectFile)

                    End If

                End If

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Gets a file from the user
        ''' </summary>
        Public Function GetUserFile(parentView As Window, title As String, fileFilter As String, filterIndex As Integer, Optional initialDir As String = "") As String

            ' Wraps the WPF window's handle so the Windows Forms dialog can take it as owner and
            ' stay modal to it.
            Dim handle As New Forms.NativeWindow()
            GetUserFile = ""

            ' Any failure, such as the window closing first, is swallowed and yields an empty
            ' string, the same as a cancel.
            Try

                ' The dialog is built and shown on the view's UI thread. Invoke blocks until the
                ' user closes it, so the result is set before this returns.
                parentView.Dispatcher.Invoke(Sub()

                                                 handle.AssignHandle(New WindowInteropHelper(parentView).Handle)
                                                 GetUserFile = ""

                                                 Using fileDialog As New Forms.OpenFileDialog()
                                                     ' Set dialog properties.
                                                     fileDialog.CheckFileExists = True
                                                     fileDialog.CheckPathExists = True
                                                     fileDialog.Title = title
                                                     fileDialog.Filter = fileFilter
                                                     fileDialog.FilterIndex = filterIndex
                                                     ' An empty initialDir leaves the starting folder up
                                                     ' to the dialog.
                                                     fileDialog.InitialDirectory = initialDir

                                                     ' Handle response.
                                                     If fileDialog.ShowDialog(handle) = Forms.DialogResult.OK Then
                                                         GetUserFile = fileDialog.FileName
                                                     End If

                                                 End Using
                                                 handle.ReleaseHandle()

                                             End Sub)
            Catch ex As Exception
                ' Closing window before this function finished
            End Try

        End Function

        ''' <summary>
        ''' Returns the chosen path, or an empty string on cancel or failure. initialFullFileName is
        ''' split into start folder and suggested name, e.g. C:\Plans\a.xml gives C:\Plans and
        ''' a.xml.
        ''' </summary>
        Public Function GetUserSaveFile(parentView As Window, title As String, fileFilter As String, filterIndex As Integer, Optional initialFullFileName As String = "") As String

            Dim handle As New Forms.NativeWindow()
            GetUserSaveFile = ""

            Try

                parentView.Dispatcher.Invoke(Sub()

                                                 Dim fileDialog As New Forms.SaveFileDialog()
                                                 ' Set dialog properties.
                                                 fileDialog.Title = title
                                                 fileDialog.Filter = fileFilter
                                                 fileDialog.FilterIndex = filterIndex

                                                 ' Check if an existing filename was provided
                                                 If Not String.IsNullOrEmpty(initialFullFileName) Then
                                                     fileDialog.InitialDirectory = Path.GetDirectoryName(initialFullFileName)
                                                     fileDialog.FileName = Path.GetFileName(initialFullFileName)
                                                 End If

                                                 ' Attempt to designate the dialog as owned by the parent window
                                                 handle.AssignHandle(New WindowInteropHelper(parentView).Handle)

                                                 ' Handle response.
                                                 If fileDialog.ShowDialog(handle) = Forms.DialogResult.OK Then
                                                     GetUserSaveFile = fileDialog.FileName
                                                 End If
                                                 handle.ReleaseHandle()
                                                 fileDialog.Dispose()

                                             End Sub)
            Catch ex As Exception
                ' Closing window before this function finished
            End Try

        End Function

        ''' <summary>
        ''' Gets a folder from the user and returns the path as a string.
        ''' </summary>
        ''' <param name="oParentForm">The parent form.</param>
        ''' <param name="sFolderDesc">The description shown i the dialog.</param>
        ''' <returns>The path as a string or empty string</returns>
        ''' <remarks>This is the best and working way to get a folder selection from the user. 
        ''' Many recent attempts using WindowsAPICodePack types have failed in multiple scenarios</remarks>
        Public Function GetUserFolder(ByRef oParentForm As Forms.Form, ByVal sFolderDesc As String) As String

            ' Unlike the pickers above, this does not go through a Dispatcher, so it must be
            ' called on the thread that owns oParentForm.
            Dim handle As Forms.NativeWindow = Forms.NativeWindow.FromHandle(oParentForm.Handle)

            GetUserFolder = ""

            Using folderDialog As New Forms.FolderBrowserDialog

                ' Set dialog properties.
                folderDialog.Description = sFolderDesc

                ' Handle response.
                If folderDialog.ShowDialog(handle) = Forms.DialogResult.OK Then
                    GetUserFolder = folderDialog.SelectedPath
                End If

            End Using

        End Function

    End Module

End Namespace
