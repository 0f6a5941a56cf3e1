' Reads the system DNS client cache through WMI and keeps, for each IP text, the distinct
' lowercase names it was resolved from. Aggiorna refills the map at most every five seconds.
' Registra normalises each name and drops duplicates. Nomi and Tutte return the stored lists
' themselves, so callers see later additions.
Imports System.Management
Imports System.Net
Imports System.Runtime.InteropServices

''' <summary>
''' Legge la cache DNS del sistema (provider CIM) per associare ogni IP
''' ai nomi con cui è stato raggiunto.
''' </summary>
Public NotInheritable Class CacheDns
    Private Const MASSIMO_VOCI As Integer = 50000
    Private ReadOnly _nomi As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private _ultimaLettura As Date = Date.MinValue

    Public Sub Aggiorna()
        ' The timestamp is set before the query runs, so a call after a failed or unreadable query
        ' also waits five seconds.
        If (Date.Now - _ultimaLettura).TotalSeconds < 5 Then Return
        _ultimaLettura = Date.Now
        ' Past 50000 IPs the whole map is dropped rather than trimmed, so names disappear until
        ' this read fills it again.
        If _nomi.Count > MASSIMO_VOCI Then _nomi.Clear()

        Try
            Using searcher As New ManagementObjectSearcher("root\StandardCimv2",
                    "SELECT Entry, Name, Data, Type FROM MSFT_DNSClientCache WHERE Status = 0"),
                  risultati As ManagementObjectCollection = searcher.Get()
                For Each riga As ManagementBaseObject In risultati
                    Using riga
                        Dim tipo = Convert.ToInt32(riga("Type"))
                        ' Solo le risposte con un indirizzo IP (A=1, AAAA=28)
                        If tipo <> 1 AndAlso tipo <> 28 Then Continue For
                        Dim indirizzo As IPAddress = Nothing
                        If Not IPAddress.TryParse(TryCast(riga("Data"), String), indirizzo) Then Continue For
                        ' Both the queried entry and the record name are stored, so an IP reached
                        ' through an alias lists both names. Parsing and then calling ToString
                        ' gives the same key text that Nomi builds.
                        Registra(indirizzo.ToString(), TryCast(riga("Entry"), String))
                        Registra(indirizzo.ToString(), TryCast(riga("Name"), String))
                    End Using
                Next
            End Using
        Catch ex As Exception When TypeOf ex Is ManagementException OrElse
                                   TypeOf ex Is COMException OrElse
                                   TypeOf ex Is UnauthorizedAccessException
            ' Cache non leggibile: l'elenco resta com'è
        End Try
    End Sub

    Private Sub Registra(ip As String, nome As String)
        If String.IsNullOrWhiteSpace(nome) Then Return
        nome = nome.Trim().TrimEnd("."c).ToLowerInvariant()
        Dim elenco As List(Of String) = Nothing
        If Not _nomi.TryGetValue(ip, elenco) Then
            elenco = New List(Of String)()
            _nomi(ip) = elenco
        End If
        If Not elenco.Contains(nome) Then elenco.Add(nome)
    End Sub

    Public Function Nomi(ip As IPAddress) As List(Of String)
        Dim elenco As List(Of String) = Nothing
        If _nomi.TryGetValue(ip.ToString(), elenco) Then Return elenco
        Return New List(Of String)()
    End Function

    Public Function Tutte() As IEnumerable(Of KeyValuePair(Of String, List(Of String)))
        Return _nomi
    End Function
End Class
