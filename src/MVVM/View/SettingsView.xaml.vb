' Hosts the settings window. On close, it offers to save a changed profile, then writes the
' profile name onto the host's active project as a string custom document property named
' "OSA_Profile".
Imports System.ComponentModel

Namespace MVVM.View
    Public Class SettingsView
        Private _viewModel As ViewModel.SettingsViewModel

        Public Sub New()
            InitializeComponent()
            _viewModel = New ViewModel.SettingsViewModel(Me)
            Me.DataContext = _viewModel
        End Sub

        Private Sub SettingsView_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
            If _viewModel.HasChanged = True Then
                ' The prompt has only Yes and No, so the window closes either way, and No just
                ' skips the save.
                Dim msg As New Core.ShowMessageBoxArgs("The current profile has unsaved changes. Do you want to save them now?", "Schedule Assistant Settings",
                                                        System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
                Core.Message.ShowMessage(msg, Me)
                If msg.Result = System.Windows.Forms.DialogResult.Yes Then
                    _viewModel.SaveCommand.Execute(Nothing)
                End If
            End If

            ' Runs on every close, whether or not anything was saved, and after the optional save,
            ' so it writes whatever ProfileName holds at that point.
            SetCustomDocumentProperty(AddinModule.CurrentInstance.HostApplication.ActiveProject, "OSA_Profile", _viewModel.ProfileName, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString)
        End Sub
    End Class
End Namespace
