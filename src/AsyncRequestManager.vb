' Tracks pending asynchronous HTTP requests by string Id and, when a native event reports a
' response for an Id, copies the response bytes out of unmanaged memory and passes them to the
' matching request. One shared instance from getInstance holds a dictionary guarded by a single
' lock, so registration and event handling never interleave. RegisterPendingRequest must run
' before the event for that Id arrives; otherwise the event is logged as orphaned and the handler
' returns 1.
Option Explicit On
Imports System.Runtime.InteropServices
Imports CylaTia.Protocols.HTTPMail.Response

Public Class AsyncRequestManager
    Private Declare Function GetEventResponseData Lib "HTTPMailLib.DLL" (ByVal Id As String, ByRef Response As IntPtr, ByRef ResponseLength As IntPtr, ByVal Flags As Integer) As Integer
    Private Declare Function FreeHTTPResponse Lib "HTTPMailLib.DLL" (ByVal Request As IntPtr) As Integer
    Private Shared _instance As AsyncRequestManager = Nothing

    Public Shared Function getInstance() As AsyncRequestManager
        ' Locking on the type object keeps two racing first callers from each creating an
        ' instance.
        SyncLock GetType(AsyncRequestManager)
            If _instance Is Nothing Then
                _instance = New AsyncRequestManager()
            End If
        End SyncLock
        Return _instance
    End Function

    Private Sub New()

    End Sub

    Private Sub Dispose()

    End Sub

    Private Requests As Dictionary(Of String, AsyncHttpRequest) = New Dictionary(Of String, AsyncHttpRequest)
    Private PendingRequestLock As Object = New Object()

    Public Sub RegisterPendingRequest(ByVal Id As String, ByVal Request As AsyncHttpRequest)
        SyncLock PendingRequestLock
            Try
                ' A duplicate Id makes Add throw; the error is only logged and the first
                ' registration stays.
                Requests.Add(Id, Request)
            Catch ex As Exception
                IISDebugWriter.WriteDebugString("Exception Occured when registering Request key: " & Id & ". Error = " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Public Function EventResponseHandler(ByVal Id As String) As Integer
        SyncLock PendingRequestLock
            Dim Result As Integer = 1
            If Requests.ContainsKey(Id) Then

                Dim ResponsePtr As IntPtr = New IntPtr()
                Dim ResponseLength As Integer
                Dim ResponseBuffer() As Byte = Nothing
                Dim Request As AsyncHttpRequest = Requests(Id)
                Dim GotData As Boolean = False
                Dim GetEventResponseDataResult As Integer = 0
                Try

                    ' Data counts as received only for a non-zero return together with a positive
                    ' length.
                    GetEventResponseDataResult = GetEventResponseData(Id, ResponsePtr, ResponseLength, 1)
                    If GetEventResponseDataResult <> 0 Then
                        If ResponseLength > 0 Then
                            ' The upper bound is length minus one, so a length of 512 gives
                            ' indices 0 to 511, exactly 512 bytes.
                            ReDim ResponseBuffer(ResponseLength - 1)
                            Marshal.Copy(ResponsePtr, ResponseBuffer, 0, ResponseLength)
                            GotData = True
                        End If
                    End If

                Catch ex As Exception
                    EventLog.WriteEntry("CylaTia", "EventResponseHandler incurred an error")
                    Throw ex
                Finally
                    ' The native buffer is released even if copying throws, because ResponseBuffer
                    ' already holds a managed copy.
                    FreeHTTPResponse(ResponsePtr)
                End Try

                If GotData Then
                    Result = Request.CompleteEventDrivenResponse(GetEventResponseDataResult, ResponseBuffer)
                    ' The entry is removed only after delivery, so an event without data leaves it
                    ' registered for a later event and returns 1.
                    Requests.Remove(Id)
                End If


            Else
                EventLog.WriteEntry("CylaTia", "Orphaned Key found: " & Id & ". Current Dictionary Length: " & Requests.Count)
            End If
            Return Result
        End SyncLock
    End Function

End Class
