''' <summary>Uploading the archives to the support FTP server through Utilita's Upload button.</summary>
Public Class InvioTest

    ''' <summary>
    ''' The window is not disposed here, so callers can check that the upload closed it on its own.
    ''' </summary>
    Private Shared Function Invia(ByVal cfg As ConfigurazioniSoftware, ParamArray risposte() As Object) As Utilita.Utilita
        Dim Finestra As Utilita.Utilita = ApriUtilita(cfg)
        Clicca(Pulsante(Finestra, cfg, 733), risposte)
        Return Finestra
    End Function

    <Fact>
    Public Sub Upload_SendsEveryArchiveToAFreeFolder()
        Dim Dati As String = NuovaCartella()
        FileXml.Scrivi(Path.Combine(Dati, "Archivi.xml"), New List(Of ArchivioClass) From {New ArchivioClass With {.ID = 2, .Descrizione = "Mare"}})
        ' The mail's capitals and "@" show up in the remote folder name asserted below as lower
        ' case and "_at_".
        FileXml.Scrivi(Path.Combine(Dati, "Utente.xml"), New UtenteClass With {.Mail = "Mario.Rossi@example.com"})
        Dim cfg As New ConfigurazioniSoftware(Dati)
        ScriviSpese(cfg, 2025, 1, "luce")
        ' Switching the archive makes the next income go to archive 2's data, which arrives
        ' remotely under "dati2".
        cfg.CurrentArchiveID = 2
        ScriviEntrate(cfg, 2024, 5, "affitto")
        cfg.CurrentArchiveID = 0

        Dim Server As String = NuovaCartella()
        ' Starts a local FTP server with write access (-w) whose root is the Server folder, on the
        ' port the upload is expected to reach.
        Using Ftp As Process = Process.Start("/usr/bin/python3", "-m pyftpdlib -p 21217 -u FTP_USER -P FTP_PASSWORD -w -d " & Server)
            Try
                ' This waits up to 50 × 100 ms for the server to accept connections before
                ' uploading.
                For Tentativo As Integer = 1 To 50
                    Try
                        Using Prova As New Net.Sockets.TcpClient("127.0.0.1", 21217)
                        End Using
                        Exit For
                    Catch ex As Net.Sockets.SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                ' After the confirmation and the OK, the window must have closed, with the archive
                ' back at 0.
                Assert.True(Invia(cfg, DialogResult.Yes, DialogResult.OK).IsDisposed)
                Assert.Equal(0, cfg.CurrentArchiveID)
                ' A second upload for the same user must not overwrite the first; it goes to a new
                ' folder ending in "_1".
                Invia(cfg, DialogResult.Yes, DialogResult.OK)
            Finally
                ' Kill sits in Finally so that the server stops even when an assertion fails.
                Ftp.Kill()
            End Try
        End Using
        Dim Remoto As String = Path.Combine(Server, "archivi")
        Assert.Equal({"mario.rossi_at_example.com", "mario.rossi_at_example.com_1"}, Directory.GetDirectories(Remoto).Select(Function(c) Path.GetFileName(c)).OrderBy(Function(c) c))
        Assert.True(File.Exists(Path.Combine(Remoto, "mario.rossi_at_example.com", "dati", "2025", "GestioneSpese 01.xml")))
        Assert.True(File.Exists(Path.Combine(Remoto, "mario.rossi_at_example.com", "dati2", "2024", "GestioneEntrate 05.xml")))
    End Sub

    <Fact>
    Public Sub Upload_WithTheServerDown_SendsNothingAndCloses()
        ' No server is listening for this configuration, and after one Yes the window must still
        ' close.
        Assert.True(Invia(NuovaConfigurazione(), DialogResult.Yes).IsDisposed)
    End Sub

End Class
