' Carries one PingReply to PingComplete handlers; NetScan.Results sets Reply and raises the event
' on the control's thread.
Imports System.Net.NetworkInformation

Public Class NetScanCompletedEventArgs
    Inherits System.EventArgs

    Private _reply As PingReply
    Public Property Reply() As PingReply
        Get
            Return _reply
        End Get
        Set(ByVal value As PingReply)
            _reply = value
        End Set
    End Property
End Class
