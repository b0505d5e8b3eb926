''' <summary>The Utilita window as the start opens it, and deleting incomes and expenses by period.</summary>
Public Class UtilitaTest

    <Fact>
    Public Sub Finestra_LaidOutWithTextsAndAllPeriodsRule()
        Dim cfg As ConfigurazioniSoftware = NuovaConfigurazione()
        Using Finestra As Utilita.Utilita = ApriUtilita(cfg)
            ' The title is text 730 followed by text 1 and the version in brackets.
            Assert.Equal(cfg.DescrizioniInLingua(730) & " (" & cfg.DescrizioniInLingua(1) & " " & cfg.Constants.Application.Versione & ")", Finestra.Text)
            Dim Pannello As MyPanel = Trova(Of MyPanel)(Finestra)
            ' The panel and five buttons form rows in this order, and each must start at or below
            ' the bottom of the one before.
            Dim Righe As Control() = New Control() {Pannello}.Concat({801, 802, 834, 733, 9}.Select(Function(i) CType(Pulsante(Finestra, cfg, i), Control))).ToArray()
            For i As Integer = 1 To Righe.Length - 1
                Assert.True(Righe(i).Top >= Righe(i - 1).Bottom, Righe(i).Text & " is below the row before")
            Next
            ' The client area has to hold every row completely.
            Assert.True(Finestra.ClientSize.Width >= Righe.Max(Function(c) c.Right) AndAlso Finestra.ClientSize.Height >= Righe.Max(Function(c) c.Bottom))
            Dim Visibili As List(Of Control) = Pannello.Controls.Cast(Of Control).ToList()
            For Each a As Control In Visibili
                For Each b As Control In Visibili
                    ' No two controls inside the panel may overlap.
                    Assert.True(a Is b OrElse Not a.Bounds.IntersectsWith(b.Bounds), a.Text & " overlaps " & b.Text)
                Next
            Next
            ' The export button starts hidden; EsportazioneTest shows it before clicking.
            Assert.False(Controlli(Finestra).OfType(Of Button).Single(Function(b) b.Text = "Esportazione completa archivi").Visible)

            Dim Mese As MyComboBox = Trova(Of MyComboBox)(Finestra)
            ' Twelve months plus one whole-year entry at index 0, shown by default with text 734.
            Assert.Equal(13, Mese.Items.Count)
            Assert.Equal(cfg.DescrizioniInLingua(734), Mese.Text)
            Dim Anno As MyNumericBox = Trova(Of MyNumericBox)(Finestra)
            Dim Tutti As MyCheckBox = Trova(Of MyCheckBox)(Finestra)
            Assert.Equal(CStr(Now.Year), Anno.Text)
            ' A month is picked first, so the check below has to reset it.
            Mese.SelectedIndex = 3
            ' Checking all periods clears the year, disables both fields and puts the month back
            ' to index 0.
            Tutti.Checked = True
            Assert.Equal("", Anno.Text)
            Assert.False(Anno.Enabled Or Mese.Enabled)
            Assert.Equal(0, Mese.SelectedIndex)
            ' Unchecking restores the current year and enables both fields again.
            Tutti.Checked = False
            Assert.Equal(CStr(Now.Year), Anno.Text)
            Assert.True(Anno.Enabled And Mese.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AnnoBox_KeepsOnlyAYearWithinLimits()
        Using Finestra As Utilita.Utilita = ApriUtilita(NuovaConfigurazione())
            Dim Anno As MyNumericBox = Trova(Of MyNumericBox)(Finestra)
            ' The values too small, empty and too large are each replaced by the current year when
            ' ValidateChildren raises the validation events.
            For Each Voce As String In {"1999", "", "10000"}
                Anno.Text = Voce
                Finestra.ValidateChildren()
                Assert.Equal(CStr(Now.Year), Anno.Text)
            Next
            ' A year within the limits, here 2031, is kept as typed.
            Anno.Text = "2031"
            Finestra.ValidateChildren()
            Assert.Equal("2031", Anno.Text)
        End Using
    End Sub

End Class
