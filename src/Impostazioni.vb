Imports System.Configuration

''' <summary>
''' Parametri di comportamento del programma, letti dagli appSettings della
''' configurazione.
''' </summary>
Public Module Impostazioni

    ''' <summary>
    ''' Cartella in cui il programma tiene lo stato, i dati registrati e la
    ''' licenza (la CartellaDati di appSettings, oppure MonitorPC nella
    ''' cartella LocalApplicationData dell'utente).
    ''' </summary>
    Public Function CartellaDati() As String
        Dim valore = ConfigurationManager.AppSettings("CartellaDati")
        ' A missing, empty or blank value falls back to the per-user folder.
        If String.IsNullOrWhiteSpace(valore) Then
            Return IO.Path.Combine(Environment.GetFolderPath(Environment _
                          .SpecialFolder.LocalApplicationData), "MonitorPC")
        End If
        ' Environment variables are expanded. For example, "%ProgramData%\MonitorPC" becomes a
        ' full path.
        Return Environment.ExpandEnvironmentVariables(valore.Trim())
    End Function

    ''' <summary>Intero dalle impostazioni, con valore predefinito e limiti.</summary>
    Public Function Intero(chiave As String, predefinito As Integer,
                           minimo As Integer, massimo As Integer) As Integer
        Dim valore As Integer
        ' A value out of range is clamped. For example, with limits 1 to 60, 500 gives 60 and -3
        ' gives 1. A missing or non-numeric value returns predefinito without clamping.
        If Integer.TryParse(ConfigurationManager.AppSettings(chiave), valore) Then
            Return Math.Max(minimo, Math.Min(massimo, valore))
        End If
        Return predefinito
    End Function

    ''' <summary>Booleano dalle impostazioni, con valore predefinito.</summary>
    Public Function Booleano(chiave As String, predefinito As Boolean) As Boolean
        Dim valore As Boolean
        ' Only "True" or "False", in any case, are accepted. Values such as "1" or "yes" give
        ' predefinito.
        If Boolean.TryParse(ConfigurationManager.AppSettings(chiave), valore) Then
            Return valore
        End If
        Return predefinito
    End Function

End Module
