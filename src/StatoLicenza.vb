''' <summary>
''' Unassigned variables default to Prova, whose implicit value is zero.
''' </summary>
Public Enum StatoLicenza
    Prova        ' licenza registrata in prova
    ProvaScaduta ' licenza registrata in prova, scaduta
    Attiva       ' licenza attiva e valida
    Scaduta      ' licenza attiva ma scaduta
End Enum
