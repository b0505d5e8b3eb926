''' <summary>
''' File and folder helpers. Deleting something that is not there does nothing.
''' </summary>
Public Class GestioneFiles

    Public ReadOnly File As New FileFunzioni
    Public ReadOnly Directory As New DirectoryFunzioni

    Public Class FileFunzioni

        Public Sub Delete(ByVal percorso As String)
            If TestaEsistenza(percorso) Then IO.File.Delete(percorso)
        End Sub

        Public Function TestaEsistenza(ByVal percorso As String) As Boolean
            Return IO.File.Exists(percorso)
        End Function

    End Class

    Public Class DirectoryFunzioni

        ''' <summary>Deletes the folder with everything it holds.</summary>
        Public Sub Delete(ByVal percorso As String)
            If TestaEsistenza(percorso) Then IO.Directory.Delete(percorso, True)
        End Sub

        Public Function TestaEsistenza(ByVal percorso As String) As Boolean
            Return IO.Directory.Exists(percorso)
        End Function

        ''' <summary>Copies the folder with its files and subfolders into <paramref name="destinazione"/>, replacing files of the same name.</summary>
        Public Sub Copy(ByVal origine As String, ByVal destinazione As String)
            IO.Directory.CreateDirectory(destinazione)
            For Each FileOrigine As String In IO.Directory.GetFiles(origine)
                IO.File.Copy(FileOrigine, Path.Combine(destinazione, Path.GetFileName(FileOrigine)), True)
            Next
            For Each CartellaOrigine As String In IO.Directory.GetDirectories(origine)
                Copy(CartellaOrigine, Path.Combine(destinazione, Path.GetFileName(CartellaOrigine)))
            Next
        End Sub

    End Class

End Class
