''' <summary>
''' The test's own server: a listener on localhost whose port, with a new work folder, goes into the
''' settings before DcTcp is created. DcTcp's events are queued as text.
''' </summary>
Friend Class Peer
  Implements IDisposable

  Public ReadOnly Comandi As New DsTcpUdtComandi
  Public ReadOnly Lavoro As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
  Public ReadOnly Dc As DcTcp
  Private ReadOnly mEventi As New BlockingCollection(Of String)
  Public ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
  Private mClient As TcpClient
  Private mReader As StreamReader

  Public Sub New()
    Listener.Start()
    Dim oIni As New DsNetFileIni.DsFileIni
    Dim strIni As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DcSettings.ini")
    oIni.WriteIniString(strIni, "DcSettings", "PortaRemota", CType(Listener.LocalEndpoint, IPEndPoint).Port.ToString)
    oIni.WriteIniString(strIni, "DcSettings", "PercorsoLavoro", Lavoro)
    Dc = New DcTcp
    AddHandler Dc.StatoConnessione, Sub(c, e) mEventi.Add("StatoConnessione " & c & " " & e)
    AddHandler Dc.NotificaMessaggio, Sub(m, v) mEventi.Add("NotificaMessaggio " & m & v)
    AddHandler Dc.InizioRicezioneDocumento, Sub(id, nome) mEventi.Add("InizioRicezioneDocumento " & id & " " & nome)
    AddHandler Dc.FineRicezioneDocumento, Sub(id, d, v) mEventi.Add("FineRicezioneDocumento " & id & " " & d & " " & v)
    AddHandler Dc.PaginaRicevuta, Sub(id, nome, b) mEventi.Add("PaginaRicevuta " & nome & " " & Encoding.ASCII.GetString(b))
  End Sub

  ''' <summary>Connects DcTcp to this peer.</summary>
  Public Sub Accetta()
    Dc.Connetti()
    mClient = Listener.AcceptTcpClient
    mClient.ReceiveTimeout = 10000
    mReader = New StreamReader(mClient.GetStream, Encoding.ASCII)
  End Sub

  ''' <summary>Connects and accepts the user, as a server does once the licence is granted.</summary>
  Public Sub Accedi()
    Accetta()
    Invia(Comandi.ServerToClient.Informa.UtenteAccettato)
    For i As Integer = 1 To 5
      Ricevi()
    Next
    Assert.Equal("StatoConnessione True False", Evento)
  End Sub

  Public Sub Invia(ByVal Tag As String, Optional ByVal Valore As String = "")
    InviaByte(Encoding.ASCII.GetBytes(Tag & Valore & modGenerale.pcstSeparatoreMessaggi))
  End Sub

  Public Sub InviaByte(ByVal Dati As Byte())
    mClient.GetStream.Write(Dati, 0, Dati.Length)
  End Sub

  ''' <summary>The next message from the client, without the separator; Nothing once it closed.</summary>
  Public Function Ricevi() As String
    Return mReader.ReadLine
  End Function

  ''' <summary>The next event of DcTcp, or Nothing after 10 s.</summary>
  Public Function Evento() As String
    Dim strEvento As String = Nothing
    mEventi.TryTake(strEvento, 10000)
    Return strEvento
  End Function

  ''' <summary>Skips events until one starts with Testo, and returns it; Nothing after 10 s.</summary>
  Public Function Attendi(ByVal Testo As String) As String
    Dim strEvento As String
    Do
      strEvento = Evento()
    Loop Until strEvento Is Nothing OrElse strEvento.StartsWith(Testo)
    Return strEvento
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    If mClient IsNot Nothing Then mClient.Close()
    Listener.Stop()
  End Sub
End Class
