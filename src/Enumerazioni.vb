''' <summary>
''' Integer-coded list formats and risk levels, ordered from none to dangerous.
''' </summary>
Public Enum FormatoLista As Integer
    Ip = 0
    SpamhausJson = 1
    FileHosts = 2
    Domini = 3
    Url = 4
End Enum

Public Enum LivelloRischio As Integer
    Nessuno = 0
    Sospetto = 1
    Pericoloso = 2
End Enum
