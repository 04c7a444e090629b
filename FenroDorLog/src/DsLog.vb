''' <summary>
''' Appends timed lines to the log file NomeLog.log in PercorsoLog.
''' </summary>
Public Class DsLog
  ' Socket and timer threads write at the same time, so every write takes this lock.
  Private Shared ReadOnly mLock As New Object

  Public Property PercorsoLog As String
  Public Property NomeLog As String

  Public Sub Inzializza()
    Directory.CreateDirectory(PercorsoLog)
  End Sub

  Public Sub EventoLog(ByVal Testo As String, Optional ByVal Tipo As enmTipoEvento = enmTipoEvento.Informazioni)
    SyncLock mLock
      File.AppendAllText(Path.Combine(PercorsoLog, NomeLog & ".log"),
                         String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", Now, Tipo, Testo) & Environment.NewLine)
    End SyncLock
  End Sub
End Class

Public Enum enmTipoEvento
  Informazioni
  Avvertenze
  Warning
End Enum
