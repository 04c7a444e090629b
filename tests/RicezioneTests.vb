''' <summary>
''' Checks document and page reception against a Peer that follows the server's sequence: announce,
''' send the file information, then send each requested file as raw bytes. It checks where the files
''' land, what the header gains, the duplicate and empty flags, and linked pages. It also checks
''' names that try to leave the work folder, pages split over several reads, cancellation, and the
''' cleanup a new DcTcp performs.
''' </summary>
Public Class RicezioneTests
  ''' <summary>
  ''' NumeroCollegati=2 is why the stored header must gain Percorso0 and Percorso1 but not
  ''' Percorso2.
  ''' </summary>
  Private Shared ReadOnly Intestazione As String = String.Join(vbCrLf, "[Proprieta]", "Id=D1", "[Collegati]", "NumeroCollegati=2", "")

  ''' <summary>Sends a document as the server does, each file on request; Nothing as body sends none.</summary>
  Private Shared Sub InviaDocumento(ByVal p As Peer, ByVal NomeTestata As String, ByVal Corpo As String, ByVal Testata As String,
                                    Optional ByVal Collegato As Integer = 0)
    Dim c As DsTcpUdtComandi = p.Comandi
    p.Invia(c.ServerToClient.Richieste.RichiestaInvioDocumento)
    Assert.Equal(c.ClientToServer.Richieste.InfoDocumento1DaRicevere, p.Ricevi)
    ' The script size is 6 to match "script". Without a body, the name is empty and the size is 0,
    ' so the client skips InviamiCorpo.
    p.Invia(c.ServerToClient.Risposte.InfoDocumento1, String.Join("|", "s.txt", 6, If(Corpo Is Nothing, "", "c.txt"),
                                                                  If(Corpo, "").Length, NomeTestata, Testata.Length, Collegato))
    Assert.Equal(c.ClientToServer.Richieste.InviamiScript, p.Ricevi)
    ' Files go without tag or separator, so the client must stop at the announced size.
    p.InviaByte(Encoding.ASCII.GetBytes("script"))
    Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, p.Ricevi)
    If Corpo IsNot Nothing Then
      Assert.Equal(c.ClientToServer.Richieste.InviamiCorpo, p.Ricevi)
      p.InviaByte(Encoding.ASCII.GetBytes(Corpo))
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, p.Ricevi)
    End If
    Assert.Equal(c.ClientToServer.Richieste.InviamiIntestazione, p.Ricevi)
    ' The header's acknowledgement is left for the caller, which may expect other events first.
    p.InviaByte(Encoding.ASCII.GetBytes(Testata))
  End Sub

  ''' <summary>Sends a page in two reads and returns the client's first reply.</summary>
  Private Shared Function InviaPagina(ByVal p As Peer, ByVal Nome As String, ByVal Pagina As Byte(), ByVal MagicNumber As String) As String
    Dim c As DsTcpUdtComandi = p.Comandi
    p.Invia(c.ServerToClient.Richieste.RichiestaInvioFile)
    Assert.Equal(c.ClientToServer.Richieste.InfoFile1DaRicevere, p.Ricevi)
    p.Invia(c.ServerToClient.Risposte.InfoFile1, String.Join("|", Nome, Pagina.Length, MagicNumber))
    Assert.Equal(c.ClientToServer.Richieste.InviamiFile, p.Ricevi)
    ' Five bytes, a pause, then the rest force the client to gather one page across separate
    ' reads.
    p.InviaByte(Pagina.Take(5).ToArray)
    Threading.Thread.Sleep(200)
    p.InviaByte(Pagina.Skip(5).ToArray)
    Return p.Ricevi
  End Function

  <Fact>
  Public Sub DocumentoArrivaNelleCartelle()
    Using p As New Peer
      Dim c As DsTcpUdtComandi = p.Comandi
      Dim strDocumenti As String = Path.Combine(p.Lavoro, "Documenti")
      p.Accedi()
      InviaDocumento(p, "h.ini", "corpo", Intestazione)
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, p.Ricevi)
      Assert.Equal("InizioRicezioneDocumento D1 h.ini", p.Evento)
      ' Script and body go to Corpi, and the header goes to Documenti beside a folder named by the
      ' header's Id.
      Assert.Equal("script", File.ReadAllText(Path.Combine(p.Lavoro, "Corpi", "s.txt")))
      Assert.Equal("corpo", File.ReadAllText(Path.Combine(p.Lavoro, "Corpi", "c.txt")))
      Assert.True(Directory.Exists(Path.Combine(strDocumenti, "D1")))
      Dim strTestata As String = File.ReadAllText(Path.Combine(strDocumenti, "h.ini"))
      Assert.Contains("Percorso0=" & strDocumenti, strTestata)
      Assert.Contains("Percorso1=" & strDocumenti, strTestata)
      Assert.DoesNotContain("Percorso2", strTestata)
      p.Invia(c.ServerToClient.Informa.FineInvioDocumento)
      Assert.Equal("FineRicezioneDocumento D1 False False", p.Evento)

      ' The same header again, with no body and announced empty.
      InviaDocumento(p, "h.ini", Nothing, Intestazione)
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, p.Ricevi)
      p.Invia(c.ServerToClient.Informa.DocumentoVuoto)
      p.Invia(c.ServerToClient.Informa.FineInvioDocumento)
      ' Attendi skips InizioRicezioneDocumento. The repeated Id gives Duplicato True, and
      ' DocumentoVuoto gives Vuoto True.
      Assert.Equal("FineRicezioneDocumento D1 True True", p.Attendi("FineRicezioneDocumento"))

      ' A linked document after the duplicate keeps its pages and is not a duplicate.
      InviaDocumento(p, "l.ini", Nothing, Intestazione, 1)
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, p.Ricevi)
      ' The magic number is not the ZIP one, so the page is delivered as sent.
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, InviaPagina(p, "p1.txt", Encoding.ASCII.GetBytes("collegata"), "636F6C6C"))
      p.Invia(c.ServerToClient.Informa.FineInvioDocumento)
      Assert.Equal("PaginaRicevuta p1.txt collegata", p.Attendi("PaginaRicevuta"))
      ' Collegato 1 keeps the pages and clears the duplicate flag, though the Id D1 repeats.
      Assert.Equal("FineRicezioneDocumento D1 False False", p.Evento)
    End Using
  End Sub

  <Theory>
  <InlineData("..\fuori", "D1")>
  <InlineData("h.ini", "..\fuori")>
  Public Sub NomeCheEsceDallaCartellaChiude(ByVal NomeTestata As String, ByVal Id As String)
    Using p As New Peer
      p.Accedi()
      InviaDocumento(p, NomeTestata, "corpo", Intestazione.Replace("D1", Id))
      ' A header name or Id with "..\" must make the client close with an error before anything is
      ' written outside the work folder.
      Assert.Equal("StatoConnessione False True", p.Attendi("StatoConnessione"))
      Assert.Null(p.Ricevi)
      Assert.False(File.Exists(Path.Combine(p.Lavoro, "fuori")) OrElse Directory.Exists(Path.Combine(p.Lavoro, "fuori")))
    End Using
  End Sub

  <Fact>
  Public Sub PagineArrivanoInPiuLetture()
    Using p As New Peer, oMS As New MemoryStream
      Dim c As DsTcpUdtComandi = p.Comandi
      p.Accedi()
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, InviaPagina(p, "p1.txt", Encoding.ASCII.GetBytes("prima pagina"), "7072696D"))
      Assert.Equal("PaginaRicevuta p1.txt prima pagina", p.Evento)

      ' leaveOpen True keeps oMS readable. The Using block disposes the writer before the archive,
      ' so the entry is complete when the archive is written.
      Using oZip As New Compression.ZipArchive(oMS, Compression.ZipArchiveMode.Create, True), oSW As New StreamWriter(oZip.CreateEntry("p2").Open)
        oSW.Write("seconda")
      End Using
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, InviaPagina(p, "p2.zip", oMS.ToArray, "504B0304"))
      ' The ZIP page arrives as its first entry's text.
      Assert.Equal("PaginaRicevuta p2.zip seconda", p.Evento)

      ' Setting the flag during the event makes the client send AnnullaOperazione ahead of the
      ' page's acknowledgement.
      AddHandler p.Dc.PaginaRicevuta, Sub() p.Dc.AnnullaRicezioneDcumento = True
      Assert.Equal(c.ClientToServer.Informa.AnnullaOperazione, InviaPagina(p, "p3.txt", Encoding.ASCII.GetBytes("terza pagina"), "74657A72"))
      Assert.Equal(c.ClientToServer.Informa.FileRicevutoCorrettamente, p.Ricevi)
    End Using
  End Sub

  <Fact>
  Public Sub AvvioSvuotaRicezioneECreaCorpi()
    Using p As New Peer
      File.WriteAllText(Path.Combine(p.Lavoro, "Ricezione", "vecchio.txt"), "x")
      Directory.Delete(Path.Combine(p.Lavoro, "Corpi"))
      ' A new DcTcp must empty Ricezione, recreate Corpi and write its log under Log in the work
      ' folder.
      Dim oDc As New DcTcp
      Assert.Empty(Directory.GetFiles(Path.Combine(p.Lavoro, "Ricezione")))
      Assert.True(Directory.Exists(Path.Combine(p.Lavoro, "Corpi")))
      Assert.True(File.Exists(Path.Combine(p.Lavoro, "Log", "ZennoRen.log")))
    End Using
  End Sub
End Class
