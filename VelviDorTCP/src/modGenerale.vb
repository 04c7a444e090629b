''' <summary>
''' What DcTcp shares with the rest of the library: the objects it creates and the helpers that
''' read messages and pages.
''' </summary>
Public Module modGenerale
  Public pDsLog As FenroDor.Log.DsLog
  Public pDsComandiTCP As FenroDor.TcpUdt.DsTcpUdtComandi
  Public pDsLocalize As FenroDor.Localize.DsLocalize

  ''' <summary>Ends every message on the wire.</summary>
  Public Const pcstSeparatoreMessaggi As String = vbCrLf

  ''' <summary>The tag of a message: its text up to the first "&gt;".</summary>
  Public Function TagComando(ByVal Messaggio As String) As String
    Return Messaggio.Substring(0, Messaggio.IndexOf(">"c) + 1)
  End Function

  ''' <summary>The value of a message: the text after the tag, without the separator.</summary>
  Public Function TagValore(ByVal Messaggio As String) As String
    Dim strValore As String = Messaggio.Substring(TagComando(Messaggio).Length)

    If strValore.EndsWith(pcstSeparatoreMessaggi) Then strValore = strValore.Substring(0, strValore.Length - pcstSeparatoreMessaggi.Length)
    Return strValore
  End Function

  ''' <summary>True when the page's first four bytes, in hex, are a ZIP's: "PK" 3 4.</summary>
  Public Function IsZip(ByVal MagicNumber As String) As Boolean
    Return String.Equals(MagicNumber, "504B0304", StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>The bytes of the first entry of a ZIP archive.</summary>
  Public Function Decompress(ByVal Bytes As Byte()) As Byte()
    Using oZip As New ZipArchive(New MemoryStream(Bytes), ZipArchiveMode.Read), oMS As New MemoryStream
      oZip.Entries(0).Open().CopyTo(oMS)
      Return oMS.ToArray
    End Using
  End Function

  ''' <summary>The first IPv4 address of this machine outside the loopback, else the loopback's.</summary>
  Public Function LocalIp() As String
    For Each oNI As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
      If oNI.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
        For Each oUA As UnicastIPAddressInformation In oNI.GetIPProperties.UnicastAddresses
          If oUA.Address.AddressFamily = AddressFamily.InterNetwork Then Return oUA.Address.ToString
        Next
      End If
    Next
    Return IPAddress.Loopback.ToString
  End Function

  ''' <summary>The physical address of the interface that holds Ip, or an empty string.</summary>
  Public Function MacAddress(ByVal Ip As String) As String
    For Each oNI As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
      For Each oUA As UnicastIPAddressInformation In oNI.GetIPProperties.UnicastAddresses
        If oUA.Address.ToString = Ip Then Return oNI.GetPhysicalAddress.ToString
      Next
    Next
    Return String.Empty
  End Function
End Module
