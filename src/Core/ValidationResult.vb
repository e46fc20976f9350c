' Reports the outcome of a validation as a validity flag plus optional message and shows that
' message in a warning box; Warning results stay valid, so callers must check Message as well as
' IsValid to tell them from Success.
Imports System.Windows

Namespace Core
Public Class ValidationResult
	Public Property IsValid() As Boolean
	Public Property Message() As String
	Public Shared Function Success() As ValidationResult
		Return New ValidationResult() With {
			.IsValid = True
		}
	End Function
	Public Shared Function Failure(message As String) As ValidationResult
		Return New ValidationResult() With {
			.IsValid = False,
			.Message = message
		}
	End Function
	Public Shared Function Warning(message As String) As ValidationResult
		Return New ValidationResult() With {
			.IsValid = True,
			.Message = message
		}
	End Function

	Public Sub Show(ByVal viewWindow As Window, ByVal windowTitle As String)
		Core.Message.ShowMessage(New ShowMessageBoxArgs(Message, windowTitle, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning), viewWindow)
	End Sub

	Public Function WarnUserAndGetResult(ByVal viewWindow As Window, ByVal windowTitle As String) As MessageBoxResult
		Dim messageArgs As New ShowMessageBoxArgs(Message, windowTitle, Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Warning)
		Core.Message.ShowMessage(messageArgs, viewWindow)
		' The Forms DialogResult converts to MessageBoxResult by numeric value, and Yes and No
		' carry the same numbers in both enums.
		Return messageArgs.Result
	End Function
End Class
End Namespace
