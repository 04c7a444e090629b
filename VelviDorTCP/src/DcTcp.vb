' Client side of a text-and-binary TCP protocol: it identifies itself to a server, keeps the link
' alive with pings, and receives documents and pages into configured folders. Connetti starts an
' asynchronous connect whose callback begins a read loop, and each chunk read goes to
' ElaboraComando before the next read is issued. ElaboraComando is a state machine keyed on
' mAttivita.Codice. In the receive states it sends raw bytes to a file or memory stream until the
' announced size is reached. Otherwise it splits the bytes into separator-terminated text commands
' that drive the handshake and the transfers. NuovoDocumento files each completed header, pages
' and state changes reach the host through events raised on socket or timer threads, and LockTimer
' coordinates the two one-shot ping timers with the read loop.
Imports System.IO
Imports System.Net.Sockets

Imports VelviDor.TCP.modGenerale
Imports FenroDor.Log
Imports FenroDor.TcpUdt

Public Class DcTcp
  ''' <summary>
  ''' Upper bound of the read buffer and also the count requested on every read: the array holds
  ''' 8192 bytes (indexes 0 to 8191), but a single read returns at most 8191.
  ''' </summary>
  Private Const mcstREAD_BUFFER_SIZE As Integer = 8191

  ''' <summary>
  ''' Connetti replaces this with a new client each time, and every read, write, close and status
  ''' property uses whichever client is current.
  ''' </summary>
  Private mTcp As TcpClient
  ''' <summary>
  ''' Current protocol state. ElaboraComando switches on it to decide whether incoming bytes are
  ''' file data or text commands, and the ping timer sends only while it is idle.
  ''' </summary>
  Private mAttivita As DcTcpAttività

  ''' <summary>
  ''' Guards starting and stopping both timers, which are touched from socket callbacks and from
  ''' timer threads.
  ''' </summary>
  Private LockTimer As New Object

  ''' <summary>
  ''' Shared by every read; its contents stay valid while ElaboraComando runs because the next
  ''' BeginRead is issued only after processing returns.
  ''' </summary>
  Private mbytReadBuffer As Byte() = New Byte(mcstREAD_BUFFER_SIZE) {}
  ''' <summary>
  ''' Holds the text after the last separator of a read, which is prefixed to the next read so that
  ''' a command split across reads is parsed whole.
  ''' </summary>
  Private mstrIncompleteBuffer As String = Nothing
  Private mstrData As String = Nothing

  '------------------
  Private muintByteRicevuti As UInteger = 0
  Public Property KbRicevuti As UInteger
    Get
      ' The "/" yields a Double that is rounded back to UInteger: 1536 bytes gives 1.5, which
      ' rounds to 2, and 2560 gives 2.5, which also rounds to 2.
      Return muintByteRicevuti / 1024
    End Get
    Private Set(value As UInteger)
      muintByteRicevuti = value
      ' The event carries raw byte totals for both directions, not kilobytes.
      RaiseEvent AggiornamentoTraffico(muintByteRicevuti, muintByteInviati)
    End Set
  End Property
  ''' <summary>
  ''' Raised on whichever thread updated a counter, which may be the socket callback thread or a
  ''' timer thread.
  ''' </summary>
  Public Event AggiornamentoTraffico(ByVal ByteRicevuti As UInteger, ByVal ByteInviati As UInteger)
  '-----------------
  Private muintByteInviati As UInteger = 0
  Public Property KbInviati As UInteger
    Get
      Return muintByteInviati / 1024
    End Get
    Private Set(value As UInteger)
      muintByteInviati = value
      RaiseEvent AggiornamentoTraffico(muintByteRicevuti, muintByteInviati)
    End Set
  End Property
  '------------------
  Public Event StatoConnessione(ByVal Connesso As Boolean, ByVal Errore As Boolean)
  '----------------
  Public Event NotificaMessaggio(ByVal Messaggio As String, ByVal Valore As String)
  '----------------
  Private mInfoFile1 As New DsTcpUdtInfoFile1
  Private mInfoDocumento1 As New DsTcpUdtInfoDocumento1
  ''' <summary>
  ''' Set by NuovoDocumento when the header already exists in DirectoryDocumenti. While it is true,
  ''' page bytes are not buffered and PaginaRicevuta is not raised.
  ''' </summary>
  Private mblnDocumentoDuplicato As Boolean = False
  ''' <summary>
  ''' Set when the server announces DocumentoVuoto, then reported in FineRicezioneDocumento.
  ''' </summary>
  Private mblnDocumentoVuoto As Boolean = False
  Private mblnAnnullaRicezioneDocumento As Boolean = False
  Public Event InizioRicezioneDocumento(ByVal IdDocumento As String, ByVal NomeFileIntestazione As String)
  ''' <summary>
  ''' Setting can only raise the flag: because of value Or current, assigning False has no effect.
  ''' The class clears it at RichiestaInvioDocumento and FineInvioDocumento. While it is set, each
  ''' completed page is answered with AnnullaOperazione before the acknowledgement.
  ''' </summary>
  Public Property AnnullaRicezioneDcumento As Boolean
    Get
      Return mblnAnnullaRicezioneDocumento
    End Get
    Set(value As Boolean)
      mblnAnnullaRicezioneDocumento = value Or mblnAnnullaRicezioneDocumento
    End Set
  End Property
  Public Event FineRicezioneDocumento(ByVal IdDocumento As String, ByVal DocumentoDuplicato As Boolean, ByVal DocumentoVuoto As Boolean)
  ''' <summary>
  ''' Carries the page bytes, decompressed first when the magic number marks them as zipped.
  ''' </summary>
  Public Event PaginaRicevuta(ByVal IdDocumento As String, ByVal NomeFilePagina As String, ByVal ByteArray As Byte())
  '----------------
  Private mstrNomeServer As String = Nothing
  Private mstrVersioneServer As String = Nothing

  ''' <summary>
  ''' Assigns pDsLog, pDsComandiTCP and pDsLocalize, which are declared outside this class, so
  ''' constructing another instance reassigns them. The log is set up before any other step can log.
  ''' </summary>
  Public Sub New()
    pDsLog = New DsLog
    pDsComandiTCP = New FenroDor.TcpUdt.DsTcpUdtComandi
    pDsLocalize = New FenroDor.Localize.DsLocalize
    mTcp = New TcpClient
    mAttivita = New DcTcpAttività
    mInfoFile1 = New DsTcpUdtInfoFile1
    mInfoDocumento1 = New DsTcpUdtInfoDocumento1

    With pDsLog
      .PercorsoLog = Path.Combine(My.ApplicationSettings.DcSettings.PercorsoLavoro, "Log")
      .NomeLog = "ZennoRen"
      .Inzializza()
      .EventoLog("ZennoRen> Inizializzato", enmTipoEvento.Informazioni)
    End With

    ' Both timers are one-shot (AutoReset False), so each firing must be re-armed explicitly: the
    ' handshake and the server's Ping reply restart tmrPing.
    tmrPing = New System.Timers.Timer(30000) 'Timer di 30 secondi
    tmrPing.AutoReset = False
    tmrPingTimeout = New System.Timers.Timer(60000) 'Timer di un minuto
    tmrPingTimeout.AutoReset = False
    'Se esiste la directory di ricezione, la svuoto, sennò la creo
    If Directory.Exists(My.ApplicationSettings.DirectoryRicezione) Then
      ' Only files directly inside the receive folder are deleted; subfolders are left in place.
      For Each oFI As FileInfo In My.Computer.FileSystem.GetDirectoryInfo(My.ApplicationSettings.DirectoryRicezione). _
                                GetFiles
        oFI.Delete()
      Next
    Else
      Directory.CreateDirectory(My.ApplicationSettings.DirectoryRicezione)
    End If
    If Directory.Exists(My.ApplicationSettings.DirectoryCorpi) = False Then
      Directory.CreateDirectory(My.ApplicationSettings.DirectoryCorpi)
    End If
    ' NuovoDocumento moves each header into DirectoryDocumenti, so it has to exist.
    Directory.CreateDirectory(My.ApplicationSettings.DirectoryDocumenti)

  End Sub
  ''' <summary>
  ''' Fires 30 seconds after being started and sends a ping if the state is idle.
  ''' </summary>
  Friend WithEvents tmrPing As System.Timers.Timer
  '--------------------------------------------
  Friend WithEvents tmrPingTimeout As System.Timers.Timer

#Region "AsyncCallBack"
  ''' <summary>
  ''' Completion of the BeginConnect started by Connetti, running on a thread-pool thread.
  ''' </summary>
  Private Sub CallBackConnection(ByVal ar As IAsyncResult)
    Dim oSKT As Socket = mTcp.Client

    Try
      ' On success both text buffers are reset, dropping leftovers from an earlier connection, and
      ' the read loop starts. The connection is not reported as established here; that happens
      ' after the server accepts the user.
      If oSKT.Connected Then
        oSKT.EndConnect(ar)

        'Setto i buffer nuovi
        mstrData = Nothing
        mstrIncompleteBuffer = Nothing

        mTcp.GetStream.BeginRead(Me.mbytReadBuffer, 0, mcstREAD_BUFFER_SIZE, _
                               AddressOf CallBackDataArrival, Nothing)
      Else
        ' A failed connect stops the timers and is reported as not connected, with error.
        SyncLock LockTimer
          tmrPing.Stop()
          tmrPingTimeout.Stop()
        End SyncLock
        GeneraEventoStatoConnessione(False, True)
      End If
    Catch
      If mTcp.Client.Connected Then mTcp.Client.Close()
      SyncLock LockTimer
        tmrPing.Stop()
        tmrPingTimeout.Stop()
      End SyncLock
      GeneraEventoStatoConnessione(False, True)
    End Try
  End Sub

  ''' <summary>
  ''' Each completion processes its bytes and only then issues the next read, so chunks are handled
  ''' one at a time and in order.
  ''' </summary>
  Private Sub CallBackDataArrival(ByVal ar As IAsyncResult)
    Dim intLenData As Integer

    If mTcp Is Nothing Then
      Exit Sub
    End If
    Try
      intLenData = mTcp.GetStream.EndRead(ar)

      If intLenData > 0 Then
        'Restituisce 0 se la connessione è stata interrotta
        Try
          Me.KbRicevuti = (Me.muintByteRicevuti + intLenData)
          Me.ElaboraComando(intLenData)
          mTcp.GetStream.BeginRead(Me.mbytReadBuffer, 0, mcstREAD_BUFFER_SIZE, AddressOf CallBackDataArrival, Nothing)
        Catch
          ' A failure in processing or in re-issuing the read tears the socket down with reuse
          ' allowed and reports an error. If the socket already shows as disconnected, nothing is
          ' reported here.
          If mTcp.Client.Connected Then
            ' Under Mono a disconnect alone leaves the link open, so the link is shut down first.
            mTcp.Client.Shutdown(SocketShutdown.Both)
            mTcp.Client.Disconnect(True)
            SyncLock LockTimer
              tmrPing.Stop()
              tmrPingTimeout.Stop()
            End SyncLock
            GeneraEventoStatoConnessione(False, True)
          End If
        End Try
      Else
        ' A zero-length read means the peer closed the connection, which is reported as
        ' disconnected without error.
        SyncLock LockTimer
          tmrPing.Stop()
          tmrPingTimeout.Stop()
        End SyncLock
        GeneraEventoStatoConnessione(False, False)
      End If
    Catch
      ' A failure of EndRead or of reaching the stream is reported as an error.
      SyncLock LockTimer
        tmrPing.Stop()
        tmrPingTimeout.Stop()
      End SyncLock
      GeneraEventoStatoConnessione(False, True)
    End Try
  End Sub

  Private Sub CallBackDisconnection(ByVal Sender As Object, ByVal e As SocketAsyncEventArgs)
    ' Reports the Connected state of the socket passed in UserToken as it stands after the
    ' disconnect, with the error flag always False.
    GeneraEventoStatoConnessione(DirectCast(e.UserToken, Socket).Connected, False)
  End Sub

#End Region

  Private Sub ElaboraComando(ByVal BytesRead As Integer)
    ' intByteLetti keeps the count for the file being received across calls and is shared by all
    ' four binary modes. Each mode resets it on completion, and the info commands reset it before
    ' a transfer starts. The choice between binary and text handling is made once per read, so
    ' bytes that follow a command in the same read are parsed as text.
    Static intByteLetti As Integer
    Dim strCommands() As String
    Dim strComando As String, strValore As String, strAscii As String

    ' Page mode: the whole chunk goes into the memory stream, and completion uses >= Dimensione,
    ' so a read that overshoots the size still completes the page.
    If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneInCorso Then
      If mblnDocumentoDuplicato = False Then mInfoFile1.mMS.Write(mbytReadBuffer, 0, BytesRead)
      intByteLetti += BytesRead
      ' For example, with Dimensione 10000, reads of 8191 and 1809 bytes total 10000 on the second
      ' call, which builds the array and acknowledges it.
      If intByteLetti >= mInfoFile1.Dimensione Then
        intByteLetti = 0
        Dim ByteArray As Byte() = mInfoFile1.mMS.ToArray

        If mblnDocumentoDuplicato = False Then
          Try
            ' A decompression failure, or an exception from a PaginaRicevuta handler, sets the
            ' cancel flag instead of dropping the connection.
            If modGenerale.IsZip(mInfoFile1.MagicNumber) Then
              ByteArray = modGenerale.Decompress(ByteArray)
            End If
            RaiseEvent PaginaRicevuta(mInfoDocumento1.IdDocumento, mInfoFile1.Nome, ByteArray)
          Catch
            mblnAnnullaRicezioneDocumento = True
          End Try
        End If
        ' The cancel notice goes first, then the normal acknowledgement is sent in every case, and
        ' the state returns to idle.
        If mblnAnnullaRicezioneDocumento Then
          Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.AnnullaOperazione)
        End If
        Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)
        mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle
      End If
    ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileScriptDocumentoInCorso Then
      ' The first chunk (count 0) creates or truncates the file and later chunks append to it. The
      ' file is reopened and closed on every read, also when the write fails.
      Using oFS As New FileStream(CombinaPercorso(My.ApplicationSettings.DirectoryRicezione, mInfoDocumento1.NomeScript), IIf(intByteLetti > 0, FileMode.Append, FileMode.Create), IO.FileAccess.Write)
        oFS.Write(mbytReadBuffer, 0, BytesRead)
      End Using

      intByteLetti += BytesRead

      ' Equality, not >=, ends these files: a 10000-byte script arriving as 8191 then 1809 bytes
      ' ends on the second read. After the acknowledgement, the body is requested if the document
      ' names one; otherwise the header is requested.
      If intByteLetti = mInfoDocumento1.DimensioneScript Then
        intByteLetti = 0
        Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)
        If mInfoDocumento1.NomeCorpo <> Nothing Then
          mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileCorpoDocumentoInCorso
          Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiCorpo)
        Else
          mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso
          Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiIntestazione)
        End If
      End If
    ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileCorpoDocumentoInCorso Then
      ' The body file is written the same way as the script; once it is complete, the header is
      ' always requested.
      Using oFS As New FileStream(CombinaPercorso(My.ApplicationSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo), IIf(intByteLetti > 0, FileMode.Append, FileMode.Create), IO.FileAccess.Write)
        oFS.Write(mbytReadBuffer, 0, BytesRead)
      End Using

      intByteLetti += BytesRead

      If intByteLetti = mInfoDocumento1.DimensioneCorpo Then
        intByteLetti = 0
        Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)
        mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso
        Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiIntestazione)
      End If
    ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso Then
      ' Recreates the receive folder if it has disappeared since construction.
      If Directory.Exists(My.ApplicationSettings.DirectoryRicezione) = False Then Directory.CreateDirectory(My.ApplicationSettings.DirectoryRicezione)
      Using oFS As New IO.FileStream(CombinaPercorso(My.ApplicationSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione), IIf(intByteLetti > 0, FileMode.Append, FileMode.Create), IO.FileAccess.Write)
        oFS.Write(mbytReadBuffer, 0, BytesRead)
      End Using

      intByteLetti += BytesRead
      If intByteLetti = mInfoDocumento1.DimensioneIntestazione Then
        intByteLetti = 0
        ' NuovoDocumento runs before the acknowledgement. An exception there, such as
        ' CombinaPercorso rejecting the Id read from the header, propagates to
        ' CallBackDataArrival, which drops the connection, and no acknowledgement is sent.
        NuovoDocumento()
        Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)
        mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle
      End If
    Else
      ' ASCII decoding turns every byte above 127 into '?'.
      strAscii = System.Text.Encoding.ASCII.GetString(mbytReadBuffer, 0, BytesRead)
      mstrData = mstrIncompleteBuffer & strAscii
      mstrIncompleteBuffer = Nothing

      pDsLog.EventoLog(String.Format("DataArrived> mstrData: {0}", mstrData), enmTipoEvento.Informazioni)

      ' With sep standing for pcstSeparatoreMessaggi, "A sep B sep C" splits into A, B and C. A
      ' and B get sep appended back so TagComando and TagValore see complete messages, and C is
      ' kept in mstrIncompleteBuffer. If the data ends with sep, the last piece is empty; VB
      ' treats "" as equal to Nothing, so that piece is skipped and nothing is held back.
      strCommands = mstrData.Split(New String() {pcstSeparatoreMessaggi}, StringSplitOptions.None)
      For i As Integer = 0 To strCommands.Length - 1
        If strCommands(i) <> Nothing Then
          If i < UBound(strCommands) Then
            strCommands(i) &= pcstSeparatoreMessaggi
            ' Document info may span several messages: pieces accumulate in Buffer until the
            ' accumulated text's tag is InfoDocumento1.
            If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoDocumento1DaRicevere Then
              'In attesa di ricevere un comando che indichi la dimensione del documento da scaricare
              mInfoDocumento1.Buffer &= strCommands(i)
              If TagComando(mInfoDocumento1.Buffer) = pDsComandiTCP.ServerToClient.Risposte.InfoDocumento1 Then
                strValore = TagValore(mInfoDocumento1.Buffer)
                'Dimensione transfer >>
                mInfoDocumento1.ConvertiDaStringa(strValore)
                mInfoDocumento1.Buffer = Nothing

                ' Files then arrive in a fixed order (script, body, header). A file is skipped
                ' when its name is empty, and each one is requested only after the previous one
                ' finishes.
                intByteLetti = 0
                'Ordine di ricezione dei file
                If mInfoDocumento1.NomeScript <> Nothing Then
                  mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileScriptDocumentoInCorso
                  Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiScript)
                ElseIf mInfoDocumento1.NomeCorpo <> Nothing Then
                  mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileCorpoDocumentoInCorso
                  Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiCorpo)
                Else
                  mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso
                  Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiIntestazione)
                End If
              End If

            ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoFile1DaRicevere Then
              'In attesa di ricevere un comando che indichi la dimensione del file da scaricare
              If TagComando(strCommands(i)) = pDsComandiTCP.ServerToClient.Risposte.InfoFile1 Then
                ' Unlike document info, file info must arrive as a single message; a piece with
                ' any other tag is ignored while waiting.
                strValore = TagValore(strCommands(i))
                'Dimensione singola transfer >>
                mInfoFile1.ConvertiDaStringa(strValore)

                intByteLetti = 0
                'Sono pronto a ricevere
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneInCorso
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiFile)
              End If
            Else
              ' General commands are matched on their tag alone.
              strComando = TagComando(strCommands(i))
              If strComando = pDsComandiTCP.ServerToClient.Informa.Ping Then
                ' A server Ping answers the client's ping: it cancels the timeout and schedules
                ' the next client ping 30 seconds later.
                SyncLock LockTimer
                  tmrPingTimeout.Stop()
                  tmrPing.Stop()
                  tmrPing.Start()
                End SyncLock
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.FineInvioDocumento Then
                Dim strIdDocumento As String = String.Empty

                If mInfoDocumento1 IsNot Nothing Then
                  strIdDocumento = mInfoDocumento1.IdDocumento
                End If
                ' Reports the end of the document with this transfer's flags. Only the cancel flag
                ' is cleared here; the duplicate and empty flags stay until the next
                ' RichiestaInvioDocumento.
                RaiseEvent FineRicezioneDocumento(strIdDocumento, mblnDocumentoDuplicato, mblnDocumentoVuoto)
                mblnAnnullaRicezioneDocumento = False
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle

              ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.Utente Then
                ' Each handshake answer (user, MAC, licence, version) sets its own sending state,
                ' and tmrPing does not start until UtenteAccettato. With no user name configured,
                ' the machine name and login name are sent instead.
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioUtente
                Dim strUtente As String = My.ApplicationSettings.DcSettings.Utente
                If strUtente = String.Empty Then
                  strUtente = Environment.MachineName & " " & Environment.UserName
                End If
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.Utente & strUtente)
              ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.MacAddress Then
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioMacAddress
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.MacAddress & modGenerale.MacAddress(LocalIp))
              ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.Licenza Then
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioLicenza
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.Licenza & My.ApplicationSettings.DcSettings.Licenza.ToString)
              ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.Versione Then
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioVersione
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.Versione & "01.00.01")
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.LicenzeInsufficienti Then
                ' On rejection the socket is disconnected and the host is told through
                ' NotificaMessaggio, with the command tag and an empty value.
                If mTcp.Client.Connected Then
                  DisconnettiAsync()
                End If
                RaiseEvent NotificaMessaggio(strComando, String.Empty)
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.UtenteNonAccettato Then
                If mTcp.Client.Connected Then
                  DisconnettiAsync()
                End If
                RaiseEvent NotificaMessaggio(strComando, String.Empty)
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.UtenteAccettato Then
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioConfermaConnessione
                ' CInt of a Boolean is -1 for True and 0 for False, so these flags travel as "-1"
                ' or "0".
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.VersioneClient & My.Application.Info.Version.ToString)
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.InviaDocumento & CInt(My.ApplicationSettings.DcSettings.InviaDocumento).ToString)
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.EmulaFronteRetro & CInt(My.ApplicationSettings.DcSettings.EmulaFronteRetro).ToString)
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.UsaCompressione & CInt(My.ApplicationSettings.DcSettings.UsaCompressione).ToString)
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.ConfermoConnessione)
                ' A successful connection is reported here, after the client settings are sent,
                ' and the ping cycle starts.
                GeneraEventoStatoConnessione(mTcp.Client.Connected, False)
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle
                tmrPing.Start()
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.NomeServer Then
                ' The server name and version arrive as plain messages and are kept for the
                ' properties. The version also decides whether the ping timeout is enforced.
                mstrNomeServer = TagValore(strCommands(i))
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.VersioneServer Then
                mstrVersioneServer = TagValore(strCommands(i))
              ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.RichiestaInvioDocumento Then
                'Il server è pronto a inviare un intero documento
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_ChiedoInfoDocumento1DaRicevere
                ' Per-document flags are cleared before the info request, so a linked document,
                ' which NuovoDocumento does not mark, is never taken for the earlier duplicate. The
                ' cancel flag is cleared here and again at FineInvioDocumento.
                mInfoDocumento1.Buffer = Nothing
                mblnAnnullaRicezioneDocumento = False
                mblnDocumentoVuoto = False
                mblnDocumentoDuplicato = False
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InfoDocumento1DaRicevere)
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoDocumento1DaRicevere
              ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.RichiestaInvioFile Then
                'Il server è pronto a inviare un file
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_ChiedoInfoFile1DaRicevere
                ' The Chiedo states last only while the request is being sent. Attendo is set
                ' right after, and the reply is handled later in this loop or on a later read.
                Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InfoFile1DaRicevere)
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoFile1DaRicevere
                'Inserito per indicare che il documento non contiene pagine
              ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.DocumentoVuoto Then
                mblnDocumentoVuoto = True
                ' DocumentoVuoto also reaches the host through NotificaMessaggio.
                RaiseEvent NotificaMessaggio(strComando, TagValore(strCommands(i)))
              Else
                ' Any unrecognised tag is passed to the host together with its value.
                RaiseEvent NotificaMessaggio(strComando, TagValore(strCommands(i)))
              End If
            End If
          Else
            'È l'ultimo buffer
            mstrIncompleteBuffer = strCommands(i)
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Appends the separator and writes through a new StreamWriter, which encodes as UTF-8. The
  ''' writer is flushed but not disposed, because disposing a StreamWriter also closes the stream
  ''' beneath it. The sent counter grows by characters: a 10-character message with a 2-character
  ''' separator adds 12.
  ''' </summary>
  Private Sub InviaMessaggio(ByVal data As String)
    Try
      Dim sw As StreamWriter

      sw = New StreamWriter(Me.mTcp.GetStream)

      sw.Write(data & modGenerale.pcstSeparatoreMessaggi)
      sw.Flush()
      Me.KbInviati = (Me.muintByteInviati + data.Length + modGenerale.pcstSeparatoreMessaggi.Length)

    Catch
      ' A failed write stops both timers and reports an error, but leaves the socket as it is.
      SyncLock LockTimer
        tmrPing.Stop()
        tmrPingTimeout.Stop()
      End SyncLock
      GeneraEventoStatoConnessione(False, True)
    End Try
  End Sub

  ''' <summary>
  ''' Always starts from a fresh client and blocks the caller for up to 20 seconds.
  ''' CallBackConnection reports the outcome; the wait itself only logs a timeout.
  ''' </summary>
  Public Sub Connetti()
    mTcp = New TcpClient
    pDsLog.EventoLog("Connetti> Connessione in corso...")
    SyncLock LockTimer
      tmrPing.Stop()
      tmrPingTimeout.Stop()
    End SyncLock

    Try
      Dim ar As IAsyncResult = mTcp.BeginConnect(My.ApplicationSettings.DcSettings.IndirizzoRemoto, My.ApplicationSettings.DcSettings.PortaRemota, AddressOf CallBackConnection, Nothing)

      If ar.AsyncWaitHandle.WaitOne(20000, False) = False Then
        'Sono passati 20 secondi e ancora la connessione non è avvenuta né ha lanciato un'eccezione
        pDsLog.EventoLog("Connetti_WaitOne> TimeOut", enmTipoEvento.Warning)
      End If
    Catch ex As Exception
      ' Errors thrown by BeginConnect itself are logged and reported as a connection error.
      pDsLog.EventoLog("Connetti_Exception> " & ex.Message, enmTipoEvento.Warning)

      SyncLock LockTimer
        tmrPing.Stop()
        tmrPingTimeout.Stop()
      End SyncLock
      GeneraEventoStatoConnessione(False, True)
    End Try
  End Sub

  ''' <summary>
  ''' Every connection-state change is logged and raised through this method, on the caller's
  ''' thread.
  ''' </summary>
  Private Sub GeneraEventoStatoConnessione(Connesso As Boolean, Errore As Boolean)
    pDsLog.EventoLog(String.Format("StatoConnessione> Connesso:{0} Errore:{1}", Connesso, Errore))
    RaiseEvent StatoConnessione(Connesso, Errore)
  End Sub

  ''' <summary>
  ''' Sends the farewell before closing the link; when the socket shows as not connected, it does
  ''' nothing.
  ''' </summary>
  Public Function Disconnetti() As Boolean
    If mTcp.Client.Connected Then
      Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.Arrivederci)

      'Connessione attiva disconnessione asincrona
      DisconnettiAsync()
    End If
  End Function

  ''' <summary>
  ''' Shuts the socket down in both directions, then disconnects with reuse allowed.
  ''' CallBackDisconnection reads the socket back from UserToken.
  ''' </summary>
  Private Function DisconnettiAsync() As Boolean
    Dim sea As New SocketAsyncEventArgs

    sea.UserToken = mTcp.Client
    sea.DisconnectReuseSocket = True
    AddHandler sea.Completed, AddressOf CallBackDisconnection
    ' Under Mono a disconnect alone leaves the link open, so the link is shut down first.
    mTcp.Client.Shutdown(SocketShutdown.Both)
    ' False means it completed at once, and then Completed is not raised.
    If Not mTcp.Client.DisconnectAsync(sea) Then CallBackDisconnection(mTcp.Client, sea)
  End Function

  ''' <summary>
  ''' Remote port of the current client, returned as text.
  ''' </summary>
  Public ReadOnly Property Porta() As String
    Get
      Return TcpIPUTILs.RemoteAddressInfoFromTCPClient(mTcp).Port
    End Get
  End Property

  Public ReadOnly Property Connesso() As Boolean
    Get
      ' Socket.Connected reflects the state as of the last I/O operation, so it can stay True
      ' after the peer has gone.
      Return mTcp.Client.Connected
    End Get
  End Property

  Public ReadOnly Property NomeServer() As String
    Get
      Return mstrNomeServer
    End Get
  End Property

  Public ReadOnly Property VersioneServer() As String
    Get
      Return mstrVersioneServer
    End Get
  End Property

  ''' <summary>
  ''' Joins the folder and name with a backslash and rejects any name whose full path leaves the
  ''' folder. With folder C:\R, the name "..\Rx\a" resolves to C:\Rx\a, which does not start with
  ''' C:\R\, so an IOException is thrown. The trailing backslash on the base stops C:\Rx from
  ''' passing as inside C:\R. The joined path is returned as built, not normalised, and a Nothing
  ''' name yields the folder itself and passes.
  ''' </summary>
  Private Shared Function CombinaPercorso(ByVal Cartella As String, ByVal Nome As String) As String
    Dim strPercorso As String = Cartella & "\" & Nome
    Dim strBase As String = Path.GetFullPath(Cartella & "\")

    If Not Path.GetFullPath(strPercorso).StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
      Throw New IOException("Nome file non valido: " & Nome)
    End If
    Return strPercorso
  End Function

  ''' <summary>
  ''' All six paths are built first, so a rejected name throws before anything moves. When the body
  ''' or script name is empty, its path is the folder itself, and File.Exists returns False for a
  ''' folder, so that move is skipped.
  ''' </summary>
  Private Sub NuovoDocumento()
    Dim strIntestazioneRicezione As String = CombinaPercorso(My.ApplicationSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione)
    Dim strIntestazioneDocumenti As String = CombinaPercorso(My.ApplicationSettings.DirectoryDocumenti, mInfoDocumento1.NomeIntestazione)
    Dim strCorpoRicezione As String = CombinaPercorso(My.ApplicationSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo)
    Dim strCorpoCorpi As String = CombinaPercorso(My.ApplicationSettings.DirectoryCorpi, mInfoDocumento1.NomeCorpo)
    Dim strScriptRicezione As String = CombinaPercorso(My.ApplicationSettings.DirectoryRicezione, mInfoDocumento1.NomeScript)
    Dim strScriptCorpi As String = CombinaPercorso(My.ApplicationSettings.DirectoryCorpi, mInfoDocumento1.NomeScript)

    ' For linked documents, files move only when the header is not yet in DirectoryDocumenti. This
    ' branch never sets the duplicate flag or raises InizioRicezioneDocumento.
    If mInfoDocumento1.Collegato = True Then
      If File.Exists(strIntestazioneRicezione) Then
        If File.Exists(strIntestazioneDocumenti) = False Then
          'Sposto i file corpo e script nella directory Corpi
          'Solo se non esistono nella directory corpi
          If File.Exists(strCorpoRicezione) Then
            ' The body and the script move only when no copy is already in Corpi; otherwise the
            ' existing copy is kept and the received one stays behind.
            If File.Exists(strCorpoCorpi) = False Then
              File.Move(strCorpoRicezione, strCorpoCorpi)
            End If
          End If
          If File.Exists(strScriptRicezione) Then
            If File.Exists(strScriptCorpi) = False Then
              File.Move(strScriptRicezione, strScriptCorpi)
            End If
          End If
          'Sposto il file Intestazione nella DirectoryDocumenti
          File.Move(strIntestazioneRicezione, strIntestazioneDocumenti)
        End If
      End If
    Else
      If File.Exists(strIntestazioneRicezione) Then
        'L'ultimo file inviato è quello di intestazione. Ora posso creare il nuovo documento
        mblnDocumentoDuplicato = File.Exists(strIntestazioneDocumenti)
        If mblnDocumentoDuplicato = False Then
          'Solo se non esiste nella directory predefinita
          'Sposto il file script nella directory corpi
          'Sposto il file corpo nella directory Corpi
          If File.Exists(strCorpoRicezione) Then
            If File.Exists(strCorpoCorpi) = False Then
              File.Move(strCorpoRicezione, strCorpoCorpi)
            End If
          End If
          If File.Exists(strScriptRicezione) Then
            If File.Exists(strScriptCorpi) = False Then
              File.Move(strScriptRicezione, strScriptCorpi)
            End If
          End If
          File.Move(strIntestazioneRicezione, strIntestazioneDocumenti)

          Dim oFileIni As DsNetFileIni.DsFileIni = New DsNetFileIni.DsFileIni
          ' The header is read as an INI file after the move. IdDocumento is replaced by its
          ' Proprieta/Id value, which also names a per-document folder under DirectoryDocumenti,
          ' checked by CombinaPercorso.
          Dim intNumeroCollegati As Integer = oFileIni.ReadIniNumber(strIntestazioneDocumenti, "Collegati", "NumeroCollegati", 0)
          With mInfoDocumento1
            .IdDocumento = oFileIni.ReadIniString(strIntestazioneDocumenti, "Proprieta", "Id", String.Empty, 255)
            .DirectoryDocumento = CombinaPercorso(My.ApplicationSettings.DirectoryDocumenti, .IdDocumento)
            If Directory.Exists(.DirectoryDocumento) = False Then
              Directory.CreateDirectory(.DirectoryDocumento)
            End If

            ' For NumeroCollegati 3, entries Percorso0, Percorso1 and Percorso2 in section
            ' Collegati are all set to DirectoryDocumenti; a count of 0 writes none.
            For idx As Integer = 0 To intNumeroCollegati - 1
              oFileIni.WriteIniString(strIntestazioneDocumenti, "Collegati", "Percorso" & idx.ToString, My.ApplicationSettings.DirectoryDocumenti)
            Next

            ' Raised on the socket thread, before the header acknowledgement is sent.
            RaiseEvent InizioRicezioneDocumento(.IdDocumento, .NomeIntestazione)
          End With
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread under LockTimer and sends the ping only in the idle state.
  ''' Otherwise nothing is re-armed, and pinging resumes only when a server Ping or a new handshake
  ''' starts tmrPing.
  ''' </summary>
  Private Sub tmrPing_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrPing.Elapsed
    SyncLock LockTimer
      tmrPingTimeout.Stop()
      If mTcp.Connected = True Then
        If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle Then
          'Se inviarlo mentre riceve dati si scombina tutto il flusso
          Try
            Me.InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.Ping)
            If String.IsNullOrWhiteSpace(mstrVersioneServer) = False Then
              ' CompareTo compares culture-aware text, not numbers: "0001.0010.0000" sorts after
              ' the threshold because '1' beats '0' at the first differing digit. Only then is the
              ' 60-second timeout armed; an older or unknown server version gets no timeout.
              If mstrVersioneServer.CompareTo("0001.0009.0023") > 0 Then
                tmrPingTimeout.Start()
                tmrPing.Stop()
              End If
            End If
          Catch
            Me.DisconnettiAsync()
          End Try
        End If
      Else
        tmrPing.Stop()
        pDsLog.EventoLog("tmrPing> Non connesso", enmTipoEvento.Avvertenze)
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Closes the client only when it is still connected and idle, and raises no StatoConnessione
  ''' event itself.
  ''' </summary>
  Private Sub tmrPingTimeout_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrPingTimeout.Elapsed
    SyncLock LockTimer
      tmrPingTimeout.Stop()
      If mTcp.Connected = True Then
        If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle Then
          pDsLog.EventoLog("tmrPingTimeout> Il server non ha risposto al messaggio di ping", enmTipoEvento.Avvertenze)
          Try
            mTcp.Close()
            pDsLog.EventoLog("tmrPingTimeout> Connessione chiusa", enmTipoEvento.Avvertenze)
          Catch excp As Exception
            pDsLog.EventoLog("tmrPingTimeout_Exception> " & excp.Message, enmTipoEvento.Warning)
          End Try
        End If
      Else
        pDsLog.EventoLog("tmrPingTimeout> Non connesso", enmTipoEvento.Avvertenze)
      End If
    End SyncLock
  End Sub
End Class
