''' <summary>
''' The start: opens the utility window on the data folder given as the first argument.
''' </summary>
Module Avvio

    Sub Main(ByVal argomenti() As String)
        Dim Finestra As New Utilita.Utilita
        Finestra.ConfigurazioniSoftware = New Configurazioni.ConfigurazioniSoftware(argomenti(0))
        Application.Run(Finestra)
    End Sub

End Module
