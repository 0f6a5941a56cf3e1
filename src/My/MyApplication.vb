' Runs the license check at startup, so the program opens only when the license situation allows
' it or the license dialog ends with OK. A second launch is redirected to the running instance.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            GestioneLicenza.ContattaServizio()
            ' ContattaServizio runs first, and Situazione then decides whether the license dialog
            ' is needed.
            Dim situazione As SituazioneLicenza = GestioneLicenza.Situazione()
            If Not situazione.Utilizzabile Then
                Using finestra As New FormLicenza(situazione, True)
                    If finestra.ShowDialog() <> DialogResult.OK Then
                        ' Any result other than OK cancels startup, so the main form never opens.
                        e.Cancel = True
                    End If
                End Using
            End If
        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            ' Default activation is turned off, and the running Form1 is shown through
            ' MostraDalVassoio instead; nothing happens if the main form is not a Form1.
            e.BringToForeground = False
            Dim principale As Form1 = TryCast(MainForm, Form1)
            If principale IsNot Nothing Then
                principale.MostraDalVassoio()
            End If
        End Sub

    End Class

End Namespace
