' Carries the text, title, buttons and icon for a message box request, with Result starting at
' None so the code that shows the box can record the user's choice.
Imports System.Windows.Forms

Namespace Core
Public Class ShowMessageBoxArgs
	Inherits EventArgs

	Public Property Message() As String
	Public Property Title() As String
	Public Property Buttons() As Windows.Forms.MessageBoxButtons
	Public Property Icon() As Windows.Forms.MessageBoxIcon
	Public Property Result() As Windows.Forms.DialogResult

	Public Sub New(message As String, title As String, buttons As Windows.Forms.MessageBoxButtons, icon As Windows.Forms.MessageBoxIcon)
		Me.Title = title
		Me.Buttons = buttons
		Me.Icon = icon
		Me.Result = Windows.Forms.DialogResult.None
		Me.Message = message

	End Sub
End Class
End Namespace
