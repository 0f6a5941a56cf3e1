''' <summary>INDIRIZZO IP PUBBLICO RILEVATO TRAMITE UN SERVIZIO WEB</summary>
Public NotInheritable Class InfoIpPubblico
    ''' <summary>INDIRIZZO IP PUBBLICO SULLA RETE INTERNET (IPV4 - STANDARD, NUMERICO, TIPO A.B.C.D) </summary>
    Public Ipv4 As String

    ''' <summary>INDIRIZZO IP PUBBLICO SULLA RETE INTERNET (IPV6 - SOLO NUMERI ESADECIMALI)</summary>
    Public Ipv6 As String

    ''' <summary>PROVIDER A CUI INTERNET RIFERISCE L'INDIRIZZO IP (VUOTO = IGNOTO)</summary>
    Public Organizzazione As String = ""

    ''' <summary>LOCALITA' GEOGRAFICA RILEVATA (CITTA' E/O PROVINCIA E/O REGIONE E/O NAZIONE) (VUOTO = IGNOTO)</summary>
    Public Localita As String = ""

    ''' <summary>ISTANTE DELLA RILEVAZIONE</summary>
    Public Istante As DateTime

    ''' <summary>
    ''' Falls back to Ipv6 only when Ipv4 is Nothing, so an empty string would still be chosen.
    ''' The result is Nothing only when both are missing, and LeggiAsync throws in that case.
    ''' </summary>
    Public ReadOnly Property Principale As String
        Get
            ' preferisco la Ipv4 che e' piu' classica e standard... ...dovesse mancare uso Ipv6...
            Return If(Ipv4, Ipv6)
        End Get
    End Property
End Class
