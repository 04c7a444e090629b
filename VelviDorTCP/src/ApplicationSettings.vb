Namespace My
  ''' <summary>
  ''' The settings of DcTcp, read from DcSettings.ini beside the program on every access. A relative
  ''' PercorsoLavoro is taken from the program's folder.
  ''' </summary>
  <HideModuleName>
  Friend Module ApplicationSettings
    ''' <summary>
    ''' Every property reopens and reads the ini file, so values written with WriteIniString before
    ''' an object reads them are seen without a restart.
    ''' </summary>
    Friend Class DcSettings
      Private Shared Function Leggi(ByVal Chiave As String) As String
        ' A missing file or key gives String.Empty. Size 1024 keeps at most 1023 characters.
        Return New DsNetFileIni.DsFileIni().ReadIniString(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DcSettings.ini"),
                                                          "DcSettings", Chiave, String.Empty, 1024)
      End Function

      Public Shared ReadOnly Property PercorsoLavoro As String
        Get
          ' Path.Combine drops the base when the second part is rooted, so an absolute
          ' PercorsoLavoro is used as it stands.
          Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Leggi("PercorsoLavoro"))
        End Get
      End Property
      Public Shared ReadOnly Property IndirizzoRemoto As String
        Get
          Return Leggi("IndirizzoRemoto")
        End Get
      End Property
      Public Shared ReadOnly Property PortaRemota As Integer
        Get
          ' A value that is not a whole number makes CInt throw on each read.
          Return CInt(Leggi("PortaRemota"))
        End Get
      End Property
      Public Shared ReadOnly Property Utente As String
        Get
          Return Leggi("Utente")
        End Get
      End Property
      Public Shared ReadOnly Property Licenza As String
        Get
          Return Leggi("Licenza")
        End Get
      End Property
      Public Shared ReadOnly Property InviaDocumento As Boolean
        Get
          ' CBool accepts True or False and numeric text, where any nonzero number is True.
          Return CBool(Leggi("InviaDocumento"))
        End Get
      End Property
      Public Shared ReadOnly Property EmulaFronteRetro As Boolean
        Get
          Return CBool(Leggi("EmulaFronteRetro"))
        End Get
      End Property
      Public Shared ReadOnly Property UsaCompressione As Boolean
        Get
          Return CBool(Leggi("UsaCompressione"))
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Recomputed from PercorsoLavoro on each access, like the two folders below.
    ''' </summary>
    Friend ReadOnly Property DirectoryRicezione As String
      Get
        Return Path.Combine(DcSettings.PercorsoLavoro, "Ricezione")
      End Get
    End Property
    Friend ReadOnly Property DirectoryCorpi As String
      Get
        Return Path.Combine(DcSettings.PercorsoLavoro, "Corpi")
      End Get
    End Property
    Friend ReadOnly Property DirectoryDocumenti As String
      Get
        Return Path.Combine(DcSettings.PercorsoLavoro, "Documenti")
      End Get
    End Property
  End Module
End Namespace
