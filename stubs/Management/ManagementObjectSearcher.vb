' STAND-IN: a small replacement for the framework's System.Management (WMI), which throws
' NotImplementedException under Mono and has no WMI behind it off Windows. Built and referenced
' instead of the framework assembly only where the build is not on Windows. It answers the one
' query MonitorPC's CacheDns makes, MSFT_DNSClientCache in root\StandardCimv2: Windows' DNS client
' cache holds the hosts file's entries beside the names looked up, and this machine has no DNS
' cache, so the rows come from a hosts-format file, /etc/hosts or the file named by the
' MONITORPC_HOSTS environment variable. Any other namespace or class raises ManagementException.
Imports System.Collections
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementException
        Inherits SystemException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementBaseObject
        Implements IDisposable

        Private ReadOnly _proprieta As Dictionary(Of String, Object)

        Friend Sub New(proprieta As Dictionary(Of String, Object))
            _proprieta = proprieta
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Dim valore As Object = Nothing
                If Not _proprieta.TryGetValue(propertyName, valore) Then Throw New ManagementException("Not found: " & propertyName)
                Return valore
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _righe As List(Of ManagementBaseObject)

        Friend Sub New(righe As List(Of ManagementBaseObject))
            _righe = righe
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _righe.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly _scope As String
        Private ReadOnly _query As String

        Public Sub New(scope As String, queryString As String)
            _scope = scope
            _query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim forma = Regex.Match(_query, "^\s*SELECT\s+.+?\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'?([^']*?)'?\s*)?$", RegexOptions.IgnoreCase)
            If Not forma.Success Then Throw New ManagementException("Invalid query")
            If Not String.Equals(_scope, "root\StandardCimv2", StringComparison.OrdinalIgnoreCase) Then Throw New ManagementException("Invalid namespace")
            If Not String.Equals(forma.Groups(1).Value, "MSFT_DNSClientCache", StringComparison.OrdinalIgnoreCase) Then Throw New ManagementException("Invalid class")

            Dim righe = RigheCacheDns()
            If forma.Groups(2).Success Then
                Dim proprieta = forma.Groups(2).Value, valore = forma.Groups(3).Value
                righe = righe.Where(Function(r) Convert.ToString(r(proprieta)) = valore).ToList()
            End If
            Return New ManagementObjectCollection(righe)
        End Function

        ''' <summary>One row for each address/name pair of the hosts-format file.</summary>
        Private Shared Function RigheCacheDns() As List(Of ManagementBaseObject)
            Dim righe As New List(Of ManagementBaseObject)
            Dim percorso = Environment.GetEnvironmentVariable("MONITORPC_HOSTS")
            If String.IsNullOrWhiteSpace(percorso) Then percorso = "/etc/hosts"
            If Not File.Exists(percorso) Then Return righe
            For Each riga In File.ReadAllLines(percorso)
                Dim commento = riga.IndexOf("#"c)
                If commento >= 0 Then riga = riga.Substring(0, commento)
                Dim campi = riga.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim indirizzo As IPAddress = Nothing
                If campi.Length < 2 OrElse Not IPAddress.TryParse(campi(0), indirizzo) Then Continue For
                Dim tipo = If(indirizzo.AddressFamily = Sockets.AddressFamily.InterNetworkV6, 28, 1)
                For Each nome In campi.Skip(1)
                    righe.Add(New ManagementBaseObject(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                        {"Entry", nome}, {"Name", nome}, {"Data", campi(0)}, {"Type", tipo}, {"Status", 0}}))
                Next
            Next
            Return righe
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
