''' <summary>
''' Indirizzo effettivo delle richieste ai servizi pubblici (IP pubblico, ipinfo.io, elenchi di
''' minacce). Con la variabile d'ambiente MONITORPC_SERVIZI_URL, come SOLLAZO_LICENZE_URL per il
''' servizio licenze, le richieste vanno a &lt;indirizzo&gt;/&lt;host&gt;/&lt;percorso&gt; invece che a
''' https://&lt;host&gt;/&lt;percorso&gt;; senza, restano come sono.
''' </summary>
Public Module ServiziPubblici

    Public Function Indirizzo(url As String) As String
        Dim base = Environment.GetEnvironmentVariable("MONITORPC_SERVIZI_URL")
        If String.IsNullOrWhiteSpace(base) Then Return url
        Dim originale As New Uri(url)
        Return base.Trim().TrimEnd("/"c) & "/" & originale.Host & originale.PathAndQuery
    End Function

End Module
