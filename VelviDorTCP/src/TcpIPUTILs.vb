''' <summary>
''' Gives a connected TcpClient's remote end as an IPEndPoint.
''' </summary>
Public Class TcpIPUTILs
  Public Shared Function RemoteAddressInfoFromTCPClient(ByVal Tcp As TcpClient) As IPEndPoint
    Return DirectCast(Tcp.Client.RemoteEndPoint, IPEndPoint)
  End Function
End Class
