''' <summary>
''' String helpers shared by the program's windows.
''' </summary>
Public Class FormattaStringhe

    ''' <summary>The last <paramref name="lunghezza"/> characters of the string, or all of it when shorter.</summary>
    Public Function Stringa_Destra(ByVal testo As String, ByVal lunghezza As Integer) As String
        Return Right(testo, lunghezza)
    End Function

    ''' <summary>
    ''' A mail address made fit for a folder name: lower case, "@" written as "_at_", and every
    ''' character other than a letter, a digit, ".", "-" or "_" turned into "_".
    ''' </summary>
    Public Function Mail_to_String(ByVal mail As String) As String
        Return Text.RegularExpressions.Regex.Replace(mail.Trim.ToLower.Replace("@", "_at_"), "[^a-z0-9._-]", "_")
    End Function

End Class
