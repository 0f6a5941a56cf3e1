' Keeps received and sent byte totals per day in memory, sorted by date. They are loaded from the
' file in the constructor and written back by Salva only after Aggiungi has changed something.
' Giorno and Mese read the totals for a day or for a calendar month, and Giorni lists the days
' newest first.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Traffico storico, conservato un giorno per riga:
''' Giorno;ByteRicevuti;ByteInviati. La scrittura passa da un file temporaneo
''' che poi sostituisce il precedente, per non lasciare uno storico a meta'
''' se il PC si spegne nel mezzo del salvataggio.
''' </summary>
Public NotInheritable Class Storico

    ''' <summary>
    ''' The same pattern and the invariant culture are used both to parse and to write, so the file
    ''' reads back the same way under any locale.
    ''' </summary>
    Private Const FORMATO_GIORNO As String = "yyyy-MM-dd"

    Private ReadOnly _percorso As String
    Private ReadOnly _giorni As New SortedDictionary(Of Date, Long())
    ''' <summary>
    ''' Aggiungi sets this and a successful Salva clears it, so an unchanged history is never
    ''' rewritten.
    ''' </summary>
    Private _modificato As Boolean

    Public ReadOnly Property Percorso As String
        Get
            Return _percorso
        End Get
    End Property

    Public Sub New(percorso As String)
        _percorso = percorso
        ' With a null path the history lives only in memory, and Salva also returns early.
        If percorso Is Nothing OrElse Not File.Exists(percorso) Then Return
        For Each riga In File.ReadAllLines(percorso)
            Dim pezzi = riga.Split(";"c)
            Dim giorno As Date
            Dim ricevuti As Long
            Dim inviati As Long
            ' Lines that fail to parse are skipped, including the header, because "Giorno" is not
            ' a date. If a day appears twice, the later line overwrites the earlier one.
            If pezzi.Length >= 3 AndAlso
               Date.TryParseExact(pezzi(0), FORMATO_GIORNO, CultureInfo.InvariantCulture, DateTimeStyles.None, giorno) AndAlso
               Long.TryParse(pezzi(1), ricevuti) AndAlso Long.TryParse(pezzi(2), inviati) Then _
                _giorni(giorno) = New Long() {ricevuti, inviati}
        Next
    End Sub

    Public Sub Aggiungi(istante As Date, rx As Long, tx As Long)
        ' A sample with no traffic creates no day entry and does not mark the history as changed.
        If rx = 0 AndAlso tx = 0 Then Return
        Dim riga As Long() = Nothing
        ' The key is istante.Date, so samples at 09:00 and at 23:59 on the same day add into one
        ' entry.
        If Not _giorni.TryGetValue(istante.Date, riga) Then
            riga = New Long(1) {}
            _giorni(istante.Date) = riga
        End If
        riga(0) += rx
        riga(1) += tx
        _modificato = True
    End Sub

    Public Function Giorno(quando As Date) As Long()
        Dim riga As Long() = Nothing
        ' A copy is returned so callers cannot change the stored totals. A missing day gives {0,
        ' 0}.
        Return If(_giorni.TryGetValue(quando.Date, riga),
            New Long() {riga(0), riga(1)}, New Long(1) {})
    End Function

    Public Function Mese(quando As Date) As Long()
        Dim totale As Long() = New Long(1) {}
        ' For example, 15 March sums every March entry of that same year.
        For Each coppia In _giorni
            If coppia.Key.Year = quando.Year AndAlso coppia.Key.Month = quando.Month Then
                totale(0) += coppia.Value(0)
                totale(1) += coppia.Value(1)
            End If
        Next
        Return totale
    End Function

    Public Function Giorni() As IEnumerable(Of KeyValuePair(Of Date, Long()))
        ' The dictionary iterates in ascending date order, so reversing it gives the newest day
        ' first.
        Return _giorni.Reverse()
    End Function

    Public Sub Salva()
        If Not _modificato OrElse _percorso Is Nothing Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(_percorso))
        Dim temporaneo = _percorso & ".tmp"
        Dim sb As New StringBuilder()
        sb.AppendLine("Giorno;ByteRicevuti;ByteInviati")
        For Each coppia In _giorni
            sb.Append(coppia.Key.ToString(FORMATO_GIORNO, CultureInfo.InvariantCulture)).Append(";"c).
               Append(coppia.Value(0)).Append(";"c).
               Append(coppia.Value(1)).AppendLine()
        Next
        File.WriteAllText(temporaneo, sb.ToString(), Encoding.UTF8)
        ' File.Replace needs an existing destination, so the first save moves the temporary file
        ' instead.
        If Not File.Exists(_percorso) Then
            File.Move(temporaneo, _percorso)
        Else
            Try
                File.Replace(temporaneo, _percorso, Nothing)
            Catch ex As IOException
                ' If the replace fails with an IOException, the temporary file is copied over the
                ' destination and then deleted.
                File.Copy(temporaneo, _percorso, True)
                File.Delete(temporaneo)
            End Try
        End If
        ' The flag is reached only after a successful write. If an exception occurs, the flag
        ' stays set and the next Salva tries again.
        _modificato = False
    End Sub
End Class
