' Holds the first and last IPv4 addresses of a scan; NetScan walks each octet separately from its
' start value to its end value.
Imports System.Net

Public Class PingRange
    Private _startRange As IPAddress
    Public Property StartRange() As IPAddress
        Get
            Return _startRange
        End Get
        Set(ByVal value As IPAddress)
            _startRange = value
        End Set
    End Property

    Private _endRange As IPAddress
    Public Property EndRange() As IPAddress
        Get
            Return _endRange
        End Get
        Set(ByVal value As IPAddress)
            _endRange = value
        End Set
    End Property

    Public Sub New(ByVal startRange As IPAddress, ByVal endRange As IPAddress)
        _startRange = startRange
        _endRange = endRange
    End Sub

    ''' <summary>
    ''' IPAddress(Long) takes the lowest byte as the first octet, so 1 gives 1.0.0.0.
    ''' </summary>
    Public Sub New(ByVal startRange As Long, ByVal endRange As Long)
        _startRange = New IPAddress(startRange)
        _endRange = New IPAddress(endRange)
    End Sub
End Class
