Imports System.IO
Imports System.Text

''' <summary>
''' Accesso ai documenti legali in formato testo semplice (EULA, informativa,
''' ...). La traduzione e' scelta sulla lingua corrente del programma.
''' </summary>
Public Module TestiLegali

    ''' <summary>
    ''' Nome file dell'EULA compatibile con la lingua corrente del programma.
    ''' </summary>
    Public Function Contratto() As String
        ' Every UI language other than Italian gets the English text.
        Return If(Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "it",
                  "EULA-it.txt", "EULA-en.txt")
    End Function

    ''' <summary>Legge il contenuto di un testo legale integrato.</summary>
    Public Function Testo(nome As String) As String
        Using flusso = GetType(TestiLegali).Assembly.GetManifestResourceStream(nome)
            ' A resource name not in the assembly returns Nothing instead of throwing.
            If flusso Is Nothing Then Return Nothing
            Using lettore As New StreamReader(flusso, Encoding.UTF8)
                Return lettore.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>Apre un testo legale nel visualizzatore esterno.</summary>
    Public Sub Apri(nome As String)
        Try
            ' The text is copied to a temporary file because the external viewer needs a path;
            ' Process.Start opens it with the program registered for the extension.
            Dim percorso = Path.Combine(Path.GetTempPath(), "MonitorPC-" & nome)
            File.WriteAllText(percorso, Testo(nome), Encoding.UTF8)
            ApriEsterno(percorso)
        Catch ex As Exception
            ' Any failure in writing or opening only shows a warning and is never rethrown.
            MessageBox.Show("Impossibile aprire " & nome & ": " & ex.Message,
                            "MonitorPC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Module
