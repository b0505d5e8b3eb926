Imports NPOI.HSSF.UserModel

''' <summary>Exporting every archive to an .xls workbook through Utilita's (hidden) Export button.</summary>
Public Class EsportazioneTest

    <Fact>
    Public Sub Export_WritesOneSheetPerArchiveWithEveryRecord()
        Dim Dati As String = NuovaCartella()
        ' Archive 0 keeps its data in "Dati" and archive 2 in "Dati2", and the sheet names are
        ' expected to follow these descriptions in this order.
        FileXml.Scrivi(Path.Combine(Dati, "Archivi.xml"), New List(Of ArchivioClass) From {
                  New ArchivioClass With {.ID = 0, .Descrizione = "Casa"}, New ArchivioClass With {.ID = 2, .Descrizione = "Mare"}})
        ' The user's mail names the workbook that is opened below.
        FileXml.Scrivi(Path.Combine(Dati, "Utente.xml"), New UtenteClass With {.Mail = "mario@example.com"})
        Directory.CreateDirectory(Path.Combine(Dati, "Dati2"))
        ' The configuration is built only after the archive list, the user file and the Dati2
        ' folder exist.
        Dim cfg As New ConfigurazioniSoftware(Dati)
        FileXml.Scrivi(cfg.PercorsoFilesDB & "MovimentiConfigura.xml", New List(Of MovimentoConfiguratoClass) From {
                  New MovimentoConfiguratoClass With {.Codice = 7, .Descrizione = "affitto", .Importo = 500, .DataInizio = New Date(2024, 1, 5), .DataFineSeleziona = 1, .DataFine = New Date(2026, 12, 31)}})
        ' Codice 7 ties this expense to the configured movement above, and both end up in the same
        ' exported row.
        FileXml.Scrivi(FileMese(cfg, "GestioneSpese", 2024, 3), New List(Of SpesaClass) From {
                  New SpesaClass With {.Data = New Date(2024, 3, 9), .Descrizione = "affitto", .Categoria = "Casa", .Consuntivo = 500, .Pagato = True, .Codice = 7, .Preventivo = 480}})
        FileXml.Scrivi(FileMese(cfg, "GestioneEntrate", 2025, 11), New List(Of EntrataClass) From {
                  New EntrataClass With {.Data = New Date(2025, 11, 27), .Descrizione = "stipendio", .Consuntivo = 1500}})
        ' A non-XML file in a year folder; the export must still produce the rows asserted below.
        File.WriteAllText(Path.Combine(cfg.PercorsoFilesDB, "2024", "nota.txt"), "")

        Using Finestra As Utilita.Utilita = ApriUtilita(cfg)
            ' The button is hidden by default, and WinForms' PerformClick raises Click only when
            ' the button can be selected, so it is shown first.
            Dim Esporta As Button = Controlli(Finestra).OfType(Of Button).Single(Function(b) b.Text = "Esportazione completa archivi")
            Esporta.Visible = True
            Esporta.PerformClick()
        End Using
        ' The export passes through every archive, and the current one has to be back at 0
        ' afterwards.
        Assert.Equal(0, cfg.CurrentArchiveID)

        Dim Libro As HSSFWorkbook
        Using Flusso As FileStream = File.OpenRead(Path.Combine(Dati, "Dati", "mario@example.com.xls"))
            Libro = New HSSFWorkbook(Flusso)
        End Using
        Assert.Equal({"Casa", "Mare"}, Enumerable.Range(0, Libro.NumberOfSheets).Select(Function(i) Libro.GetSheetName(i)))
        Dim Foglio = Libro.GetSheetAt(0)
        ' Each row is read as displayed text and joined with "|", skipping any cell the row does
        ' not hold.
        Dim Riga = Function(r As Integer) String.Join("|", Foglio.GetRow(r).Cells.Select(Function(c) New NPOI.SS.UserModel.DataFormatter().FormatCellValue(c)))
        ' There are three blocks side by side: 8 columns for configured movements, 5 for incomes
        ' and 7 for expenses.
        Assert.Equal("Codice|Descrizione|Importo|DataInizio|DataFineSeleziona|RipetiOgniTipo|RipetiOgni|DataFine|" &
                     "Entata Data|Entrata Descrizione|Entrata Categoria|Entrata Consuntivo|Entrata Incassata|" &
                     "Spesa Data|Spesa Descrizione|Spesa Categoria|Spesa Consuntivo|Spesa Pagata|Spesa Codice Config|Spesa Preventivo", Riga(0))
        ' One row carries the first record of each list, so the 2025 income sits beside the 2024
        ' expense; the empty field is the income's missing category.
        Assert.Equal("7|affitto|500|2024-01-05|Yes|0|0|2026-12-31|2025-11-27|stipendio||1500|No|2024-03-09|affitto|Casa|500|Yes|7|480", Riga(1))
        ' Riga joins only the cells a row holds, so this pins two of them to their exact column
        ' indexes.
        Assert.Equal(New Integer() {12, 21}, {Foglio.GetRow(1).GetCell(12).ColumnIndex, Foglio.GetRow(1).GetCell(21).ColumnIndex})
        ' Sheet one has a header and one row, and the empty Mare archive has only its header.
        Assert.Equal(1, Foglio.LastRowNum)
        Assert.Equal(0, Libro.GetSheetAt(1).LastRowNum)
    End Sub

End Class
