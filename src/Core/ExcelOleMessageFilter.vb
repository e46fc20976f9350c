Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Core

    ''' <summary>
    ''' COM message filter for calls made into Excel from this thread. Calls Excel rejects as busy
    ''' are retried instead of failing at once. Register and Revoke act on the calling thread's
    ''' filter, so both must run on the same STA thread.
    ''' </summary>
    Public Class ExcelOleMessageFilter
        Implements IOleMessageFilter

        ' Declaration for registering the OLE message filter
        Private Declare Function CoRegisterMessageFilter Lib "Ole32.dll" (newFilter As IOleMessageFilter, ByRef oldFilter As IOleMessageFilter) As Integer

        ' Variables for managing HWND and the Excel application object
        Private _isUpdatingHwnd As Boolean
        ''' <summary>
        ''' Refreshed about once a second from Excel's active window. Zero means no window is known,
        ''' which makes MessagePending answer 1.
        ''' </summary>
        Private _excelAppHwnd As IntPtr
        Private _excelApplication As Microsoft.Office.Interop.Excel.Application
        Private _cancellationTokenSource As CancellationTokenSource

        Public Property ExcelApplication As Microsoft.Office.Interop.Excel.Application
            Get
                Return _excelApplication
            End Get
            Set(value As Microsoft.Office.Interop.Excel.Application)
                ' A new application refreshes the handle at once rather than waiting for the next
                ' tick.
                _excelApplication = value
                If value IsNot Nothing Then
                    UpdateHwnd()
                End If
            End Set
        End Property

        ' Constructor that initializes the Excel application object
        Public Sub New(excelApp As Microsoft.Office.Interop.Excel.Application)
            _excelApplication = excelApp
        End Sub

        ' Registers the message filter
        Public Sub Register()
            Dim newFilter As IOleMessageFilter = Me
            Dim oldFilter As IOleMessageFilter = Nothing

            ' Check if the current thread is an STA thread before registering
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
                ' Register the message filter
                CoRegisterMessageFilter(newFilter, oldFilter)

                ' Initialize cancellation token source
                _cancellationTokenSource = New CancellationTokenSource()

                ' Start periodically updating HWND
                StartPeriodicHwndUpdate()
            Else
                ' CoRegisterMessageFilter only applies to single-threaded apartments, so an MTA
                ' caller fails here instead of silently running without a filter.
                Throw New COMException("Unable to register message filter because the current thread apartment state is not STA.")
            End If
        End Sub

        ' Revokes the message filter
        Public Sub Revoke()
            Dim oldFilter As IOleMessageFilter = Nothing

            ' Revoke the message filter
            CoRegisterMessageFilter(Nothing, oldFilter)
            StopPeriodicHwndUpdate()
        End Sub

        ' Interface method for handling incoming calls
        Private Function IOleMessageFilter_HandleInComingCall(dwCallType As Integer, hTaskCaller As IntPtr, dwTickCount As Integer, lpInterfaceInfo As IntPtr) As Integer Implements IOleMessageFilter.HandleInComingCall
            ' 0 is SERVERCALL_ISHANDLED, so every incoming call is accepted.
            Return 0
        End Function

        ' Interface method for handling retried rejected calls
        Private Function IOleMessageFilter_RetryRejectedCall(hTaskCallee As IntPtr, dwTickCount As Integer, dwRejectType As Integer) As Integer Implements IOleMessageFilter.RetryRejectedCall
            Dim result As Integer = 0I
            ' 2 is SERVERCALL_RETRYLATER. Returning 100 asks COM to wait 100 ms and retry, with no
            ' cap, so a busy Excel is retried until it accepts. Any other rejection returns -1,
            ' which cancels the call and makes it fail in the caller.
            If (dwRejectType = 2I) Then
                ' flags = SERVERCALL_RETRYLATER.

                ' Retry the thread call immediately if return >= 0 & 
                ' <100.
                result = 100I
            Else
                ' Too busy; cancel call.
                result = -1I
            End If

            Return result
        End Function

        ' Interface method for handling pending messages
        Private Function IOleMessageFilter_MessagePending(hTaskCallee As IntPtr, dwTickCount As Integer, dwPendingType As Integer) As Integer Implements IOleMessageFilter.MessagePending
            Dim result As Integer = 0

            ' Adjust the timeout value as needed
            Dim TIMEOUT As Integer = 30000I

            ' Under 30,000 ms since the call began this returns 2 (PENDINGMSG_WAITDEFPROCESS), and
            ' after that 0 (PENDINGMSG_CANCELCALL). When no Excel window is known, or on re-entry,
            ' it returns 1 (PENDINGMSG_WAITNOPROCESS).
            If Not _isUpdatingHwnd AndAlso _excelAppHwnd <> IntPtr.Zero Then
                _isUpdatingHwnd = True

                Try

                    If dwTickCount < TIMEOUT Then
                        ' Continue waiting.
                        result = 2
                    Else
                        result = 0 ' Timeout
                    End If

                Finally
                    _isUpdatingHwnd = False
                End Try
            Else
                result = 1 ' Cannot handle messages during this time
            End If

            Return result
        End Function

        ' Stops the periodic HWND update
        Public Sub StopPeriodicHwndUpdate()
            ' Calling this before Register does nothing. The delay takes no token, so the loop
            ' ends up to one second after cancellation.
            _cancellationTokenSource?.Cancel()
        End Sub

        ' Updates the HWND property based on the active window of the Microsoft Excel application instance
        Private Sub UpdateHwnd()
            If _excelApplication IsNot Nothing Then
                Try
                    If _excelApplication Is Nothing OrElse _excelApplication.ActiveWindow Is Nothing Then
                        _excelAppHwnd = IntPtr.Zero
                    Else
                        Try
                            ' ActiveWindow.Hwnd might be "Nothing" if the COMException catch block
                            ' occurs while the ExcelOleMessageFilter class is being disposed of.
                            _excelAppHwnd = CType(_excelApplication.ActiveWindow.Hwnd, IntPtr)

                        Catch ex As Exception
                            _excelAppHwnd = IntPtr.Zero
                        End Try
                    End If

                Catch ex As COMException
                End Try
            End If
        End Sub

        ' Periodically updates the HWND at a specified interval
        Public Async Sub StartPeriodicHwndUpdate()
            ' Register does not await this. The loop polls once a second until the token is
            ' cancelled.
            _cancellationTokenSource = New CancellationTokenSource()
            Try
                While Not _cancellationTokenSource.Token.IsCancellationRequested
                    UpdateHwnd()
                    Await Task.Delay(1000)
                End While
            Catch ex As TaskCanceledException
            End Try
        End Sub

    End Class

End Namespace
