' Backs a small dialog where the user types a numeric UID and looks it up. The find command checks
' that the text parses as a 64-bit integer, then passes the number to Common.SelectTaskUID. The
' close command closes the dialog. ViewWindow must be assigned before either command runs, because
' both use it.
Imports System.Windows.Controls
Imports ScheduleAssistant.Core

Namespace MVVM.ViewModel
    Public Class FindUidViewModel
        Inherits ObservableObject

        ''' <summary>
        ''' Used as the message box caption and passed to the lookup.
        ''' </summary>
        Private _title As String = "Find UID"

        Public Property ViewWindow As MVVM.View.FindUIDView

        Private _uidInput As String
        Public Property UidInput As String
            Get
                Return _uidInput
            End Get
            Set(value As String)
                _uidInput = value
                ' The notification lets a bound text box show the cleared value after a lookup.
                OnPropertyChanged(NameOf(UidInput))
            End Set
        End Property

        Private _findUidCommand As RelayCommand
        Public Property FindUidCommand As RelayCommand
            Get
                Return _findUidCommand
            End Get
            Set(value As RelayCommand)
                _findUidCommand = value
                OnPropertyChanged(NameOf(FindUidCommand))
            End Set
        End Property

        Private _closeCommand As RelayCommand
        Public Property CloseCommand As RelayCommand
            Get
                Return _closeCommand
            End Get
            Set(value As RelayCommand)
                _closeCommand = value
                OnPropertyChanged(NameOf(CloseCommand))
            End Set
        End Property

        Public Sub New()
            ' The command parameter is ignored.
            FindUidCommand = New RelayCommand(Sub(o) FindUid())
            CloseCommand = New RelayCommand(Sub(o) CloseForm())
        End Sub

        Private Sub CloseForm()
            ViewWindow.Close()
        End Sub

        Private Sub FindUid()
            Try
                Dim uid As Int64

                'UID must be a long integer. Couldn't find a property type to enforce that, so we test here...
                If Not Int64.TryParse(UidInput, uid) Then
                    ' Input such as "12.5", "abc", an empty string, or a number outside the Int64
                    ' range fails here, and the typed text is kept.
                    Message.ShowMessage(New ShowMessageBoxArgs("The UID must be a whole number.", _title,
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation), ViewWindow)
                    ViewWindow.txtUID.Focus()
                    Exit Sub
                End If

                ' Focus returns to the text box only on a False result. The input is cleared in
                ' either case.
                If Common.SelectTaskUID(uid, _title, ViewWindow) = False Then ViewWindow.txtUID.Focus()

                UidInput = ""
            Catch ex As Exception
                ' When an exception is logged, UidInput is left as it was.
                Dim err As New ErrorLogger(ViewWindow)
                err.LogException(ex, False)
            End Try
        End Sub

    End Class

End Namespace
