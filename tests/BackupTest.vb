''' <summary>Backing up and restoring every archive through Utilita's buttons.</summary>
Public Class BackupTest

    ''' <summary>Archives 0 and 2, each with records, and a folder chosen for the backup.</summary>
    Private Shared Function DueArchivi() As ConfigurazioniSoftware
        ' Test data in which archive 0 holds an expense file and archive 2 holds an income file,
        ' so that a backup or restore that touched only the archive in use would leave one of them
        ' out.
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        ' The IDs skip 1. The checks below expect the folder Dati for ID 0 and Dati2 for ID 2, so
        ' the folder names follow the ID and not the position in the list.
        FileXml.Scrivi(New Archivi With {.ConfigurazioniSoftware = cfg}.FileArchivio, New List(Of ArchivioClass) From {
                  New ArchivioClass With {.ID = 0, .Descrizione = "Casa"}, New ArchivioClass With {.ID = 2, .Descrizione = "Mare"}})
        ScriviSpese(cfg, 2025, 1, "luce")
        ' FileMese builds its path from cfg.PercorsoFilesDB, which follows CurrentArchiveID.
        ' Setting the ID before writing is what puts this file into archive 2's folder; the next
        ' line puts the ID back to 0.
        cfg.CurrentArchiveID = 2
        ScriviEntrate(cfg, 2024, 5, "affitto")
        cfg.CurrentArchiveID = 0
        cfg.CurrentOptions.PercorsoBackup = NuovaCartella()
        Return cfg
    End Function

    ''' <summary>Each file of the folder, by relative path, with its contents.</summary>
    Private Shared Function Contenuto(ByVal cartella As String) As String
        ' Cutting cartella.Length characters off each path makes the same tree under two roots
        ' give the same string, and the sort removes any effect of GetFiles' order.
        ' PercorsoFilesDB ends with a separator, so callers pass other roots with a trailing "/"
        ' to make the cut end at the same place.
        Return String.Join("|", Directory.GetFiles(cartella, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).Select(Function(f) f.Substring(cartella.Length) & ":" & File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Returns how many dialogs were answered, so a test can tell whether a dialog it expected was
    ''' opened or skipped.
    ''' </summary>
    Private Shared Function Premi(ByVal cfg As ConfigurazioniSoftware, ByVal indice As Integer, ParamArray risposte() As Object) As Integer
        Using Finestra As Utilita.Utilita = ApriUtilita(cfg)
            Return Clicca(Pulsante(Finestra, cfg, indice), risposte)
        End Using
    End Function

    <Fact>
    Public Sub Backup_CopiesEveryArchiveAndRemembersTheFolder()
        Dim cfg As ConfigurazioniSoftware = DueArchivi()
        Dim Scelta As String = cfg.CurrentOptions.PercorsoBackup
        cfg.CurrentArchiveID = 2
        ' Exactly two dialogs are expected, and backing up every archive must not change the
        ' archive in use.
        Assert.Equal(2, Premi(cfg, 801, DialogResult.OK, DialogResult.OK))
        Assert.Equal(2, cfg.CurrentArchiveID)
        Dim Copia As String = Path.Combine(Scelta, cfg.Constants.Application.NomeSoftware)
        Assert.Equal(Contenuto(cfg.PercorsoFilesDB), Contenuto(Path.Combine(Copia, "Dati2") & "/"))
        cfg.CurrentArchiveID = 0
        Assert.Equal(Contenuto(cfg.PercorsoFilesDB), Contenuto(Path.Combine(Copia, "Dati") & "/"))
        Assert.True(File.Exists(Path.Combine(Copia, "Archivi.xml")))
        ' A fresh ConfigurazioniSoftware on the folder of the archive list reads the options back
        ' from disk. That proves the backup saved the chosen folder and today's date, not just
        ' kept them in memory.
        Dim Opzioni As New ConfigurazioniSoftware(Path.GetDirectoryName(New Archivi With {.ConfigurazioniSoftware = cfg}.FileArchivio))
        Assert.Equal(Scelta, Opzioni.CurrentOptions.PercorsoBackup)
        Assert.Equal(Date.Today, Opzioni.CurrentOptions.DataUltimoBackup.Date)
    End Sub

    <Fact>
    Public Sub Backup_NoOnAnExistingBackupKeepsIt()
        Dim cfg As ConfigurazioniSoftware = DueArchivi()
        Dim Vecchio As String = Path.Combine(cfg.CurrentOptions.PercorsoBackup, cfg.Constants.Application.NomeSoftware, "vecchio.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(Vecchio))
        File.WriteAllText(Vecchio, "")
        ' With a backup already present, a third dialog appears; answering No must leave only the
        ' old file in place.
        Assert.Equal(3, Premi(cfg, 801, DialogResult.OK, DialogResult.No, DialogResult.OK))
        Assert.Equal(New String() {Vecchio}, Directory.GetFiles(Path.GetDirectoryName(Vecchio), "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub Restore_BringsBackEveryArchiveOnlyAfterYes()
        Dim cfg As ConfigurazioniSoftware = DueArchivi()
        Dim Lista As String = New Archivi With {.ConfigurazioniSoftware = cfg}.FileArchivio
        Dim Dati As String = Path.GetDirectoryName(Lista)
        Premi(cfg, 801, DialogResult.OK, DialogResult.OK)
        Dim Salvato As String = Contenuto(Dati)
        ' Each of the next three steps changes the data after the backup: it replaces archive 0's
        ' January 2025 file, deletes the archive list and deletes archive 2's income file.
        ScriviSpese(cfg, 2025, 1, "gas")
        File.Delete(Lista)
        cfg.CurrentArchiveID = 2
        File.Delete(FileMese(cfg, "GestioneEntrate", 2024, 5))
        Dim Cambiato As String = Contenuto(Dati)

        ' No must change nothing, and Yes must bring back exactly the saved tree while keeping
        ' archive 2 in use.
        Assert.Equal(3, Premi(cfg, 802, DialogResult.OK, DialogResult.No, DialogResult.OK))
        Assert.Equal(Cambiato, Contenuto(Dati))
        Assert.Equal(3, Premi(cfg, 802, DialogResult.OK, DialogResult.Yes, DialogResult.OK))
        Assert.Equal(Salvato, Contenuto(Dati))
        Assert.Equal(2, cfg.CurrentArchiveID)

        ' A backup without an archive's folder leaves that archive as it is.
        Directory.Delete(Path.Combine(cfg.CurrentOptions.PercorsoBackup, cfg.Constants.Application.NomeSoftware, "Dati2"), True)
        ScriviSpese(cfg, 2025, 2, "gas")
        Dim Mare As String = Contenuto(cfg.PercorsoFilesDB)
        Assert.Equal(3, Premi(cfg, 802, DialogResult.OK, DialogResult.Yes, DialogResult.OK))
        Assert.Equal(Mare, Contenuto(cfg.PercorsoFilesDB))
    End Sub

End Class
