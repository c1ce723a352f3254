Imports System.Net
Imports System.Net.Sockets

Public Class NetworkComputerHelper

    ''' <summary>
    ''' The first IPv4 address of this computer that is not a loopback address, or 127.0.0.1 when
    ''' it has none.
    ''' </summary>
    Public Shared Function GetLocalIPAddress() As String
        Try
            For Each Address As IPAddress In Dns.GetHostEntry(Dns.GetHostName()).AddressList
                If Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(Address) Then Return Address.ToString
            Next
        Catch ex As Exception
        End Try
        Return IPAddress.Loopback.ToString
    End Function
End Class
