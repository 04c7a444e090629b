''' <summary>
''' The command tags of the protocol. A message is tag &amp; value &amp; separator, and each tag ends with
''' "&gt;", so the tag of a message is the text up to its first "&gt;".
''' </summary>
Public Class DsTcpUdtComandi
  ''' <summary>
  ''' Tags the client sends. Informa holds notices, Richieste holds requests and Risposte holds
  ''' answers to the server's requests. The fields are instance fields, so each DsTcpUdtComandi
  ''' carries its own copies, and peers compare tags by value.
  ''' </summary>
  Public ReadOnly ClientToServer As New DaClient
  ''' <summary>
  ''' Tags the server sends, grouped in the same three kinds as ClientToServer.
  ''' </summary>
  Public ReadOnly ServerToClient As New DaServer

  Public Class DaClient
    Public ReadOnly Informa As New InformaClient
    Public ReadOnly Richieste As New RichiesteClient
    Public ReadOnly Risposte As New RisposteClient
  End Class

  Public Class DaServer
    Public ReadOnly Informa As New InformaServer
    Public ReadOnly Richieste As New RichiesteServer
    Public ReadOnly Risposte As New RisposteServer
  End Class

  Public Class InformaClient
    ''' <summary>
    ''' Sent when reception is cancelled, before the acknowledgement of the page that was just
    ''' received.
    ''' </summary>
    Public ReadOnly AnnullaOperazione As String = "<C.AnnullaOperazione>"
    Public ReadOnly Arrivederci As String = "<C.Arrivederci>"
    Public ReadOnly ConfermoConnessione As String = "<C.ConfermoConnessione>"
    Public ReadOnly EmulaFronteRetro As String = "<C.EmulaFronteRetro>"
    ''' <summary>
    ''' Acknowledges each file of a document and each page once all its announced bytes have
    ''' arrived.
    ''' </summary>
    Public ReadOnly FileRicevutoCorrettamente As String = "<C.FileRicevutoCorrettamente>"
    Public ReadOnly InviaDocumento As String = "<C.InviaDocumento>"
    Public ReadOnly Ping As String = "<C.Ping>"
    Public ReadOnly UsaCompressione As String = "<C.UsaCompressione>"
    Public ReadOnly VersioneClient As String = "<C.VersioneClient>"
  End Class

  Public Class RichiesteClient
    Public ReadOnly InfoDocumento1DaRicevere As String = "<C.InfoDocumento1DaRicevere>"
    Public ReadOnly InfoFile1DaRicevere As String = "<C.InfoFile1DaRicevere>"
    ''' <summary>
    ''' Body, script and header are requested one by one. The body is not requested when
    ''' InfoDocumento1 gives it an empty name.
    ''' </summary>
    Public ReadOnly InviamiCorpo As String = "<C.InviamiCorpo>"
    Public ReadOnly InviamiFile As String = "<C.InviamiFile>"
    Public ReadOnly InviamiIntestazione As String = "<C.InviamiIntestazione>"
    Public ReadOnly InviamiScript As String = "<C.InviamiScript>"
  End Class

  Public Class RisposteClient
    Public ReadOnly Licenza As String = "<C.Licenza>"
    Public ReadOnly MacAddress As String = "<C.MacAddress>"
    Public ReadOnly Utente As String = "<C.Utente>"
    Public ReadOnly Versione As String = "<C.Versione>"
  End Class

  Public Class InformaServer
    Public ReadOnly DocumentoVuoto As String = "<S.DocumentoVuoto>"
    Public ReadOnly FineInvioDocumento As String = "<S.FineInvioDocumento>"
    Public ReadOnly LicenzeInsufficienti As String = "<S.LicenzeInsufficienti>"
    Public ReadOnly NomeServer As String = "<S.NomeServer>"
    Public ReadOnly Ping As String = "<S.Ping>"
    ''' <summary>
    ''' After this notice the client sends VersioneClient, InviaDocumento, EmulaFronteRetro,
    ''' UsaCompressione and ConfermoConnessione, in that order.
    ''' </summary>
    Public ReadOnly UtenteAccettato As String = "<S.UtenteAccettato>"
    Public ReadOnly UtenteNonAccettato As String = "<S.UtenteNonAccettato>"
    Public ReadOnly VersioneServer As String = "<S.VersioneServer>"
  End Class

  Public Class RichiesteServer
    ''' <summary>
    ''' Server requests end in "?&gt;", so TagComando keeps the "?". "&lt;S.Licenza?&gt;" is
    ''' answered by "&lt;C.Licenza&gt;" followed by the value.
    ''' </summary>
    Public ReadOnly Licenza As String = "<S.Licenza?>"
    Public ReadOnly MacAddress As String = "<S.MacAddress?>"
    Public ReadOnly RichiestaInvioDocumento As String = "<S.RichiestaInvioDocumento>"
    Public ReadOnly RichiestaInvioFile As String = "<S.RichiestaInvioFile>"
    Public ReadOnly Utente As String = "<S.Utente?>"
    Public ReadOnly Versione As String = "<S.Versione?>"
  End Class

  Public Class RisposteServer
    ''' <summary>
    ''' Their values are parsed by DsTcpUdtInfoDocumento1.ConvertiDaStringa and
    ''' DsTcpUdtInfoFile1.ConvertiDaStringa.
    ''' </summary>
    Public ReadOnly InfoDocumento1 As String = "<S.InfoDocumento1>"
    Public ReadOnly InfoFile1 As String = "<S.InfoFile1>"
  End Class
End Class
