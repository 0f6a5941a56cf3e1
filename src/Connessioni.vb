Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>Una connessione di rete del computer, su IPv4 o IPv6.</summary>
''' <remarks>In ascolto: un'apertura, non un traffico stabilito. Senza porta:
''' nessuna su UDP (il campo resta a zero).</remarks>
Public NotInheritable Class Connessione
    Public Protocollo As String
    Public IndirizzoLocale As IPAddress
    Public PortaLocale As Integer
    Public IndirizzoRemoto As IPAddress
    Public PortaRemota As Integer
    Public Stato As String = ""
    Public Pid As Integer
    Public Processo As String = ""
    Public Host As String = ""
    Public Livello As LivelloRischio
    Public Motivo As String = ""
End Class

''' <summary>Lettura delle connessioni di rete di Windows.</summary>
''' <remarks>Legge le tabelle della pila di rete di Windows tramite la sua API
''' nativa, senza processi esterni: parla TCP e UDP su IPv4 e IPv6. A ciascuna
''' connessione collega il nome del processo che la detiene.</remarks>
Public Module Connessioni
    Public Const STATO_STABILITA = "Stabilita"

    Private Const AF_INET As Integer = 2
    Private Const AF_INET6 As Integer = 23

    Private Const TCP_TABLE_OWNER_PID_ALL As Integer = 5
    Private Const UDP_TABLE_OWNER_PID As Integer = 1
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

    Private Const PROCESS_QUERY_LIMITED_INFORMATION As Integer = &H1000

    <DllImport("iphlpapi.dll")>
    Private Function GetExtendedTcpTable(pTable As IntPtr, ByRef pdwSize As Integer, bOrder As Boolean, ulAf As Integer, tableClass As Integer, reserved As Integer) As Integer
    End Function

    <DllImport("iphlpapi.dll")>
    Private Function GetExtendedUdpTable(pTable As IntPtr, ByRef pdwSize As Integer, bOrder As Boolean, ulAf As Integer, tableClass As Integer, reserved As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function OpenProcess(dwDesiredAccess As Integer, bInheritHandle As Boolean, dwProcessId As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function QueryFullProcessImageName(hProcess As IntPtr, dwFlags As Integer, lpExeName As StringBuilder, ByRef lpdwSize As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")>
    Private Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>Elenca le connessioni di rete, ciascuna col processo a cui è collegata.</summary>
    Public Function Leggi() As List(Of Connessione)
        Dim elenco As New List(Of Connessione)
        LeggiTcp(elenco, AF_INET)
        LeggiTcp(elenco, AF_INET6)
        LeggiUdp(elenco, AF_INET)
        LeggiUdp(elenco, AF_INET6)

        Dim nomi = NomiProcessi()
        For Each c In elenco
            Dim nome As String = Nothing
            ' The tables are read before the process list, so a process that has ended in
            ' between shows as "(terminato)".
            c.Processo = If(nomi.TryGetValue(c.Pid, nome), nome, "(terminato)")
        Next
        Return elenco
    End Function

    ''' <summary>Percorso del programma da cui un processo è stato avviato,
    ''' oppure Nothing se non è accessibile o è già terminato.</summary>
    Public Function PercorsoProcesso(pid As Integer) As String
        Dim maniglia = OpenProcess(PROCESS_QUERY_LIMITED_INFORMATION, False, pid)
        ' A zero handle means access was denied or the process no longer exists.
        If maniglia = IntPtr.Zero Then Return Nothing
        Try
            Dim buffer As New StringBuilder(1024)
            Dim dimensione As Integer = buffer.Capacity
            ' On success, dimensione holds the number of characters written. Paths longer than
            ' the 1024-character buffer make the call fail and return Nothing.
            If QueryFullProcessImageName(maniglia, 0, buffer, dimensione) Then Return buffer.ToString(0, dimensione)
            Return Nothing
        Finally
            CloseHandle(maniglia)
        End Try
    End Function

    ''' <summary>Delega a GetExtendedTcpTable oppure a GetExtendedUdpTable.</summary>
    Private Delegate Function LetturaTabella(pTable As IntPtr, ByRef pdwSize As Integer, bOrder As Boolean, ulAf As Integer, tableClass As Integer, reserved As Integer) As Integer
    Private Sub LeggiTcp(elenco As List(Of Connessione), famiglia As Integer)
        Dim dati = LeggiTabella(AddressOf GetExtendedTcpTable, famiglia, TCP_TABLE_OWNER_PID_ALL)
        If dati Is Nothing Then Return

        Dim sei As Boolean = (famiglia = AF_INET6)
        ' IPv4 row: state, address, port, remote address, remote port and pid, each 4 bytes,
        ' so 24 bytes. IPv6 row: for each endpoint a 16-byte address, 4-byte scope and 4-byte
        ' port (48 bytes), then state and pid, so 56 bytes.
        Dim dimRiga As Integer = If(sei, 56, 24) ' MIB_TCP[6]ROW_OWNER_PID
        For Each pos In PosizioniRighe(dati, dimRiga)

            Dim c As New Connessione With {.Protocollo = If(sei, "TCPv6", "TCP")}
            If sei Then
                ' In IPv6 rows the state comes after both endpoints, at offset 48. In IPv4
                ' rows it is the first field.
                c.IndirizzoLocale = Indirizzo(dati, pos, 16, BitConverter.ToUInt32(dati, pos + 16))
                c.PortaLocale = Porta(dati, pos + 20)
                c.IndirizzoRemoto = Indirizzo(dati, pos + 24, 16, BitConverter.ToUInt32(dati, pos + 40))
                c.PortaRemota = Porta(dati, pos + 44)
                c.Stato = NomeStato(BitConverter.ToInt32(dati, pos + 48))
                c.Pid = BitConverter.ToInt32(dati, pos + 52)
            Else
                c.Stato = NomeStato(BitConverter.ToInt32(dati, pos))
                c.IndirizzoLocale = Indirizzo(dati, pos + 4, 4, 0)
                c.PortaLocale = Porta(dati, pos + 8)
                c.IndirizzoRemoto = Indirizzo(dati, pos + 12, 4, 0)
                c.PortaRemota = Porta(dati, pos + 16)
                c.Pid = BitConverter.ToInt32(dati, pos + 20)
            End If
            elenco.Add(c)
        Next
    End Sub

    Private Sub LeggiUdp(elenco As List(Of Connessione), famiglia As Integer)
        Dim dati = LeggiTabella(AddressOf GetExtendedUdpTable, famiglia, UDP_TABLE_OWNER_PID)
        If dati Is Nothing Then Return

        Dim sei As Boolean = (famiglia = AF_INET6)
        ' UDP rows have no remote side and no state: 4 + 4 + 4 = 12 bytes for IPv4, and 16 + 4
        ' + 4 + 4 = 28 for IPv6.
        Dim dimRiga As Integer = If(sei, 28, 12) ' MIB_UDP[6]ROW_OWNER_PID
        For Each pos In PosizioniRighe(dati, dimRiga)

            Dim c As New Connessione With {.Protocollo = If(sei, "UDPv6", "UDP")}
            If sei Then
                c.IndirizzoLocale = Indirizzo(dati, pos, 16, BitConverter.ToUInt32(dati, pos + 16))
                c.PortaLocale = Porta(dati, pos + 20)
                c.Pid = BitConverter.ToInt32(dati, pos + 24)
            Else
                c.IndirizzoLocale = Indirizzo(dati, pos, 4, 0)
                c.PortaLocale = Porta(dati, pos + 4)
                c.Pid = BitConverter.ToInt32(dati, pos + 8)
            End If
            elenco.Add(c)
        Next
    End Sub

    ''' <summary>Scarica una tabella dalle API di rete, riprovando con lo spazio
    ''' giusto se il primo tentativo risulta troppo piccolo.</summary>
    ''' <param name="api">GetExtendedTcpTable oppure GetExtendedUdpTable.</param>
    Private Function LeggiTabella(api As LetturaTabella, famiglia As Integer, classe As Integer) As Byte()
        Dim dimensione As Integer = 0
        For tentativo As Integer = 1 To 5
            ' With a null pointer the call only reports the size it needs, so its return value
            ' is ignored. A size of zero means there is no table, and Nothing is returned.
            api(IntPtr.Zero, dimensione, True, famiglia, classe, 0)
            If dimensione <= 0 Then Return Nothing
            ' Adds 4096 bytes of slack because the table can grow between the size query and
            ' the real read. If it still does not fit, the call is retried up to five times,
            ' and then Nothing is returned.
            dimensione += 4096

            Dim buffer As IntPtr = Marshal.AllocHGlobal(dimensione)
            Try
                Dim esito = api(buffer, dimensione, True, famiglia, classe, 0)
                If esito = 0 Then
                    ' The copy includes the slack. Only the row count limits what is read
                    ' later, so trailing bytes are never interpreted.
                    Dim dati(dimensione - 1) As Byte
                    Marshal.Copy(buffer, dati, 0, dimensione)
                    Return dati
                End If
                If esito <> ERROR_INSUFFICIENT_BUFFER Then Return Nothing
            Finally
                ' Runs on every path, including the Return inside Try, because the data has
                ' already been copied into a managed array.
                Marshal.FreeHGlobal(buffer)
            End Try
        Next
        Return Nothing
    End Function

    Private Function Indirizzo(dati As Byte(), pos As Integer, lunghezza As Integer, scope As UInteger) As IPAddress
        Dim byteIndirizzo As Byte() = New Byte(lunghezza - 1) {}
        Array.Copy(dati, pos, byteIndirizzo, 0, lunghezza)
        ' Only IPv6 addresses carry a scope id. The 4-byte constructor takes none.
        If lunghezza = 16 Then Return New IPAddress(byteIndirizzo, scope)
        Return New IPAddress(byteIndirizzo)
    End Function

    ''' <summary>La porta nell'ordine di rete (big-endian) in cui si trova nella
    ''' tabella di Windows.</summary>
    Private Function Porta(dati As Byte(), pos As Integer) As Integer
        ' Only the first two bytes of the 4-byte port field are read, high byte first.
        ' Example: 0x01, 0xBB gives 443.
        Return (CInt(dati(pos)) << 8) Or dati(pos + 1)
    End Function

    Private Function NomeStato(stato As Integer) As String
        Select Case stato
            Case 1 : Return "Chiusa"
            Case 2 : Return "In ascolto"
            Case 3 : Return "SYN inviato"
            Case 4 : Return "SYN ricevuto"
            Case 5 : Return STATO_STABILITA
            Case 6 : Return "FIN_WAIT1"
            Case 7 : Return "FIN_WAIT2"
            Case 8 : Return "CLOSE_WAIT"
            Case 9 : Return "CLOSING"
            Case 10 : Return "LAST_ACK"
            Case 11 : Return "TIME_WAIT"
            Case 12 : Return "DELETE_TCB"
            ' Unknown state codes are shown as their number.
            Case Else : Return stato.ToString()
        End Select
    End Function

    Private Function NomiProcessi() As Dictionary(Of Integer, String)
        Dim nomi As New Dictionary(Of Integer, String)
        For Each p In Process.GetProcesses()
            Try
                nomi(p.Id) = p.ProcessName
            Catch ex As InvalidOperationException
                ' il processo è terminato proprio in questo momento
            Finally
                p.Dispose()
            End Try
        Next

        ' Convenzioni Windows: sono connessioni reali, ma non esiste un
        ' processo cui attribuirle.
        nomi(0) = "Processo inattivo del sistema"
        ' Pid 4 keeps the name from the snapshot if it is already there, while pid 0 is always
        ' overwritten.
        If Not nomi.ContainsKey(4) Then nomi(4) = "System"
        Return nomi
    End Function

    ''' <summary>Le righe di lunghezza dimRiga contenute in un'istantanea di una
    ''' tabella di rete.</summary>
    Private Iterator Function PosizioniRighe(dati As Byte(), dimRiga As Integer) As IEnumerable(Of Integer)
        ' With fewer than 4 bytes there is no row count to read.
        If dati.Length < 4 Then Return

        ' Primo intero: conteggio delle righe.
        Dim righe = Math.Min(BitConverter.ToInt32(dati, 0),
                (dati.Length - 4) \ dimRiga)
        For indice As Integer = 0 To righe - 1
            Yield 4 + indice * dimRiga ' salta il conteggio delle righe
        Next
    End Function
End Module
