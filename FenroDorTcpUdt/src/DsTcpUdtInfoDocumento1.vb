''' <summary>
''' What the server says of a document before sending its files. The value of its InfoDocumento1
''' answer is NomeScript|DimensioneScript|NomeCorpo|DimensioneCorpo|NomeIntestazione|
''' DimensioneIntestazione|Collegato, sizes in bytes and Collegato 0 or 1. An empty name means that
''' file is not sent.
''' </summary>
Public Class DsTcpUdtInfoDocumento1
  Public Property IdDocumento As String
  ''' <summary>Text of the answer gathered until the InfoDocumento1 tag is read.</summary>
  Public Property Buffer As String
  Public Property NomeScript As String
  Public Property DimensioneScript As Long
  Public Property NomeCorpo As String
  Public Property DimensioneCorpo As Long
  Public Property NomeIntestazione As String
  Public Property DimensioneIntestazione As Long
  Public Property Collegato As Boolean
  Public Property DirectoryDocumento As String

  Public Sub ConvertiDaStringa(ByVal Valore As String)
    Dim strCampi() As String = Valore.Split("|"c)

    NomeScript = strCampi(0)
    DimensioneScript = CLng(strCampi(1))
    NomeCorpo = strCampi(2)
    DimensioneCorpo = CLng(strCampi(3))
    NomeIntestazione = strCampi(4)
    DimensioneIntestazione = CLng(strCampi(5))
    Collegato = CBool(strCampi(6))
  End Sub
End Class
