''' <summary>Categorizzazione, opened from Utilita's Categorisation button.</summary>
Public Class CategorizzazioneTest

    Private Shared Sub Scrivi(Of T As {MovimentoClass, New})(ByVal cfg As ConfigurazioniSoftware, ByVal prefisso As String, ByVal anno As Integer, ParamArray voci() As String)
        ' Each entry is "description|category", always in January. "Luce |" keeps the space in the
        ' description and gives an empty category.
        FileXml.Scrivi(FileMese(cfg, prefisso, anno, 1), voci.Select(Function(v) New T With {.Data = New Date(anno, 1, 1), .Descrizione = v.Split("|"c)(0), .Categoria = v.Split("|"c)(1)}).ToList())
    End Sub

    Private Shared Function Leggi(Of T As MovimentoClass)(ByVal cfg As ConfigurazioniSoftware, ByVal prefisso As String, ByVal anno As Integer) As String
        Return String.Join(" ", FileXml.Leggi(Of List(Of T))(FileMese(cfg, prefisso, anno, 1)).Select(Function(m) m.Descrizione & "|" & m.Categoria))
    End Function

    ''' <summary>The grid's rows as description|category|count.</summary>
    Private Shared Function Righe(ByVal finestra As Form) As String
        ' Each row becomes description|category|count. An empty cell gives an empty field, so
        ' "affitto||" is a row with no category and no count.
        Return String.Join(" ", Trova(Of MyDataGrid)(finestra).Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value.ToString))))
    End Function

    ''' <summary>Opens the dialog from Utilita, runs <paramref name="azione"/> on it and closes it; answers the message boxes it opens.</summary>
    Private Shared Function Categorizza(ByVal cfg As ConfigurazioniSoftware, ByVal azione As Action(Of Form), ParamArray risposte() As Object) As Integer
        Using Finestra As Utilita.Utilita = ApriUtilita(cfg)
            ' The action goes first in the queue, so it runs on the first modal window the button
            ' opens. Closing that window ends the modal call, and later entries answer the message
            ' boxes the action opens. The count returned includes the action.
            Dim Passi As New List(Of Object) From {New Action(Of Form)(Sub(f)
                                                                            azione(f)
                                                                            f.Close()
                                                                        End Sub)}
            Passi.AddRange(risposte)
            Return Clicca(Pulsante(Finestra, cfg, 834), Passi.ToArray())
        End Using
    End Function

    Private Shared Sub Mostra(ByVal f As Form, ByVal cfg As ConfigurazioniSoftware, ByVal tipo As Integer)
        ' Only one combo box may exist, since Trova uses Single. Index 0 shows expenses and 1
        ' shows incomes; the grid is only filled by the button with text 57.
        Trova(Of MyComboBox)(f).SelectedIndex = tipo
        Pulsante(f, cfg, 57).PerformClick()
    End Sub

    Private Shared Sub Digita(ByVal f As Form, ByVal riga As Integer, ByVal categoria As String)
        Dim Griglia As MyDataGrid = Trova(Of MyDataGrid)(f)
        ' Column 1 is the category, the only column left editable. The edit is left open, so the
        ' typed text reaches the data only through whatever the next button does with it.
        Griglia.CurrentCell = Griglia.Rows(riga).Cells(1)
        Griglia.BeginEdit(True)
        Griglia.EditingControl.Text = categoria
    End Sub

    <Fact>
    Public Sub View_ListsUsedDescriptionsAndConfiguredExpenses()
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        Scrivi(Of SpesaClass)(cfg, "GestioneSpese", 2025, "Luce |", "Gas|Casa", "Luce |")
        Scrivi(Of EntrataClass)(cfg, "GestioneEntrate", 2025, "Stipendio|Lavoro")
        ' The grid is read from these stored tables and not from the month files; the Recalculate
        ' test shows an empty grid until they are rebuilt.
        Call New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}.RiccorrenzeRecalculateAll()
        Call New EntrateUtilizzate With {.ConfigurazioniSoftware = cfg}.RiccorrenzeRecalculateAll()
        FileXml.Scrivi(cfg.PercorsoFilesDB & "MovimentiConfigura.xml", New List(Of MovimentoConfiguratoClass) From {
                  New MovimentoConfiguratoClass With {.Tipo = TipoMovimentoClass.Spesa, .Descrizione = "Affitto"},
                  New MovimentoConfiguratoClass With {.Tipo = TipoMovimentoClass.Spesa, .Descrizione = "GAS"},
                  New MovimentoConfiguratoClass With {.Tipo = TipoMovimentoClass.Entrata, .Descrizione = "Pensione"}})
        Dim Spese As String = Nothing, Entrate As String = Nothing, Bloccate As Boolean() = Nothing, PrimaGriglia As Boolean
        Categorizza(cfg, Sub(f)
                             PrimaGriglia = Trova(Of MyDataGrid)(f).Visible
                             Mostra(f, cfg, 0)
                             Spese = Righe(f)
                             Bloccate = Trova(Of MyDataGrid)(f).Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.ReadOnly).ToArray()
                             Mostra(f, cfg, 1)
                             Entrate = Righe(f)
                         End Sub)
        Assert.False(PrimaGriglia)
        ' Descriptions are trimmed, lower-cased and sorted. "Luce " used twice gives "luce||2";
        ' configured "GAS" merges with the used "Gas", which keeps its category Casa. "Affitto",
        ' configured but never used, has no count, and the income "Pensione" is not among the
        ' expenses.
        Assert.Equal("affitto|| gas|Casa|1 luce||2", Spese)
        Assert.Equal({True, False, True}, Bloccate)
        Assert.Equal("stipendio|Lavoro|1", Entrate)
    End Sub

    <Fact>
    Public Sub Recalculate_RebuildsCountsFromEveryYear()
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        Scrivi(Of SpesaClass)(cfg, "GestioneSpese", 2024, "luce|", "gas|")
        Scrivi(Of SpesaClass)(cfg, "GestioneSpese", 2025, "luce|Casa")
        Dim Prima As String = Nothing, Dopo As String = Nothing
        Categorizza(cfg, Sub(f)
                             Mostra(f, cfg, 0)
                             Prima = Righe(f)
                             Pulsante(f, cfg, 898).PerformClick()
                             Dopo = Righe(f)
                         End Sub)
        Assert.Equal("", Prima)
        ' "luce" is counted once in 2024 and once in 2025, so it shows 2, and it takes the
        ' category Casa found in 2025.
        Assert.Equal("gas||1 luce|Casa|2", Dopo)
    End Sub

    <Fact>
    Public Sub OK_AssignsTypedCategoryToUncategorisedExpensesOnly()
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        Scrivi(Of SpesaClass)(cfg, "GestioneSpese", 2024, "luce|", "gas|")
        Scrivi(Of SpesaClass)(cfg, "GestioneSpese", 2025, "luce|Vecchia", "luce|")
        Call New SpeseUtilizzate With {.ConfigurazioniSoftware = cfg}.RiccorrenzeRecalculateAll()
        Dim Dopo As String = Nothing
        Assert.Equal(2, Categorizza(cfg, Sub(f)
                                             Mostra(f, cfg, 0)
                                             ' Sorted rows put gas at 0 and luce at 1.
                                             Digita(f, 1, "Casa")
                                             Pulsante(f, cfg, 19).PerformClick()
                                             Pulsante(f, cfg, 898).PerformClick()
                                             Dopo = Righe(f)
                                         End Sub, DialogResult.OK))
        ' Only records without a category take the typed one: 2025's "luce|Vecchia" keeps its
        ' category. That makes two records now in Casa, which is the count saved for Casa.
        Assert.Equal("luce|Casa gas|", Leggi(Of SpesaClass)(cfg, "GestioneSpese", 2024))
        Assert.Equal("luce|Vecchia luce|Casa", Leggi(Of SpesaClass)(cfg, "GestioneSpese", 2025))
        Assert.Equal("gas||1 luce|Casa|3", Dopo)
        Dim Categorie = FileXml.Leggi(Of List(Of RicorrenzaClass))(New CategorieSpeseUtilizzate With {.ConfigurazioniSoftware = cfg}.FileArchivio)
        Assert.Equal("Casa=2", String.Join(" ", Categorie.Select(Function(r) r.Descrizione & "=" & r.Ricorrenze)))
    End Sub

    <Fact>
    Public Sub OK_WithAlsoAssignedChecked_ReplacesCategoriesOfTheLoadedIncomes()
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        Scrivi(Of EntrataClass)(cfg, "GestioneEntrate", 2025, "premio|Vecchia", "premio|", "stipendio|")
        Dim Tabella As New CategorieEntrateUtilizzate With {.ConfigurazioniSoftware = cfg}
        ' Seeds Vecchia into the category table so the test can show that the entry is dropped
        ' once its records move to Extra.
        Tabella.AddRicorrenza({New EntrataClass With {.Categoria = "Vecchia"}})
        Tabella.SaveTable()
        Call New EntrateUtilizzate With {.ConfigurazioniSoftware = cfg}.RiccorrenzeRecalculateAll()
        Categorizza(cfg, Sub(f)
                             Mostra(f, cfg, 1)
                             Digita(f, 0, "Extra")
                             ' The combo is switched to expenses after the incomes were loaded,
                             ' yet the incomes change. OK therefore acts on the type shown in the
                             ' grid, not on the combo's current choice.
                             Trova(Of MyComboBox)(f).SelectedIndex = 0
                             Trova(Of MyCheckBox)(f).Checked = True
                             Pulsante(f, cfg, 19).PerformClick()
                         End Sub, DialogResult.OK)
        ' With the box checked, both "premio" records get Extra, including the one that had
        ' Vecchia; "stipendio", row 1 and untyped, stays empty.
        Assert.Equal("premio|Extra premio|Extra stipendio|", Leggi(Of EntrataClass)(cfg, "GestioneEntrate", 2025))
        Dim Categorie = FileXml.Leggi(Of List(Of RicorrenzaClass))(Tabella.FileArchivio)
        Assert.Equal("Extra=2", String.Join(" ", Categorie.Select(Function(r) r.Descrizione & "=" & r.Ricorrenze)))
    End Sub

End Class
