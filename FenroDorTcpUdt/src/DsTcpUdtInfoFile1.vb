''' <summary>
''' What the server says of a page before sending it. The value of its InfoFile1 answer is
''' Nome|Dimensione|MagicNumber: the size in bytes, and the page's first four bytes in hex
''' ("504B0304" for a ZIP).
''' </summary>
Public Class DsTcpUdtInfoFile1
  Public Property Nome As String
  Public Property Dimensione As Long
  Public Property MagicNumber As String
  ''' <summary>Collects the bytes of the page being received.</summary>
  Public mMS As MemoryStream

  ''' <summary>
  ''' One instance serves every page, so each answer starts a new mMS.
  ''' </summary>
  Public Sub ConvertiDaStringa(ByVal Valore As String)
    Dim strCampi() As String = Valore.Split("|"c)

    Nome = strCampi(0)
    Dimensione = CLng(strCampi(1))
    MagicNumber = strCampi(2)
    mMS = New MemoryStream
  End Sub
End Class
