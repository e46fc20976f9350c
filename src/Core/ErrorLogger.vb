' Appends exception details to one error log file under the app data Logs folder, then tells the
' user where that file is. LogException writes a timestamped header for the outermost exception
' and then calls itself for each inner exception, indenting those fields with a tab. Only the call
' for the last exception in the chain writes the closing dash line and calls NotifyUser, so the
' user sees one notice per chain. If the log cannot be written, the write error is shown instead.
' The optional owner window parents both messages.
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32
Imports System.ComponentModel
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Windows
Imports System.Windows.Forms

Namespace Core
Public Class ErrorLogger
    Private _title As String = "Schedule Assisant Error"
    Private Const DASHES As String = "---------------------------------------------------"

    Private _ownerWindow As Window

    Private ReadOnly Property HasOwner As Boolean
        Get
            Return _ownerWindow IsNot Nothing
        End Get
    End Property

    Private ReadOnly Property LogDir As String
        Get
            Return IO.Path.Combine(Common.AppDataBasePath, "Logs")
        End Get
    End Property

    Private ReadOnly Property LogFileName As String
        Get
            Return "error_log.txt"
        End Get
    End Property

    Public Sub New(ByVal viewWindow As Window)
        _ownerWindow = viewWindow
    End Sub

    ''' <summary>
    ''' Callers leave innerExceptionRecurse False; only the recursive call sets it True. For an
    ''' exception with one inner exception, the file gets the header, the outer fields, the
    ''' tab-indented inner fields and then the closing dashes.
    ''' </summary>
    Public Sub LogException(ByVal logEx As Exception, Optional ByVal innerExceptionRecurse As Boolean = False)
        'Get or create logging dir
        If Not Directory.Exists(LogDir) Then
            Directory.CreateDirectory(LogDir)
        End If

        'Log file path
        Dim logFile As String = IO.Path.Combine(LogDir, LogFileName)

        ' Write the exception to the local log file
        Dim frame As StackFrame = New StackTrace(logEx, True).GetFrame(0)
        ' Frame 0 of the exception's trace is the method that threw it; "Unknown" covers
        ' exceptions whose trace has no frames.
        Dim method As String = If(frame?.GetMethod()?.Name, "Unknown")

        Dim msg As String = $"Message: {logEx.Message}"
        Dim src As String = $"Source: {logEx.Source}"
        Dim loc As String = $"Location: {method}"
        Dim trc As String = $"Stack Trace: {logEx.StackTrace}"

        If innerExceptionRecurse Then
            msg = $"{ControlChars.Tab}{msg}"
            src = $"{ControlChars.Tab}{src}"
            loc = $"{ControlChars.Tab}{loc}"
            trc = $"{ControlChars.Tab}{trc}"
        End If

        Try
            ' The True argument opens the file in append mode, so entries build up across runs.
            Using writer = New StreamWriter(logFile, True)
                If Not innerExceptionRecurse Then
                    writer.WriteLine(DASHES)
                    writer.WriteLine($"Error Occurred: {DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}") 'Print time with this error message
                    writer.WriteLine(DASHES)
                End If
                writer.WriteLine()
                writer.WriteLine(msg)
                writer.WriteLine(src)
                writer.WriteLine(loc)
                writer.WriteLine(trc)
                writer.WriteLine()

                ' The closing separator is written only after the innermost exception.
                If logEx.InnerException Is Nothing Then
                    writer.WriteLine(DASHES)
                    writer.WriteLine()
                End If
            End Using

            'If inner exception is not nothing, then recurse to print out the inner exception information for this error
            'We may have more than two levels of exception so recurse into the inner exception to catch all messages
            If Not logEx.InnerException Is Nothing Then
                ' This recursion runs after the Using block has closed the writer, so the nested
                ' call can reopen the same file for appending.
                LogException(logEx.InnerException, True)
            Else
                'If we are at the top most level of this exception, notify the user
                NotifyUser()
            End If

        Catch ex As Exception
            ' This also catches failures from NotifyUser or from an inner exception's write, since
            ' both run inside the Try.
            Message.ShowMessage(New ShowMessageBoxArgs(
                    $"An error was encountered, and the error log file could not be created. " &
                    $"Please contact OBTEREL support with the error details below:{ControlChars.NewLine}{ControlChars.NewLine}" &
                    $"Message: {ex.Message}",
                    _title,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error), _ownerWindow)
        End Try
    End Sub

    Public Sub NotifyUser()
        ' Get the error log file path
        Dim logFile As String = IO.Path.Combine(LogDir, LogFileName)

        Dim text As String = $"The Schedule Assistant encountered an unexpected error. " &
                    $"Please contact OBTEREL support with the error log file detailing this problem. " &
                    $"You can find it here: {ControlChars.NewLine}{ControlChars.NewLine}{logFile}"

        ' Topmost is cleared so an always-on-top owner cannot cover the message box; any error
        ' while doing so is ignored.
        If _ownerWindow IsNot Nothing Then
            Try
                _ownerWindow.Topmost = False
            Catch ex As Exception

            End Try
        End If

        Message.ShowMessage(New ShowMessageBoxArgs(text, _title, MessageBoxButtons.OK, MessageBoxIcon.Error), _ownerWindow)
    End Sub
End Class
End Namespace
