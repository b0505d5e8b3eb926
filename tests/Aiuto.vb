<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a data folder of the test's own, the Utilita window opened as the start opens
''' it, its controls found by text or type, and modal dialogs answered from a Timer.
''' </summary>
Friend Module Aiuto

    Friend Function NuovaCartella() As String
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Cartella)
        Return Cartella
    End Function

    Friend Function NuovaConfigurazione() As ConfigurazioniSoftware
        Return New ConfigurazioniSoftware(NuovaCartella())
    End Function

    ''' <summary>Writes one month file of expenses of the archive in use, one record a description.</summary>
    Friend Sub ScriviSpese(ByVal cfg As ConfigurazioniSoftware, ByVal anno As Integer, ByVal mese As Integer, ParamArray descrizioni() As String)
        FileXml.Scrivi(FileMese(cfg, "GestioneSpese", anno, mese), descrizioni.Select(Function(d) New SpesaClass With {.Data = New Date(anno, mese, 1), .Descrizione = d, .Consuntivo = 10}).ToList())
    End Sub

    Friend Sub ScriviEntrate(ByVal cfg As ConfigurazioniSoftware, ByVal anno As Integer, ByVal mese As Integer, ParamArray descrizioni() As String)
        FileXml.Scrivi(FileMese(cfg, "GestioneEntrate", anno, mese), descrizioni.Select(Function(d) New EntrataClass With {.Data = New Date(anno, mese, 1), .Descrizione = d, .Consuntivo = 20}).ToList())
    End Sub

    Friend Function FileMese(ByVal cfg As ConfigurazioniSoftware, ByVal prefisso As String, ByVal anno As Integer, ByVal mese As Integer) As String
        Return Path.Combine(cfg.PercorsoFilesDB, CStr(anno), prefisso & " " & mese.ToString("00") & ".xml")
    End Function

    ''' <summary>The Utilita window, shown as the start shows it.</summary>
    Friend Function ApriUtilita(ByVal cfg As ConfigurazioniSoftware) As Utilita.Utilita
        Dim Finestra As New Utilita.Utilita With {.ConfigurazioniSoftware = cfg}
        Finestra.Show()
        Application.DoEvents()
        Return Finestra
    End Function

    Friend Function Controlli(ByVal contenitore As Control) As IEnumerable(Of Control)
        Return contenitore.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controlli(c)))
    End Function

    Friend Function Trova(Of T As Control)(ByVal contenitore As Control) As T
        Return Controlli(contenitore).OfType(Of T).Single()
    End Function

    ''' <summary>The button whose text is text <paramref name="indice"/>.</summary>
    Friend Function Pulsante(ByVal finestra As Form, ByVal cfg As ConfigurazioniSoftware, ByVal indice As Integer) As Button
        Return Controlli(finestra).OfType(Of Button).Single(Function(b) b.Text = cfg.DescrizioniInLingua(indice))
    End Function

    ''' <summary>
    ''' Clicks <paramref name="pulsante"/> and answers, in order, each modal dialog that it opens
    ''' (message boxes, folder choices): a DialogResult closes it with that answer, an Action(Of
    ''' Form) runs on the program's own window that opened. Returns how many were answered.
    ''' </summary>
    Friend Function Clicca(ByVal pulsante As Button, ParamArray risposte() As Object) As Integer
        Dim Coda As New Queue(Of Object)(risposte)
        Dim Visti As New HashSet(Of Form)
        Dim Esegui As Action(Of Action) = Nothing
        ' An action may open dialogs of its own: a new Timer answers them while it runs.
        Esegui = Sub(azione)
                     Using Orologio As New Timer With {.Interval = 200}
                         AddHandler Orologio.Tick,
                             Sub()
                                 Dim Dialogo As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not Visti.Contains(f))
                                 If Dialogo Is Nothing OrElse Coda.Count = 0 Then Return
                                 Visti.Add(Dialogo)
                                 Dim Risposta As Object = Coda.Dequeue()
                                 If TypeOf Risposta Is DialogResult Then
                                     Dialogo.DialogResult = CType(Risposta, DialogResult)
                                 Else
                                     Orologio.Stop()
                                     Esegui(Sub() CType(Risposta, Action(Of Form))(Dialogo))
                                 End If
                             End Sub
                         Orologio.Start()
                         azione()
                     End Using
                 End Sub
        Esegui(AddressOf pulsante.PerformClick)
        Return risposte.Length - Coda.Count
    End Function

End Module
