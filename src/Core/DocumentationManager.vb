Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Namespace Core
Public Class DocumentationManager
    Private Shared _instance As DocumentationManager
    Private _server As LocalDocumentationServer
    Private _documentationPath As String

    ''' <summary>
    ''' Created on first access. The path is resolved once, in the constructor, and afterwards
    ''' changes only when the user enters one in LaunchHelp.
    ''' </summary>
    Public Shared ReadOnly Property Instance As DocumentationManager
        Get
            If _instance Is Nothing Then
                _instance = New DocumentationManager()
            End If
            Return _instance
        End Get
    End Property

    Private Sub New()
        _documentationPath = GetDocumentationPath()
    End Sub

    ''' <summary>
    ''' Lookup order is the folder beside the assembly, then Program Files\Schedule Assistant. If
    ''' neither exists, the assembly-relative path is still returned, so LaunchHelp's existence
    ''' check prompts the user.
    ''' </summary>
    Private Function GetDocumentationPath() As String
        ' First try to find the documentation relative to the executing assembly
        Try
            Dim executingPath As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)

            ' Check development path
            Dim devPath As String = Path.Combine(executingPath, "Documentation", "site")

            ' Check deployment paths
            ' First check the original algorithm
            devPath = Path.Combine(executingPath, "Documentation", "site")
            If Directory.Exists(devPath) Then
                Return devPath
            End If

            ' Check Program Files
            Dim programFilesPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                                                              "Schedule Assistant",
                                                              "Documentation",
                                                              "site")
            If Directory.Exists(programFilesPath) Then
                Return programFilesPath
            End If
            Return Path.Combine(executingPath, "Documentation", "site")
        Catch ex As Exception
            ' If all else fails, try the original StartupPath location
            Return Path.Combine(Application.StartupPath, "Documentation", "site")
        End Try
    End Function

    Public Sub LaunchHelp(Optional anchorPath As String = "")
        Try
            ' Check documentation exists
            If Not Directory.Exists(_documentationPath) Then
                ' Try to find docs using a different approach - ask user for location
                Dim message As String = "The documentation files were not found in the expected location." & vbCrLf &
                                                "Please enter the path to the documentation folder or click Cancel to open online help:"

                ' Cancel returns an empty string, so Cancel and a blank entry both end the call
                ' here without opening any help.
                Dim userPath As String = InputBox(message, "Documentation Not Found", "")

                If String.IsNullOrWhiteSpace(userPath) Then
                    ' User clicked cancel
                    Return
                End If

                ' Update documentation path and try again
                _documentationPath = userPath.Trim()
                ' Repeats the prompt until the user enters an existing folder or cancels.
                LaunchHelp(anchorPath) ' Recursive call with new path
                Return
            End If

            ' StartDocumentationServer throws when it fails, which sends control to the Catch
            ' below and on to online help.
            If _server Is Nothing OrElse Not _server.IsRunning Then
                ' Start server if not running or not initialized
                StartDocumentationServer()
            End If

            ' Launch help URL with the given anchor
            Dim url As String = ""
            If _server IsNot Nothing AndAlso _server.IsRunning Then
                ' The trailing slash is trimmed and the anchor gets a leading one, so exactly one
                ' slash joins them. For example, "guide.html" becomes ServerUrl without its slash
                ' plus "/guide.html".
                url = $"{_server.ServerUrl.TrimEnd("/"c)}"
                If Not String.IsNullOrWhiteSpace(anchorPath) Then
                    If Not anchorPath.StartsWith("/") Then
                        anchorPath = "/" & anchorPath
                    End If
                    url &= anchorPath
                End If
                Process.Start(url)
            Else
                url = AddinModule.CurrentInstance.HELPURL
                If Not String.IsNullOrWhiteSpace(anchorPath) Then
                    ' Make sure to handle the "/" correctly between URL and anchor
                    url = $"{url.TrimEnd("/"c)}/{anchorPath.TrimStart("/"c)}"
                End If
                Process.Start(url)
            End If

        Catch ex As Exception
            ' The exception is logged first, then online help is tried. The user sees the message
            ' box only if that also fails.
            Dim errorLogger As New ErrorLogger(Nothing)
            errorLogger.LogException(ex)
            ' Fallback to online help if local server fails
            Try
                Dim url As String = AddinModule.CurrentInstance.HELPURL
                If Not String.IsNullOrWhiteSpace(anchorPath) Then
                    ' Make sure to handle the "/" correctly between URL and anchor
                    url = $"{url.TrimEnd("/"c)}/{anchorPath.TrimStart("/"c)}"
                End If
                Process.Start(url)
            Catch fallbackEx As Exception
                MessageBox.Show("Unable to launch help documentation. Please contact OBTEREL support.",
                                  "Help Documentation Error",
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Error)
            End Try
        End Try
    End Sub

    Private Sub StartDocumentationServer()
        Try
            ' The previous instance is stopped before a new one is created on port 8080.
            If _server IsNot Nothing Then
                _server.StopServer()
            End If

            ' Create new server instance with the documentation path
            _server = New LocalDocumentationServer(_documentationPath, 8080)

            ' A False result is turned into an exception. The Catch then rewraps it, copying only
            ' the message, not the exception object.
            If Not _server.Start() Then
                ' If server failed to start, set to nothing so we try again next time
                _server = Nothing
                Throw New Exception("Failed to start documentation server")
            End If
        Catch ex As Exception
            _server = Nothing
            Throw New Exception($"Could not start documentation server: {ex.Message}")
        End Try
    End Sub

    Public Sub StopDocumentationServer()
        ' Failures while stopping are ignored. If StopServer throws, _server keeps its old value.
        Try
            If _server IsNot Nothing Then
                _server.StopServer()
                _server = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' Helper method to check if documentation is available
    Public Function IsDocumentationAvailable() As Boolean
        ' Requires index.html at the root, not just the folder.
        Return Directory.Exists(_documentationPath) AndAlso
               File.Exists(Path.Combine(_documentationPath, "index.html"))
    End Function

    ' Helper method to get documentation path for display
    Public ReadOnly Property DocumentationPath As String
        Get
            Return _documentationPath
        End Get
    End Property
End Class
End Namespace
