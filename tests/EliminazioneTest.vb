''' <summary>Deleting incomes and expenses by period through Utilita's OK button.</summary>
Public Class EliminazioneTest

    ''' <summary>Expenses and incomes in 2024 and 2025, with both used-descriptions tables built from them.</summary>
    Private Shared Function ConRecord() As ConfigurazioniSoftware
        ' The counts below follow from these writes: expenses give luce=3 and gas=1, incomes give
        ' stipendio=2 and premio=2, since each description is counted once per month file it
        ' appears in.
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        ScriviSpese(cfg, 2025, 1, "luce")
        ScriviSpese(cfg, 2025, 3, "luce", "gas")
        ScriviSpese(cfg, 2024, 3, "luce")
        ScriviEntrate(cfg, 2025, 1, "stipendio")
        ScriviEntrate(cfg, 2025, 3, "stipendio", "premio")
        ScriviEntrate(cfg, 2024, 3, "premio")
        ' VB needs Call to run a method on a New expression used as a statement; both tables are
        ' rebuilt here so that they match the files just written before any deletion.
        Call New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}.RiccorrenzeRecalculateAll()
        Call New EntrateUtilizzate With {.ConfigurazioniSoftware = cfg}.RiccorrenzeRecalculateAll()
        Return cfg
    End Function

    Private Shared Function Conteggi(ByVal tabella As DescrizioniUtilizzate) As String
        ' Sorting by description makes the string independent of the order the table stores its
        ' rows, so two rows compare as, for example, "premio=1 stipendio=1".
        Return String.Join(" ", tabella.Load(False).OrderBy(Function(r) r.Descrizione).Select(Function(r) r.Descrizione & "=" & r.Ricorrenze))
    End Function

    ''' <summary>
    ''' The window is set up before the click, and the answers are given to the questions in the
    ''' order they come. The returned count is what NoToEitherQuestion checks, and Using disposes
    ''' the window even when a setting throws.
    ''' </summary>
    Private Shared Function Elimina(ByVal cfg As ConfigurazioniSoftware, ByVal imposta As Action(Of Utilita.Utilita), ParamArray risposte() As Object) As Integer
        Using Finestra As Utilita.Utilita = ApriUtilita(cfg)
            imposta(Finestra)
            Return Clicca(Pulsante(Finestra, cfg, 19), risposte)
        End Using
    End Function

    <Fact>
    Public Sub OneMonth_RemovesItsFilesAndLowersCounts()
        Dim cfg As ConfigurazioniSoftware = ConRecord()
        ' Leaving the month at index 0 deletes the whole year, as OneYear shows, so index 3
        ' narrows the deletion to the month-3 files asserted below.
        Elimina(cfg, Sub(f)
                         Trova(Of MyNumericBox)(f).Text = "2025"
                         Trova(Of MyComboBox)(f).SelectedIndex = 3
                     End Sub, DialogResult.Yes, DialogResult.Yes)
        Assert.False(File.Exists(FileMese(cfg, "GestioneSpese", 2025, 3)) Or File.Exists(FileMese(cfg, "GestioneEntrate", 2025, 3)))
        Assert.True(File.Exists(FileMese(cfg, "GestioneSpese", 2025, 1)) And File.Exists(FileMese(cfg, "GestioneEntrate", 2025, 1)))
        ' Deleting 2025/3 drops luce from 3 to 2 and removes gas entirely, since its only month is
        ' gone; incomes fall from 2 to 1 each.
        Assert.Equal("luce=2", Conteggi(New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}))
        Assert.Equal("premio=1 stipendio=1", Conteggi(New EntrateUtilizzate With {.ConfigurazioniSoftware = cfg}))
    End Sub

    <Fact>
    Public Sub OneYear_RemovesItsFolderAndLowersCounts()
        Dim cfg As ConfigurazioniSoftware = ConRecord()
        ' Only the year is set, so the month stays at its whole-year entry.
        Elimina(cfg, Sub(f) Trova(Of MyNumericBox)(f).Text = "2025", DialogResult.Yes, DialogResult.Yes)
        Assert.False(Directory.Exists(Path.Combine(cfg.PercorsoFilesDB, "2025")))
        Assert.True(File.Exists(FileMese(cfg, "GestioneSpese", 2024, 3)))
        ' Only the 2024/3 files remain, which leaves luce=1 among expenses and premio=1 among
        ' incomes.
        Assert.Equal("luce=1", Conteggi(New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}))
        Assert.Equal("premio=1", Conteggi(New EntrateUtilizzate With {.ConfigurazioniSoftware = cfg}))
    End Sub

    <Fact>
    Public Sub AllPeriods_RemovesEveryYearAndBothTablesAndKeepsOtherFiles()
        Dim cfg As ConfigurazioniSoftware = ConRecord()
        ' A file that is not an income or expense file; it must survive the deletion of all
        ' periods.
        Dim Logo As String = Path.Combine(cfg.PercorsoFilesDB, "files", "logo.png")
        Directory.CreateDirectory(Path.GetDirectoryName(Logo))
        File.WriteAllText(Logo, "")
        Elimina(cfg, Sub(f) Trova(Of MyCheckBox)(f).Checked = True, DialogResult.Yes, DialogResult.Yes)
        ' The logo has to be the only file left under the data folder, so every year file and both
        ' tables are gone.
        Assert.Equal(New String() {Logo}, Directory.GetFiles(cfg.PercorsoFilesDB, "*", SearchOption.AllDirectories))
        ' Both used-descriptions tables lose their file as well as their rows.
        Assert.False(File.Exists(New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}.FileArchivio))
        Assert.False(File.Exists(New EntrateUtilizzate With {.ConfigurazioniSoftware = cfg}.FileArchivio))
    End Sub

    <Fact>
    Public Sub NoToEitherQuestion_DeletesNothing()
        Dim cfg As ConfigurazioniSoftware = ConRecord()
        Dim Prima As String() = Directory.GetFiles(cfg.PercorsoFilesDB, "*", SearchOption.AllDirectories)
        ' A No to the first question ends after one answer.
        Assert.Equal(1, Elimina(cfg, Sub(f) Trova(Of MyCheckBox)(f).Checked = True, DialogResult.No))
        ' A Yes and then a No takes two answers and still deletes nothing.
        Assert.Equal(2, Elimina(cfg, Sub(f) Trova(Of MyCheckBox)(f).Checked = True, DialogResult.Yes, DialogResult.No))
        ' The file list, taken before either attempt, must be unchanged.
        Assert.Equal(Prima, Directory.GetFiles(cfg.PercorsoFilesDB, "*", SearchOption.AllDirectories))
    End Sub

End Class
