Imports System.Globalization
Imports System.IO

''' <summary>
''' Memorizza i cambiamenti dell'indirizzo IP pubblico su un semplice file di testo
''' (una riga per cambio: istante;IPv4;IPv6), leggibile anche al di fuori del programma.
''' </summary>
Public NotInheritable Class RegistroIp
    Private Const FORMATO_DATA As String = "yyyy-MM-dd HH:mm:ss"

    Private ReadOnly _percorso As String

    Private _UltimoIp As String
    Private _UltimoCambio As Date?

    Public ReadOnly Property UltimoIp As String
        Get
            Return _UltimoIp
        End Get
    End Property

    Public ReadOnly Property UltimoCambio As Date?
        Get
            Return _UltimoCambio
        End Get
    End Property

    Public Sub New(percorso As String)
        _percorso = percorso

        Try
            If Not File.Exists(percorso) Then Return

            ' Only the last non-blank line matters. ReadLines streams the file instead of
            ' loading it all into memory.
            Dim ultimaRiga As String = File.ReadLines(percorso) _
                .LastOrDefault(Function(r) r.Trim() <> "")
            If ultimaRiga Is Nothing Then Return

            Dim campi() As String = ultimaRiga.Split(";"c)
            Dim istante As Date
            ' A line with fewer than three fields or an unreadable date is ignored, and the
            ' program starts with no history. The format must match the one Registra writes.
            If campi.Length >= 3 AndAlso Date.TryParseExact(
               campi(0), FORMATO_DATA, CultureInfo.InvariantCulture, DateTimeStyles.None, istante) Then
                _UltimoCambio = istante
                ' Prefers IPv4, as Principale does. An empty field is how Registra writes a
                ' missing address.
                _UltimoIp = If(campi(1) <> "", campi(1), campi(2))
            End If
        Catch ex As IOException
            ' file non leggibile: si parte senza storia
        End Try
    End Sub

    ''' <summary>
    ''' Registra un nuovo IP solo se e' diverso dall'ultimo noto.
    ''' </summary>
    ''' <returns>True se e' avvenuto un cambiamento.</returns>
    Public Function Registra(info As InfoIpPubblico) As Boolean
        ' Ignoring case means IPv6 hex digits in a different case do not count as a change.
        ' When no history exists, UltimoIp is Nothing, so the first address found is always
        ' recorded.
        If String.Equals(info.Principale, UltimoIp, StringComparison.OrdinalIgnoreCase) Then Return False

        ' Memory is updated before the write. A failed write still counts as a change and is
        ' not retried for the same address.
        _UltimoIp = info.Principale
        _UltimoCambio = info.Istante

        Try
            Directory.CreateDirectory(Path.GetDirectoryName(_percorso))
            ' The field order istante;Ipv4;Ipv6 must stay as the constructor reads it.
            File.AppendAllText(_percorso, info.Istante.ToString(FORMATO_DATA, CultureInfo.InvariantCulture) &
                               ";" & info.Ipv4 & ";" & info.Ipv6 & Environment.NewLine)
        Catch ex As IOException
            ' scrittura non riuscita: il cambiamento viene comunque segnalato
        Catch ex As UnauthorizedAccessException
            ' cartella protetta (es. Program Files senza privilegi amministrativi)
        End Try

        Return True
    End Function
End Class
