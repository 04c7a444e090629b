''' <summary>
''' Checks the life of an accepted link: pings when idle, closing when a ping goes unanswered,
''' Disconnetti's goodbye, a server that hangs up, and the traffic counters. The timers are
''' shortened so each case ends within the Peer's 10 second waits.
''' </summary>
Public Class CollegamentoTests
  <Fact>
  Public Sub PingDaFermoRiavviatoDalServer()
    Using p As New Peer
      p.Dc.tmrPing.Interval = 300
      p.Accedi()
      ' With no server traffic the client pings on its own once the interval passes.
      Assert.Equal(p.Comandi.ClientToServer.Informa.Ping, p.Ricevi)
      ' The server's ping must not stop the next client ping.
      p.Invia(p.Comandi.ServerToClient.Informa.Ping)
      Assert.Equal(p.Comandi.ClientToServer.Informa.Ping, p.Ricevi)
    End Using
  End Sub

  <Fact>
  Public Sub PingSenzaRispostaChiude()
    Using p As New Peer
      p.Dc.tmrPing.Interval = 500
      p.Dc.tmrPingTimeout.Interval = 300
      p.Accedi()
      ' Any message other than a ping answer leaves the timeout running, so 300 ms later the
      ' client closes.
      p.Invia(p.Comandi.ServerToClient.Informa.VersioneServer, "0001.0010.0000")
      Assert.Equal(p.Comandi.ClientToServer.Informa.Ping, p.Ricevi)
      Assert.Null(p.Ricevi)
      Assert.StartsWith("StatoConnessione False", p.Attendi("StatoConnessione"))
    End Using
  End Sub

  <Fact>
  Public Sub DisconnettiSalutaEChiude()
    Using p As New Peer
      p.Accedi()
      p.Dc.Disconnetti()
      Assert.Equal(p.Comandi.ClientToServer.Informa.Arrivederci, p.Ricevi)
      Assert.Null(p.Ricevi)
      Assert.NotNull(p.Attendi("StatoConnessione False False"))
      Assert.False(p.Dc.Connesso)
    End Using
  End Sub

  <Fact>
  Public Sub ServerCheChiudeDisconnette()
    Using p As New Peer
      p.Accedi()
      ' Closing the server socket ends the client's stream, which is reported as disconnected
      ' without error.
      p.Dispose()
      Assert.Equal("StatoConnessione False False", p.Attendi("StatoConnessione"))
    End Using
  End Sub

  <Fact>
  Public Sub TrafficoProprietaENotifiche()
    Using p As New Peer
      Dim c As DsTcpUdtComandi = p.Comandi
      Dim uintTraffico() As UInteger = Nothing
      AddHandler p.Dc.AggiornamentoTraffico, Sub(r, i) uintTraffico = {r, i}
      ' 3000 characters make the received total pass 3 KB. Here that is 22 + 32 + 13 + 3009 = 3076
      ' bytes of text plus 4 separators of 2 bytes, giving 3084 bytes.
      Dim strAltro As String = New String("x"c, 3000)
      p.Accetta()
      p.Invia(c.ServerToClient.Informa.NomeServer, "Archivio")
      p.Invia(c.ServerToClient.Informa.VersioneServer, "0001.0010.0000")
      p.Invia(c.ServerToClient.Richieste.Versione)
      Dim strRisposta As String = p.Ricevi
      p.Invia("<S.Altro>", strAltro)
      ' An unknown tag is raised as NotificaMessaggio with tag and value.
      Assert.Equal("NotificaMessaggio <S.Altro>" & strAltro, p.Evento)

      Dim uintRicevuti As UInteger = (c.ServerToClient.Informa.NomeServer & "Archivio" & c.ServerToClient.Informa.VersioneServer &
        "0001.0010.0000" & c.ServerToClient.Richieste.Versione & "<S.Altro>" & strAltro).Length + 4 * modGenerale.pcstSeparatoreMessaggi.Length
      Dim uintInviati As UInteger = strRisposta.Length + modGenerale.pcstSeparatoreMessaggi.Length
      Assert.Equal({uintRicevuti, uintInviati}, uintTraffico)
      ' Kb properties round bytes over 1024: 3084 gives 3. A 20-character version answer plus
      ' separator, 22 bytes, gives 0.
      Assert.Equal(CUInt(uintRicevuti / 1024), p.Dc.KbRicevuti)
      Assert.Equal(CUInt(uintInviati / 1024), p.Dc.KbInviati)
      Assert.True(p.Dc.Connesso)
      Assert.Equal(CType(p.Listener.LocalEndpoint, IPEndPoint).Port.ToString, p.Dc.Porta)
      Assert.Equal("Archivio", p.Dc.NomeServer)
      Assert.Equal("0001.0010.0000", p.Dc.VersioneServer)
    End Using
  End Sub
End Class
