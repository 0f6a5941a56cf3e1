' Holds one alert's fields. Chiave joins them with "|" into an identity key. When Origine is "DNS"
' it leaves out Processo and Indirizzo, so DNS alerts differ only by host and reason.
Imports System.Net

Public NotInheritable Class Avviso
    Public Istante As Date
    Public Livello As LivelloRischio
    Public Origine As String
    Public Processo As String = ""
    Public Pid As Integer
    Public Indirizzo As String = ""
    Public Host As String = ""
    Public Motivo As String = ""

    Public ReadOnly Property Chiave As String
        Get
            If Origine = "DNS" Then Return String.Join("|", Livello, Origine, Host, Motivo)
            Return String.Join("|", Livello, Origine, Processo, Indirizzo, Host, Motivo)
        End Get
    End Property
End Class
