''' <summary>
''' Il quadro della licenza all'istante richiesto: lo stato, i giorni
''' rimasti e la licenza che lo determina.
''' </summary>
Public NotInheritable Class SituazioneLicenza
    Public Stato As StatoLicenza
    Public GiorniRimasti As Integer
    Public Licenza As ChiaveLicenza
    Public DalServizio As Boolean
    Public CodiceFinale As String
    Public Avviso As String

    Public ReadOnly Property Utilizzabile As Boolean
        Get
            ' Only Prova and Attiva allow use. ProvaScaduta and every other state do not.
            Return Stato = StatoLicenza.Prova OrElse Stato = StatoLicenza.Attiva
        End Get
    End Property

    ''' <summary>Descrizione breve dello stato, per l'etichetta principale.</summary>
    Public Function Descrizione() As String
        Select Case Stato
            Case StatoLicenza.Prova
                ' A single day gets its own wording. Otherwise 5 becomes "Versione di prova: 5
                ' giorni rimanenti".
                Return If(GiorniRimasti = 1, "Versione di prova: ultimo giorno",
                          "Versione di prova: " & GiorniRimasti & " giorni rimanenti")
            Case StatoLicenza.ProvaScaduta
                ' The length of the trial, not GiorniRimasti.
                Return "Il periodo di prova di " & GestioneLicenza.GIORNI_PROVA & " giorni e' terminato"
            Case StatoLicenza.Attiva
                Return "Licenza attiva, " & DescrizioneLicenza()
            Case Else
                ' Reached for every other state. It requires Licenza to be set with a Scadenza
                ' value.
                Return "Licenza scaduta il " & Licenza.Scadenza.Value.ToString("dd/MM/yyyy")
        End Select
    End Function

    ''' <summary>Descrizione tecnica della licenza validata.</summary>
    Public Function DescrizioneLicenza() As String
        ' A licence not confirmed by the service describes itself.
        If Not DalServizio Then Return Licenza.Descrizione()

        ' A licence with no expiry is shown as perpetual.
        Dim validita As String = If(Licenza.Scadenza.HasValue, "valida fino al " & Licenza.Scadenza.Value.ToString("dd/MM/yyyy"), "perpetua")
        ' CodiceFinale is appended after "..." only when it is not empty.
        Return "intestata a " & Licenza.Intestatario & ", " & validita &
               If(String.IsNullOrEmpty(CodiceFinale), "", ", codice ..." & CodiceFinale)
    End Function
End Class
