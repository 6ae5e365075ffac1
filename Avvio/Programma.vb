Imports Configurazioni

''' <summary>
''' The program's start: it sets up ConfigurazioniSoftware in the program's folder, checks the
''' licence and opens the main window, or only Registrazione when the trial is over.
''' </summary>
Public Module Programma

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim Config As ConfigurazioniSoftware = Prepara(AppDomain.CurrentDomain.BaseDirectory)
        Dim GestioneLicenza As Licenza = ControllaLicenza(Config)
        Config.frmAvvio = ApriFinestra(Config, GestioneLicenza)
        Application.Run(Config.frmAvvio)
    End Sub

    ''' <summary>
    ''' Creates ConfigurazioniSoftware with the folder as MainDirectory, its folders, options,
    ''' language texts, image lists and user.
    ''' </summary>
    Public Function Prepara(Cartella As String) As ConfigurazioniSoftware
        IO.Directory.SetCurrentDirectory(Cartella.TrimEnd(IO.Path.DirectorySeparatorChar))
        Dim Config As New ConfigurazioniSoftware
        With Config
            For Each Percorso As String In {.PercorsoFilesDB, .PercorsoFilesCopie, .PercorsoFilesTemp, .PercorsoFilesWeb, .PercorsoFilesSfondi}
                IO.Directory.CreateDirectory(Percorso)
            Next
            .ActiveScreen.ActiveMonitor = Screen.PrimaryScreen
            .CurrentOptions.ConfigurazioniSoftware = Config
            .CurrentOptions.Load()
            .DescrizioniInLingua = New Lingue With {.ConfigurazioniSoftware = Config}.LoadDescrizioni()

            .imlStandard = NuovaImageList("APRI", "AGGIUNGI", "RIMUOVI")
            .imlCheck = NuovaImageList("ON", "OFF")
            .imlMenu = NuovaImageList("ESCI", "MAIL", "REGISTRA")
            For Each Chiave As String In {"HELP", "NUOVO", "PRIMO", "PRECEDENTE", "SUCCESSIVO", "ULTIMO", "TROVA"}
                .EnsureToolbarImage(Chiave, New Bitmap(32, 32))
            Next

            .CurrentUser.ConfigurazioniSoftware = Config
            .CurrentUser.Read()
        End With
        Return Config
    End Function

    ''' <summary>
    ''' Runs the licence check, which sets CurrentUser.Trial.Validita.
    ''' </summary>
    Public Function ControllaLicenza(Config As ConfigurazioniSoftware) As Licenza
        Dim GestioneLicenza As New Licenza With {.ConfigurazioniSoftware = Config}
        GestioneLicenza.ControllaLicenza()
        Return GestioneLicenza
    End Function

    ''' <summary>
    ''' The main window, or only Registrazione when the trial is disabled.
    ''' </summary>
    Public Function ApriFinestra(Config As ConfigurazioniSoftware, GestioneLicenza As Licenza) As Form
        If Config.CurrentUser.Trial.Validita = ControlloTrialResult.Disabled Then
            Return New Registrazione.Registrazione With {.ConfigurazioniSoftware = Config, .GestioneLicenza = GestioneLicenza}
        End If
        Return New FormPrincipale With {.ConfigurazioniSoftware = Config, .GestioneLicenza = GestioneLicenza}
    End Function

    ''' <summary>
    ''' Blank placeholder images under the keys that the forms ask for.
    ''' </summary>
    Private Function NuovaImageList(ParamArray Chiavi As String()) As ImageList
        Dim Lista As New ImageList
        For Each Chiave As String In Chiavi
            Lista.Images.Add(Chiave, New Bitmap(16, 16))
        Next
        Return Lista
    End Function

End Module
