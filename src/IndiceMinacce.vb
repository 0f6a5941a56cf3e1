Imports System.Net

''' <summary>
''' Definizione di una fonte di minacce.
''' </summary>
Public NotInheritable Class FonteMinacce
    Public Nome As String
    Public Url As String
    Public NomeFile As String                    ' copia locale nella cartella dati
    Public Formato As FormatoLista
    Public Livello As LivelloRischio
    Public Descrizione As String

    ' Esito dell'ultimo aggiornamento
    Public Voci As Integer
    Public Aggiornata As Date?
    Public Errore As String = ""
End Class

''' <summary>
''' Indice in memoria delle voci presenti nelle liste di minacce. Gli IPv4
''' puntuali sono indicizzati in un dizionario, gli intervalli CIDR diventano
''' un elenco ordinato di reti a cui si applica una ricerca binaria.
''' </summary>
Public NotInheritable Class IndiceMinacce
    ''' <summary>
    ''' Shared empty index.
    ''' </summary>
    Public Shared ReadOnly Vuoto As New IndiceMinacce

    ''' <summary>
    ''' Domini affidabili che non vengono mai segnalati.
    ''' </summary>
    Private Shared ReadOnly Affidabili As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "google.com", "googleapis.com", "gstatic.com", "youtube.com", "gmail.com",
        "microsoft.com", "microsoftonline.com", "live.com", "office.com", "office.net",
        "windows.com", "windowsupdate.com", "bing.com", "msn.com", "skype.com",
        "apple.com", "icloud.com", "amazon.com", "amazon.it", "facebook.com",
        "instagram.com", "whatsapp.com", "whatsapp.net", "github.com", "cloudflare.com",
        "akamai.net", "akamaiedge.net", "mozilla.org", "anthropic.com", "claude.ai",
        "paypal.com", "linkedin.com", "dropbox.com", "adobe.com", "zoom.us"}

    Private ReadOnly _ip As New Dictionary(Of UInteger, FonteMinacce)
    Private ReadOnly _ipv6 As New Dictionary(Of String, FonteMinacce)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _domini As New Dictionary(Of String, FonteMinacce)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _retiDaOrdinare As New List(Of Rete)
    ''' <summary>
    ''' After Completa, sorted by Inizio with no overlaps, which the binary search in CercaIp relies
    ''' on.
    ''' </summary>
    Private _reti As Rete() = {}

    Public ReadOnly Property TotaleVoci As Integer
        Get
            ' Counts merged ranges, not the networks as listed.
            Return _ip.Count + _ipv6.Count + _domini.Count + _reti.Length
        End Get
    End Property

    ' Tenta l'inserimento di una voce in formato "ip" o "ip/prefisso".
    ' Restituisce False se la voce non e' valida.
    Friend Function AggiungiIndirizzo(testo As String, fonte As FonteMinacce) As Boolean
        Dim prefisso = 32
        Dim barra = testo.IndexOf("/"c)
        ' Requiring barra > 0 makes text starting with "/" fail parsing instead of yielding an
        ' empty address.
        If barra > 0 Then
            If Not Integer.TryParse(testo.Substring(barra + 1), prefisso) Then Return False
            testo = testo.Substring(0, barra)
        End If
        Dim ip As System.Net.IPAddress = Nothing
        If Not System.Net.IPAddress.TryParse(testo, ip) Then Return False

        If ip.AddressFamily = Sockets.AddressFamily.InterNetworkV6 Then
            If barra > 0 Then Return False 'reti IPv6 non supportate
            ' Keyed by IPAddress.ToString(), so different spellings of the same IPv6 address share
            ' one entry.
            Registra(_ipv6, ip.ToString(), fonte)
        Else
            ' Only /8 to /32 are accepted; /32 becomes a point entry.
            If prefisso < 8 OrElse prefisso > 32 Then Return False 'gli intervalli piu' grandi sono controproducenti
            Dim numero = InNumero(ip)
            If prefisso = 32 Then
                Registra(_ip, numero, fonte)
            Else
                Dim maschera = If(prefisso = 0, 0UI, &HFFFFFFFFUI << (32 - prefisso))
                ' Networks stay buffered and are not seen by CercaIp until Completa runs.
                _retiDaOrdinare.Add(New Rete With {.Inizio = numero And maschera,
                                                   .Fine = (numero And maschera) Or Not maschera, .Fonte = fonte})
            End If
        End If
        Return True
    End Function

    Friend Function AggiungiDominio(testo As String, fonte As FonteMinacce) As Boolean
        Dim voce = testo.Trim().TrimEnd("."c).ToLowerInvariant()
        ' Entries need at least four characters, a dot and no space; case and a trailing dot are
        ' normalised away.
        If voce.Length < 4 OrElse voce.IndexOf("."c) < 0 OrElse voce.IndexOf(" "c) >= 0 Then Return False 'voce non valida
        If voce = "localhost" Then Return False
        Registra(_domini, voce, fonte)
        Return True
    End Function

    ''' <summary>
    ''' La stessa voce puo' comparire in piu' fonti: vince quella con il
    ''' livello di rischio maggiore.
    ''' </summary>
    Private Shared Sub Registra(Of T)(tabella As Dictionary(Of T, FonteMinacce),
                                      chiave As T, fonte As FonteMinacce)
        Dim esistente As FonteMinacce = Nothing
        ' Strict comparison: at equal level the first registered source is kept.
        If Not tabella.TryGetValue(chiave, esistente) OrElse esistente.Livello < fonte.Livello Then tabella(chiave) = fonte
    End Sub

    ''' <summary>
    ''' Call once after all entries are added: _reti is replaced by the buffered networks alone, so
    ''' earlier ranges are dropped.
    ''' </summary>
    Friend Sub Completa()
        ' Le reti sovrapposte si fondono in intervalli unici.
        Dim fusi As New List(Of Rete)
        For Each rete In _retiDaOrdinare.OrderBy(Function(x) x.Inizio)
            Dim ultimo = If(fusi.Count > 0, fusi(fusi.Count - 1), Nothing)
            ' Only overlapping ranges merge; adjacent ones, where Inizio = Fine + 1, stay
            ' separate. A merged range keeps the source of its lowest-starting network.
            If ultimo IsNot Nothing AndAlso rete.Inizio <= ultimo.Fine Then
                If rete.Fine > ultimo.Fine Then ultimo.Fine = rete.Fine
            Else
                ' A copy, so widening Fine never alters the buffered entries.
                fusi.Add(New Rete With {.Inizio = rete.Inizio, .Fine = rete.Fine, .Fonte = rete.Fonte})
            End If
        Next
        _reti = fusi.ToArray()
        _retiDaOrdinare.Clear()
    End Sub

    ' Verifica se l'IP e' nella lista
    Public Function CercaIp(ip As System.Net.IPAddress) As FonteMinacce
        Dim fonte As FonteMinacce = Nothing
        If ip.AddressFamily = Sockets.AddressFamily.InterNetworkV6 Then
            ' IPv4-mapped addresses are looked up in the IPv4 tables.
            If ip.IsIPv4MappedToIPv6 Then Return CercaIp(ip.MapToIPv4())
            _ipv6.TryGetValue(ip.ToString(), fonte)
            Return fonte
        End If
        Dim numero = InNumero(ip)
        If _ip.TryGetValue(numero, fonte) Then Return fonte

        ' Finds the last range starting at or below the address; since ranges don't overlap, only
        ' that one can contain it.
        Dim inf = 0, sup = _reti.Length - 1, candidato = -1
        While inf <= sup
            Dim meta = (inf + sup) \ 2
            If _reti(meta).Inizio <= numero Then
                candidato = meta
                inf = meta + 1
            Else
                sup = meta - 1
            End If
        End While
        If candidato >= 0 AndAlso numero <= _reti(candidato).Fine Then Return _reti(candidato).Fonte
        Return Nothing
    End Function

    ' Ricerca per dominio, scendendo di livello in livello (badge.dev.tracker.io
    ' → dev.tracker.io → tracker.io): la voce trovata viene restituita in
    ' voceTrovata per l'evidenziazione nella griglia.
    Public Function CercaDominio(nome As String, ByRef voceTrovata As String) As FonteMinacce
        voceTrovata = Nothing
        If String.IsNullOrEmpty(nome) Then Return Nothing
        Dim candidati = Suffissi(nome.TrimEnd("."c).ToLowerInvariant())
        ' Any trusted suffix excludes the whole name, even when a more specific subdomain is
        ' listed.
        If candidati.Any(Function(s) Affidabili.Contains(s)) Then Return Nothing

        ' Candidates run from most to least specific, so the longest listed match wins.
        For Each chiave In candidati
            Dim fonte As FonteMinacce = Nothing
            If _domini.TryGetValue(chiave, fonte) Then
                voceTrovata = chiave
                Return fonte
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' I sottodomini da verificare: "a.b.c" → {"a.b.c", "b.c"}. Il solo TLD
    ''' (es. "cc") non si esamina: qualsiasi sito col TLD "cc" si
    ''' chiuderebbe.
    ''' </summary>
    Private Shared Function Suffissi(nome As String) As List(Of String)
        Dim lista As New List(Of String)
        ' A name without a dot, or starting with one, gives an empty list and is never matched.
        While nome.IndexOf("."c) > 0
            lista.Add(nome)
            nome = nome.Substring(nome.IndexOf("."c) + 1)
        End While
        Return lista
    End Function

    Friend Shared Function InNumero(ip As System.Net.IPAddress) As UInteger
        Dim b = ip.GetAddressBytes()
        Return CUInt(b(0)) << 24 Or CUInt(b(1)) << 16 Or CUInt(b(2)) << 8 Or b(3)
    End Function

    Private NotInheritable Class Rete
        Public Inizio As UInteger
        Public Fine As UInteger
        Public Fonte As FonteMinacce
    End Class
End Class
