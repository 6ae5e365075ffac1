Imports Configurazioni
Imports Xunit

''' <summary>
''' Tests of which window the program opens, depending on the trial state kept in the user's
''' settings.
''' </summary>
Public Class AvvioTests

    <Fact>
    Public Sub PrimoAvvio_ApreLaFinestraPrincipaleInProva()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' A fresh environment is a first start, so the trial is active with all 30 days left.
            Assert.Equal(ControlloTrialResult.TrialMode, Config.CurrentUser.Trial.Validita)
            Assert.Equal(30, Config.CurrentUser.Trial.GiorniUtilizzoResiduo)
            Assert.False(String.IsNullOrEmpty(Config.DescrizioniInLingua(92)))
            Assert.True(IO.Directory.Exists(Config.PercorsoFilesCopie))
            ' ApriFinestra chooses the window from the trial state; during the trial it is the
            ' main window.
            Using Finestra As Form = Avvio.Programma.ApriFinestra(Config, New Licenza With {.ConfigurazioniSoftware = Config})
                Assert.IsType(Of Avvio.FormPrincipale)(Finestra)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ProvaScaduta_ApreSoloRegistrazione()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim GestioneLicenza As New Licenza With {.ConfigurazioniSoftware = Config}
            With Config.CurrentUser.Trial
                ' Dates are encoded with DataToControlString as the stored trial fields hold them,
                ' installation set 40 days back, past the 30 days seen above.
                .DataInstallazione = GestioneLicenza.DataToControlString(Now.AddDays(-40), Licenza.TipoCampoControl.DataAttivazione)
                .DataUltimoAccesso = GestioneLicenza.DataToControlString(Now.AddDays(-1), Licenza.TipoCampoControl.DataCorrente)
                .Write()
            End With

            ' Starting again reads the written dates back; the expired trial gives Disabled and
            ' exactly one message, holding description 127.
            Config = Amb.Avvia()
            Assert.Equal(ControlloTrialResult.Disabled, Config.CurrentUser.Trial.Validita)
            Assert.Contains(Config.DescrizioniInLingua(127), Assert.Single(Amb.Messaggi))
            Using Finestra As Form = Avvio.Programma.ApriFinestra(Config, GestioneLicenza)
                Assert.IsType(Of Registrazione.Registrazione)(Finestra)
            End Using
        End Using
    End Sub

End Class
