Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Threading

Namespace Core
''' <summary>
''' Provides a minimal HTTP server for locally hosted documentation.
''' This server binds to localhost and only serves static files from a requested root directory.
''' </summary>
Public Class LocalDocumentationServer
    Private httpListener As HttpListener
    Private listenerThread As Thread
    Private rootPath As String
    ''' <summary>
    ''' serverRunning is written by Start and StopServer and read on the listener thread and in
    ''' accept callbacks, hence the lock.
    ''' </summary>
    Private serverRunningLock As New Object
    Private _serverRunning As Boolean = False
    Private Property serverRunning As Boolean
        Get
            SyncLock serverRunningLock
                Return _serverRunning
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock serverRunningLock
                _serverRunning = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Start may move this up to 100 above the requested value. ServerUrl reports the bound port
    ''' only after Start succeeds.
    ''' </summary>
    Private serverPort As Integer = 8080

    Public ReadOnly Property IsRunning As Boolean
        Get
            SyncLock serverRunningLock
                Return _serverRunning
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ServerUrl As String
        Get
            Return $"http://localhost:{Me.serverPort}/"
        End Get
    End Property

    Public Sub New(docsPath As String, Optional port As Integer = 8080)
        rootPath = Path.GetFullPath(docsPath)
        serverPort = port
    End Sub

    ''' <summary>
    ''' Starts the documentation server on the configured port, trying the following ports if needed.
    ''' Returns False if the server fails to start.
    ''' </summary>
    Public Function Start() As Boolean
        Try
            ' Try to start on the specified port, or increment if needed
            For portAttempt As Integer = serverPort To serverPort + 100
                If TryStartListener(portAttempt) Then
                    serverRunning = True
                    ' The flag must be True before the thread starts, because HandleRequests and
                    ' StartAccepting return at once while it is False.
                    listenerThread = New Thread(AddressOf HandleRequests)
                    listenerThread.IsBackground = True
                    listenerThread.Start()
                    Return True
                End If
            Next

            ' If we get here, all ports in range failed
            serverRunning = False
            Return False
        Catch
            ' If anything goes wrong, mark server as not running
            serverRunning = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attempts to start the listener on the specified port.
    ''' Returns True if successful, False otherwise.
    ''' </summary>
    Private Function TryStartListener(portToTry As Integer) As Boolean
        Dim listener As New HttpListener()
        ' HttpListener rejects a prefix that does not end with a slash.
        Dim prefix As String = $"http://localhost:{portToTry}/"
        listener.Prefixes.Add(prefix)

        ' Set timeouts to prevent hanging on manager calls
        ' These timeouts provide defense-in-depth if threading ever fails
        Try
            ' Set reasonable timeouts for dev documentation server
            listener.TimeoutManager.IdleConnection = TimeSpan.FromMinutes(10)
            listener.TimeoutManager.HeaderWait = TimeSpan.FromSeconds(30)
            listener.TimeoutManager.EntityBody = TimeSpan.FromMinutes(2)
            listener.TimeoutManager.DrainEntityBody = TimeSpan.FromSeconds(30)
        Catch
            ' Timeouts might not be available on all systems; continue without them
        End Try

        Try
            listener.Start()
            httpListener = listener
            ' serverPort changes only on success, so ServerUrl keeps the requested port if every
            ' attempt fails.
            serverPort = portToTry
            Return True
        Catch
            ' Clean up listener if start fails
            Try
                ' A listener that failed to start is closed before the next port is tried.
                listener.Close()
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops the documentation server and releases listener resources.
    ''' </summary>
    Public Sub StopServer()
        Try
            ' Signal shutdown to HandleRequests loop
            serverRunning = False

            ' Stop the listener to abort async operations
            ' This causes the pending BeginGetContext to unblock
            If httpListener IsNot Nothing Then
                Try
                    httpListener.Close()
                Catch
                End Try
            End If

            ' Join the listener thread; it should exit now that loop condition is false
            If listenerThread IsNot Nothing Then
                Try
                    ' The loop polls every 250 ms, so it normally exits well inside two seconds.
                    ' The thread is a background thread, so after a timeout it cannot keep the
                    ' process alive.
                    listenerThread.Join(TimeSpan.FromSeconds(2))
                Catch ex As Exception
                Finally
                    listenerThread = Nothing
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Starts accepting incoming connections asynchronously.
    ''' </summary>
    Private Sub StartAccepting()
        Try
            ' This check ends the accept chain. Once the server stops, no new BeginGetContext is
            ' posted.
            If Not serverRunning OrElse httpListener Is Nothing OrElse Not httpListener.IsListening Then
                Return
            End If

            httpListener.BeginGetContext(AddressOf OnContextReceived, Nothing)
        Catch ex As ObjectDisposedException
            ' Listener was closed; exit quietly on shutdown
        Catch ex As HttpListenerException
            ' Listener is not listening or was closed; exit quietly
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called when an HTTP context is received; begins the next accept and processes the request.
    ''' </summary>
    Private Sub OnContextReceived(ar As IAsyncResult)
        Dim context As HttpListenerContext = Nothing

        Try
            ' Check if listener is still valid before calling EndGetContext
            If httpListener Is Nothing Then Return
            ' Exceptions caused by Close return without posting another accept. Any other
            ' exception leaves context as Nothing and still posts one.
            context = httpListener.EndGetContext(ar)
        Catch ex As ObjectDisposedException
            ' Listener was closed during shutdown; exit quietly
            Return
        Catch ex As HttpListenerException
            ' Listener is not listening or was closed; exit quietly
            Return
        Catch ex As Exception
            ' Log if needed but don't throw - thread will exit
        End Try

        ' Requests are handled one at a time, because the next accept is posted only after this
        ' request completes. A slow file read therefore delays later requests.
        If context IsNot Nothing Then
            Try
                ' Process the request
                ProcessRequest(context)
            Catch ex As Exception
                ' If processing fails, try to send a 500 error
                Try
                    Serve500(context.Response, "Unexpected server error.")
                Catch
                    ' If we can't even send an error response, connection is likely dead; ignore
                End Try
            End Try
        End If

        ' Immediately start accepting the next request callback for the next connection
        StartAccepting()
    End Sub

    ''' <summary>
    ''' Main request handler thread. Starts accepting connections, then idles while the server runs.
    ''' The actual request handling happens asynchronously via BeginGetContext callbacks (StartAccepting/OnContextReceived/ProcessRequest).
    ''' This method exists primarily to start accepting and keep the listener thread alive until shutdown.
    ''' </summary>
    Private Sub HandleRequests()
        ' Start the first async accept; from this point on, requests are handled via callbacks
        StartAccepting()

        ' Keep the thread alive while the server runs
        ' Because accepting is async, this thread is mainly waiting for shutdown
        While serverRunning AndAlso httpListener Is Nothing = False AndAlso httpListener.IsListening
            ' This thread does nothing else; it only waits for shutdown or for the listener to
            ' stop.
            Thread.Sleep(250)
        End While
    End Sub

    ''' <summary>
    ''' Processes a request that has been accepted by StartAccepting/OnContextReceived.
    ''' This is the main request-to-file-serving logic that runs on background threads from ThreadPool.
    ''' </summary>
    Private Sub ProcessRequest(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response

        Try
            Dim requestedPath As String = request.Url.LocalPath
            If String.IsNullOrWhiteSpace(requestedPath) Then
                requestedPath = "/"
            End If

            ' Decoding comes before path resolution, so a ".." produced by decoding is normalized
            ' by GetFullPath before the root check runs.
            requestedPath = Uri.UnescapeDataString(requestedPath)
            Dim relativePath As String = requestedPath.TrimStart("/"c).Replace("/", "\")
            ' For example, with root C:\Docs, "/guide/a.html" resolves to C:\Docs\guide\a.html,
            ' while "/../x" resolves to C:\x and gets a 404.
            Dim candidatePath As String = Path.GetFullPath(Path.Combine(rootPath, relativePath))
            Dim rootFullPath As String = Path.GetFullPath(rootPath)

            If Not IsPathUnderRoot(candidatePath, rootFullPath) Then
                Serve404(response)
                Return
            End If

            ' A directory is served through its index.html; a directory without one gets a 404.
            If Directory.Exists(candidatePath) Then
                candidatePath = Path.Combine(candidatePath, "index.html")
            End If

            If File.Exists(candidatePath) Then
                ServeFile(response, candidatePath)
            Else
                Serve404(response)
            End If
        Catch ex As Exception
            Serve500(response, ex.Message)
        End Try
    End Sub

    Private Function IsPathUnderRoot(candidatePath As String, rootPath As String) As Boolean
        Try
            Dim fullCandidate As String = Path.GetFullPath(candidatePath)
            Dim fullRoot As String = Path.GetFullPath(rootPath)

            ' The trailing separator keeps a sibling with the same prefix out, so root C:\Docs
            ' does not admit C:\DocsOld\a.html. The second test admits the root itself.
            If Not fullRoot.EndsWith(Path.DirectorySeparatorChar) Then
                fullRoot &= Path.DirectorySeparatorChar
            End If

            Return fullCandidate.StartsWith(fullRoot, StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(fullCandidate, fullRoot.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub ServeFile(response As HttpListenerResponse, filePath As String)
        Try
            Dim extension As String = Path.GetExtension(filePath).ToLowerInvariant()
            response.StatusCode = 200
            response.ContentType = GetMimeType(extension)
            response.AddHeader("Cache-Control", "public, max-age=600")

            ' The whole file is read into memory, and ContentLength64 must be set before anything
            ' is written to the output stream.
            Dim buffer As Byte() = File.ReadAllBytes(filePath)
            response.ContentLength64 = buffer.Length

            ' Disposing the output stream completes the response.
            Using stream As Stream = response.OutputStream
                stream.Write(buffer, 0, buffer.Length)
            End Using
        Catch ex As Exception
            Serve500(response, ex.Message)
        End Try
    End Sub

    Private Sub Serve404(response As HttpListenerResponse)
        Dim message As String = "<html><body><h1>404 - File Not Found</h1></body></html>"
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(message)
        response.StatusCode = 404
        response.ContentType = "text/html"
        response.ContentLength64 = buffer.Length

        Using stream As Stream = response.OutputStream
            stream.Write(buffer, 0, buffer.Length)
        End Using
    End Sub

    Private Sub Serve500(response As HttpListenerResponse, errorMessage As String)
        Try
            Dim message As String = $"<html><body><h1>500 - Internal Server Error</h1><p>{errorMessage}</p></body></html>"
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(message)
            response.StatusCode = 500
            response.ContentType = "text/html"
            response.ContentLength64 = buffer.Length

            Using stream As Stream = response.OutputStream
                stream.Write(buffer, 0, buffer.Length)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' ServeFile passes the extension already lowercased, so only lowercase cases are needed.
    ''' Unknown extensions fall back to application/octet-stream.
    ''' </summary>
    Private Function GetMimeType([extension] As String) As String
        Select Case [extension]
            Case ".html", ".htm"
                Return "text/html"
            Case ".css"
                Return "text/css"
            Case ".js"
                Return "application/javascript"
            Case ".png"
                Return "image/png"
            Case ".jpg", ".jpeg"
                Return "image/jpeg"
            Case ".gif"
                Return "image/gif"
            Case ".svg"
                Return "image/svg+xml"
            Case ".ico"
                Return "image/x-icon"
            Case ".json"
                Return "application/json"
            Case ".xml"
                Return "application/xml"
            Case ".pdf"
                Return "application/pdf"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function
End Class
End Namespace
