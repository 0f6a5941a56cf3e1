''' <summary>
''' Stato della licenza sul server.
''' </summary>
Public NotInheritable Class StatoServizio

    Property Prodotto As String = ""
    Property IdMacchina As String = ""

    ''' <summary>Stato della licenza, ad esempio "prova" o "attiva".</summary>
    Property Stato As String = ""
    Property OraServer As DateTime
    Property InizioProva As DateTime
    Property FineProva As DateTime
    ''' <summary>Giorni che mancano a fine prova.</summary>
    Property GiorniRimasti As Integer

    Property Intestatario As String
    Property ScadenzaLicenza As DateTime?
    Property CodiceFinale As String
    Property UrlAssistente As String

    Property Avviso As String

    Public ReadOnly Property Attiva As Boolean
        Get
            ' Exact, case-sensitive comparison with the state string sent by the server.
            Return Stato = "attiva"
        End Get
    End Property

    ''' <summary>Vero se la prova risulta in corso a quell'istante.</summary>
    Public Function ProvaInCorso(adessoUtc As DateTime) As Boolean
        ' Uses the later of the local clock and the server time, so turning the PC clock back
        ' cannot extend the trial.
        Dim adesso As DateTime = If(adessoUtc > OraServer, adessoUtc, OraServer)
        Return Stato = "prova" AndAlso adesso < FineProva
    End Function

    Public Function GiorniRimastiA(adessoUtc As DateTime) As Integer
        Dim adesso As DateTime = If(adessoUtc > OraServer, adessoUtc, OraServer)
        ' Partial days round up and an elapsed trial gives 0. For example, 1.2 days left returns
        ' 2.
        Return Math.Max(0, CInt(Math.Ceiling((FineProva - adesso).TotalDays)))
    End Function

End Class

''' <summary>
''' Esito di una chiamata al servizio di licenza.
''' </summary>
Public NotInheritable Class EsitoServizio

    Property Ok As Boolean

    ''' <summary>
    ''' Vero se il server ha effettivamente risposto. Falso significa
    ''' che non e' stato possibile raggiungerlo.
    ''' </summary>
    Property Raggiunto As Boolean

    Property Messaggio As String = ""

    Property Stato As StatoServizio

End Class

''' <summary>
''' I dati della scheda di registrazione.
''' </summary>
Public NotInheritable Class DatiRegistrazione

    Property Nome As String = ""
    Property Cognome As String = ""
    Property Email As String = ""
    Property Azienda As String = ""
    Property Cellulare As String = ""
    Property AccettaPrivacy As Boolean
    Property AccettaGdpr As Boolean
    Property ConsensoMarketing As Boolean

End Class
