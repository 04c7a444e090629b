''' <summary>
''' A stand-in for the document server, which commands client machines and is not rebuilt here.
''' It listens on localhost, on the port given on its command line, signs each client in, always
''' refuses the licence with LicenzeInsufficienti, and prints what the client sends until the link
''' closes.
''' </summary>
Module ServerDocumenti
  Private ReadOnly c As New DsTcpUdtComandi

  Sub Main(ByVal Argomenti() As String)
    Dim oListener As New TcpListener(IPAddress.Loopback, CInt(Argomenti(0)))

    oListener.Start()
    Console.WriteLine("Stand-in server on localhost:" & Argomenti(0))
    Do
      Using oClient As TcpClient = oListener.AcceptTcpClient, oReader As New StreamReader(oClient.GetStream, Encoding.ASCII)
        Try
          Invia(oClient, c.ServerToClient.Informa.NomeServer & "ServerDocumenti")
          Invia(oClient, c.ServerToClient.Informa.VersioneServer & "0001.0010.0000")
          For Each strRichiesta As String In {c.ServerToClient.Richieste.Utente, c.ServerToClient.Richieste.MacAddress,
                                              c.ServerToClient.Richieste.Licenza, c.ServerToClient.Richieste.Versione}
            Invia(oClient, strRichiesta)
            Console.WriteLine(Ricevi(oReader))
          Next
          ' Stands in for the licence check: the answer is always a refusal.
          Invia(oClient, c.ServerToClient.Informa.LicenzeInsufficienti)
          Dim strMessaggio As String = Ricevi(oReader)
          Do While strMessaggio IsNot Nothing
            Console.WriteLine(strMessaggio)
            strMessaggio = Ricevi(oReader)
          Loop
        Catch ex As IOException
          Console.WriteLine(ex.Message)
        End Try
        Console.WriteLine("Link closed")
      End Using
    Loop
  End Sub

  Private Sub Invia(ByVal oClient As TcpClient, ByVal Messaggio As String)
    Dim bytMessaggio As Byte() = Encoding.ASCII.GetBytes(Messaggio & modGenerale.pcstSeparatoreMessaggi)
    oClient.GetStream.Write(bytMessaggio, 0, bytMessaggio.Length)
  End Sub

  ''' <summary>The next message without its separator, or Nothing once the link is closed.</summary>
  Private Function Ricevi(ByVal oReader As StreamReader) As String
    Dim sbMessaggio As New StringBuilder
    Do
      Dim intCarattere As Integer = oReader.Read
      If intCarattere < 0 Then Return Nothing
      sbMessaggio.Append(ChrW(intCarattere))
    Loop Until sbMessaggio.ToString.EndsWith(modGenerale.pcstSeparatoreMessaggi)
    Return sbMessaggio.ToString(0, sbMessaggio.Length - modGenerale.pcstSeparatoreMessaggi.Length)
  End Function
End Module
