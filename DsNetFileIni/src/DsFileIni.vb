''' <summary>
''' Reads and writes INI files as plain text: [Sezione] lines, then Chiave=Valore lines. Names are
''' matched without regard to case, and a missing file reads as empty.
''' </summary>
Public Class DsFileIni
  ''' <summary>
  ''' Returns at most Dimensione - 1 characters of the value, or Predefinito when the key is missing.
  ''' </summary>
  Public Function ReadIniString(ByVal FileIni As String, ByVal Sezione As String, ByVal Chiave As String,
                                ByVal Predefinito As String, ByVal Dimensione As Integer) As String
    Dim lstRighe As List(Of String) = LeggiRighe(FileIni)
    Dim strValore As String = Predefinito
    Dim intRiga As Integer = CercaChiave(lstRighe, Sezione, Chiave, Nothing)

    If intRiga >= 0 Then strValore = lstRighe(intRiga).Substring(lstRighe(intRiga).IndexOf("="c) + 1).Trim
    If strValore.Length >= Dimensione Then strValore = strValore.Substring(0, Math.Max(Dimensione - 1, 0))
    Return strValore
  End Function

  ''' <summary>
  ''' Returns the value as a whole number, or Predefinito when the key is missing or not a number.
  ''' </summary>
  Public Function ReadIniNumber(ByVal FileIni As String, ByVal Sezione As String, ByVal Chiave As String,
                                ByVal Predefinito As Integer) As Integer
    Dim intValore As Integer

    If Integer.TryParse(ReadIniString(FileIni, Sezione, Chiave, String.Empty, 256), intValore) Then Return intValore
    Return Predefinito
  End Function

  ''' <summary>
  ''' Replaces the key's value, or adds the key at the end of its section, adding the section at the
  ''' end of the file when it is missing.
  ''' </summary>
  Public Sub WriteIniString(ByVal FileIni As String, ByVal Sezione As String, ByVal Chiave As String, ByVal Valore As String)
    Dim lstRighe As List(Of String) = LeggiRighe(FileIni)
    Dim intFineSezione As Integer
    Dim intRiga As Integer = CercaChiave(lstRighe, Sezione, Chiave, intFineSezione)

    If intRiga >= 0 Then
      lstRighe(intRiga) = Chiave & "=" & Valore
    ElseIf intFineSezione >= 0 Then
      lstRighe.Insert(intFineSezione, Chiave & "=" & Valore)
    Else
      lstRighe.Add("[" & Sezione & "]")
      lstRighe.Add(Chiave & "=" & Valore)
    End If
    File.WriteAllLines(FileIni, lstRighe)
  End Sub

  Private Shared Function LeggiRighe(ByVal FileIni As String) As List(Of String)
    If File.Exists(FileIni) Then Return New List(Of String)(File.ReadAllLines(FileIni))
    Return New List(Of String)
  End Function

  ''' <summary>
  ''' Returns the line of the key in the section, or -1. FineSezione gets the line after the
  ''' section's last key, or -1 when there is no such section.
  ''' </summary>
  Private Shared Function CercaChiave(ByVal Righe As List(Of String), ByVal Sezione As String, ByVal Chiave As String,
                                      ByRef FineSezione As Integer) As Integer
    Dim blnInSezione As Boolean = False

    FineSezione = -1
    For i As Integer = 0 To Righe.Count - 1
      Dim strRiga As String = Righe(i).Trim

      If strRiga.StartsWith("[") AndAlso strRiga.EndsWith("]") Then
        blnInSezione = String.Equals(strRiga.Substring(1, strRiga.Length - 2).Trim, Sezione, StringComparison.OrdinalIgnoreCase)
        If blnInSezione Then FineSezione = i + 1
      ElseIf blnInSezione AndAlso strRiga <> String.Empty Then
        FineSezione = i + 1
        Dim intUguale As Integer = strRiga.IndexOf("="c)
        If intUguale > 0 AndAlso String.Equals(strRiga.Substring(0, intUguale).Trim, Chiave, StringComparison.OrdinalIgnoreCase) Then
          Return i
        End If
      End If
    Next
    Return -1
  End Function
End Class
