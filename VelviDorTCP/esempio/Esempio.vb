''' <summary>
''' Connects DcTcp to the server that DcSettings.ini names, prints every event it raises, and
''' disconnects when a line, or the end of input, arrives.
''' </summary>
Module Esempio
  ''' <summary>
  ''' WithEvents lets the Handles clauses below attach to whatever object is assigned here.
  ''' </summary>
  Private WithEvents mDcTcp As DcTcp

  Sub Main()
    mDcTcp = New DcTcp
    mDcTcp.Connetti()
    ' Blocks the main thread until a line is typed or input ends, while DcTcp keeps raising the
    ' events printed below.
    Console.ReadLine()
    mDcTcp.Disconnetti()
  End Sub

  Private Sub mDcTcp_StatoConnessione(ByVal Connesso As Boolean, ByVal Errore As Boolean) Handles mDcTcp.StatoConnessione
    Console.WriteLine("StatoConnessione Connesso={0} Errore={1}", Connesso, Errore)
  End Sub

  Private Sub mDcTcp_NotificaMessaggio(ByVal Messaggio As String, ByVal Valore As String) Handles mDcTcp.NotificaMessaggio
    Console.WriteLine("NotificaMessaggio {0} {1}", Messaggio, Valore)
  End Sub

  Private Sub mDcTcp_InizioRicezioneDocumento(ByVal IdDocumento As String, ByVal NomeFileIntestazione As String) Handles mDcTcp.InizioRicezioneDocumento
    Console.WriteLine("InizioRicezioneDocumento {0} {1}", IdDocumento, NomeFileIntestazione)
  End Sub

  ''' <summary>
  ''' ByteArray holds the page as delivered by DcTcp.
  ''' </summary>
  Private Sub mDcTcp_PaginaRicevuta(ByVal IdDocumento As String, ByVal NomeFilePagina As String, ByVal ByteArray As Byte()) Handles mDcTcp.PaginaRicevuta
    Console.WriteLine("PaginaRicevuta {0} {1}: {2} bytes", IdDocumento, NomeFilePagina, ByteArray.Length)
  End Sub

  Private Sub mDcTcp_FineRicezioneDocumento(ByVal IdDocumento As String, ByVal DocumentoDuplicato As Boolean, ByVal DocumentoVuoto As Boolean) Handles mDcTcp.FineRicezioneDocumento
    Console.WriteLine("FineRicezioneDocumento {0} Duplicato={1} Vuoto={2}", IdDocumento, DocumentoDuplicato, DocumentoVuoto)
  End Sub

  ''' <summary>
  ''' Both counts are bytes since connecting, as totals, not per message.
  ''' </summary>
  Private Sub mDcTcp_AggiornamentoTraffico(ByVal ByteRicevuti As UInteger, ByVal ByteInviati As UInteger) Handles mDcTcp.AggiornamentoTraffico
    Console.WriteLine("AggiornamentoTraffico ricevuti={0} inviati={1}", ByteRicevuti, ByteInviati)
  End Sub
End Module
