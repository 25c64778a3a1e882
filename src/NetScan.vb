Imports System.Threading
Imports System.Net
Imports System.Net.NetworkInformation

''' <summary>
''' Each address gets its own thread, and at most 200 pings are outstanding at once.
''' </summary>
Public Class NetScan
    Inherits System.Windows.Forms.Control
    Public Event PingComplete As EventHandler(Of NetScanCompletedEventArgs)
    Public Event NetScanComplete As EventHandler(Of EventArgs)

    Private Const THREAD_COUNT As Integer = 200
    Private pingBlock As New Semaphore(0, THREAD_COUNT)

    Public Sub New()
        ' Reading Handle creates the window handle now. Worker threads can then Invoke onto the
        ' thread that built this control, and Invoke throws if there is no handle.
        Dim temp As IntPtr
        temp = MyBase.Handle
        ' The semaphore starts with no free slots, and this hands out all 200.
        pingBlock.Release(THREAD_COUNT)
    End Sub

    Public Sub Start(ByVal pr As PingRange)
        Dim thdMaxPing As New Thread(New ParameterizedThreadStart(AddressOf pingWorker_DoWork))
        ' This copies the range, so later changes to the caller's PingRange object do not alter
        ' this scan.
        thdMaxPing.Start(New PingRange(pr.StartRange, pr.EndRange))
    End Sub

    Private Sub pingWorker_DoWork(ByVal o As Object)
        Dim pr As PingRange = o
        Dim StartRange As Byte() = pr.StartRange.GetAddressBytes
        Dim EndRange As Byte() = pr.EndRange.GetAddressBytes
        Dim PingThreads As New LinkedList(Of Thread)
        For A As Integer = StartRange(0) To EndRange(0)
            For B As Integer = StartRange(1) To EndRange(1)
                For C As Integer = StartRange(2) To EndRange(2)
                    For D As Integer = StartRange(3) To EndRange(3)
                        ' This blocks while 200 pings hold slots.
                        pingBlock.WaitOne() ' Waits for a ping to release.
                        Dim thdPing As New Thread(New ParameterizedThreadStart(AddressOf DoPing))
                        thdPing.Start(New IPAddress(New Byte() {CByte(A), CByte(B), CByte(C), CByte(D)}))
                        PingThreads.AddLast(thdPing)
                    Next
                Next
            Next
        Next

        ' Every ping thread's Invoke returns before that thread ends, so joining them all raises
        ' NetScanComplete after every PingComplete.
        For Each p As Thread In PingThreads
            p.Join()
        Next

        Try
            Me.Invoke(New RaiseNetScanCompleteHandler(AddressOf RaiseNetScanComplete))
        Catch ex As InvalidOperationException
            ' The window was probably just closed before 
            ' the process could complete. DO NOT delete this catch
            ' statement. Even logging the exception is probably a good
            ' call, because someone closing a window before the process completes
            ' probably means the process took too long. 
        End Try
    End Sub

    Private Delegate Sub RaiseNetScanCompleteHandler()

    Private Sub RaiseNetScanComplete()
        RaiseEvent NetScanComplete(Me, New EventArgs())
    End Sub

    Private Sub DoPing(ByVal o As Object)
        Dim ip As IPAddress = o
        Dim p As New Ping
        Dim pr As PingReply = Nothing
        Try
            pr = p.Send(ip)
        Catch ex As PingException
            ' This address could not be pinged, so it has no reply to raise. Mono throws the
            ' SocketException itself instead of a PingException.
        Catch ex As Sockets.SocketException
        Finally
            p.Dispose()
        End Try
        ' The slot is freed before the UI call, so a slow PingComplete handler does not hold back
        ' the scan.
        pingBlock.Release() ' Releases one ping process for use
        If pr Is Nothing Then Return
        Try
            Me.Invoke(New PingResults(AddressOf Results), New Object() {pr})
        Catch ex As InvalidOperationException
            ' The window was probably just closed before 
            ' the process could complete. DO NOT delete this catch
            ' statement. Even logging the exception is probably a good
            ' call, because someone closing a window before the process completes
            ' probably means the process took too long. 
        End Try
    End Sub

    Protected Delegate Sub PingResults(ByVal pr As PingReply)

    Public Sub Results(ByVal pr As PingReply)
        Dim pcea As New NetScanCompletedEventArgs
        pcea.Reply = pr
        RaiseEvent PingComplete(Me, pcea)
    End Sub
End Class
