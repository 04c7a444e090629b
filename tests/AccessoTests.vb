''' <summary>
''' Checks DcTcp's sign-in against a Peer acting as server. The server sends its name and version,
''' asks for user, physical address, licence and version, then accepts or refuses. Acceptance must
''' produce the client's settings notices and a connected state. Refusal must close the link and
''' report the refusing tag.
''' </summary>
Public Class AccessoTests
  <Fact>
  Public Sub ConnettiSenzaServerDaErrore()
    Using p As New Peer
      ' Stopping the listener first leaves Connetti nothing to reach, so it must report Connesso
      ' False with Errore True.
      p.Dispose()
      p.Dc.Connetti()
      Assert.Equal("StatoConnessione False True", p.Evento)
    End Using
  End Sub

  <Fact>
  Public Sub AccessoRispondeAlServerEConferma()
    Using p As New Peer
      Dim c As DsTcpUdtComandi = p.Comandi
      p.Accetta()
      p.Invia(c.ServerToClient.Informa.NomeServer, "Archivio")
      p.Invia(c.ServerToClient.Informa.VersioneServer, "0001.0009.0023")
      p.Invia(c.ServerToClient.Richieste.Utente)
      ' The user answer is the machine name, a space and the user name.
      Assert.Equal(c.ClientToServer.Risposte.Utente & Environment.MachineName & " " & Environment.UserName, p.Ricevi)
      p.Invia(c.ServerToClient.Richieste.MacAddress)
      Dim strMac As String = p.Ricevi
      ' The client picks the address by its own IP, so any interface's physical address of this
      ' machine is accepted.
      Assert.Contains(strMac, NetworkInformation.NetworkInterface.GetAllNetworkInterfaces.
                      Select(Function(n) c.ClientToServer.Risposte.MacAddress & n.GetPhysicalAddress.ToString))
      p.Invia(c.ServerToClient.Richieste.Licenza)
      Assert.Equal(c.ClientToServer.Risposte.Licenza, p.Ricevi)
      p.Invia(c.ServerToClient.Richieste.Versione)
      Assert.Equal(c.ClientToServer.Risposte.Versione & "01.00.01", p.Ricevi)
      ' Name and version come from the Informa notices sent before the requests.
      Assert.Equal("Archivio", p.Dc.NomeServer)
      Assert.Equal("0001.0009.0023", p.Dc.VersioneServer)

      p.Invia(c.ServerToClient.Informa.UtenteAccettato)
      Assert.StartsWith(c.ClientToServer.Informa.VersioneClient, p.Ricevi)
      Assert.Equal(c.ClientToServer.Informa.InviaDocumento & "-1", p.Ricevi)
      Assert.Equal(c.ClientToServer.Informa.EmulaFronteRetro & "0", p.Ricevi)
      Assert.Equal(c.ClientToServer.Informa.UsaCompressione & "-1", p.Ricevi)
      Assert.Equal(c.ClientToServer.Informa.ConfermoConnessione, p.Ricevi)
      Assert.Equal("StatoConnessione True False", p.Evento)
    End Using
  End Sub

  <Theory>
  <InlineData("LicenzeInsufficienti")>
  <InlineData("UtenteNonAccettato")>
  Public Sub RifiutoNotificaEChiude(ByVal Rifiuto As String)
    Using p As New Peer
      ' Looks up the tag named by Rifiuto on the server's Informa tags.
      Dim strTag As String = CallByName(p.Comandi.ServerToClient.Informa, Rifiuto, CallType.Get)
      p.Accetta()
      p.Invia(strTag)
      ' Nothing means the client closed the link after the refusal.
      Assert.Null(p.Ricevi)
      Assert.Equal("NotificaMessaggio " & strTag, p.Attendi("NotificaMessaggio"))
    End Using
  End Sub

  <Fact>
  Public Sub LicRestituisceLeRisorse()
    Dim strChiavi() As String = {FenroDor.Localize.LIC.SuiteControls, FenroDor.Localize.LIC.CommandBars,
                                 FenroDor.Localize.LIC.DockingPane, FenroDor.Localize.LIC.PropertyGrid,
                                 FenroDor.Localize.LIC.ReportControl}
    Assert.All(strChiavi, Sub(k) Assert.Equal(String.Empty, k))
  End Sub
End Class
