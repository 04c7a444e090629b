''' <summary>
''' The state of the link, which tells ElaboraComando how to read what arrives.
''' </summary>
Public Class DcTcpAttività
  Public Enum enmDcTcpConnessioneAttivita
    dctca_Idle
    dctca_InvioUtente
    dctca_InvioMacAddress
    dctca_InvioLicenza
    dctca_InvioVersione
    dctca_InvioConfermaConnessione
    dctca_ChiedoInfoDocumento1DaRicevere
    dctca_AttendoInfoDocumento1DaRicevere
    dctca_RicezioneFileScriptDocumentoInCorso
    dctca_RicezioneFileCorpoDocumentoInCorso
    dctca_RicezioneFileIntestazioneDocumentoInCorso
    dctca_ChiedoInfoFile1DaRicevere
    dctca_AttendoInfoFile1DaRicevere
    dctca_RicezioneInCorso
  End Enum

  Public Property Codice As enmDcTcpConnessioneAttivita = enmDcTcpConnessioneAttivita.dctca_Idle
End Class
