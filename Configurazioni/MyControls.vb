''' <summary>
''' Base of the program's windows. ConfigurazioniSoftware.DefinizioneObjStd gives them their
''' standard settings and ConfigurazioneStandardOggetti lays out their controls.
''' </summary>
Public Class MyForm
    Inherits Form
End Class

''' <summary>
''' A control laid out by ConfigurazioneStandardOggetti: its text is the text of IndiceDescrizione
''' (0 keeps its own), its row PosizioneRiga and its place in the row PosizioneColonna.
''' </summary>
Public Interface IMyControl
    Property IndiceDescrizione As Integer
    Property PosizioneRiga As Integer
    Property PosizioneColonna As Integer
End Interface

''' <summary>A grid column whose caption is the text of IndiceDescrizione.</summary>
Public Interface IMyColumn
    Property IndiceDescrizione As Integer
End Interface

Public Class MyLabel
    Inherits Label
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

    ''' <param name="stile">The control's style; the dialogs use 1, the standard one.</param>
    Public Sub New(ByVal stile As Integer)
        AutoSize = True
    End Sub
End Class

Public Class MyButton
    Inherits Button
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

    ''' <param name="stile">The control's style; the dialogs use 1, the standard one.</param>
    Public Sub New(ByVal stile As Integer)
    End Sub
End Class

Public Class MyComboBox
    Inherits ComboBox
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

    ''' <param name="stile">The control's style; the dialogs use 1, the standard one.</param>
    Public Sub New(ByVal stile As Integer)
    End Sub

    ''' <summary>The longest text the box takes; the layout makes it wide enough for it.</summary>
    Public Sub Definisci_MaxLenght(ByVal lunghezza As Integer)
        MaxLength = lunghezza
    End Sub
End Class

Public Class MyCheckBox
    Inherits CheckBox
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

    Public Sub New()
        AutoSize = True
    End Sub
End Class

''' <summary>
''' A box for numbers: only digits can be typed (and the decimal separator when decimals are
''' allowed), and on leaving it a value that is blank or outside the limits gives way to the
''' last valid one.
''' </summary>
Public Class MyNumericBox
    Inherits TextBox
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

    Private Massimo As Decimal = Decimal.MaxValue
    Private Minimo As Decimal = Decimal.MinValue
    Private Decimali As Integer
    Private UltimoValido As String = String.Empty

    Public Sub Definisci_Limiti(ByVal massimo As Decimal, ByVal minimo As Decimal, ByVal decimali As Integer)
        Me.Massimo = massimo
        Me.Minimo = minimo
        Me.Decimali = decimali
        MaxLength = Math.Truncate(massimo).ToString.Length + If(decimali > 0, decimali + 1, 0)
    End Sub

    Private Function Valido(ByVal testo As String) As Boolean
        Dim Valore As Decimal
        Return Decimal.TryParse(testo, Valore) AndAlso Valore >= Minimo AndAlso Valore <= Massimo AndAlso Decimal.Round(Valore, Decimali) = Valore
    End Function

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Dim Separatore As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If Not (Char.IsDigit(e.KeyChar) OrElse Char.IsControl(e.KeyChar) OrElse (Decimali > 0 AndAlso e.KeyChar = Separatore)) Then e.Handled = True
        MyBase.OnKeyPress(e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        If Valido(Text) Then UltimoValido = Text
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Not Valido(Text) Then Text = UltimoValido
        MyBase.OnValidating(e)
    End Sub
End Class

''' <summary>A group of controls, laid out inside it; it fits its contents.</summary>
Public Class MyPanel
    Inherits Panel
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna

    Public Sub New()
        BorderStyle = BorderStyle.FixedSingle
    End Sub
End Class

''' <summary>The program's grid; the layout makes it as wide as its columns and MaxRow rows high.</summary>
Public Class MyDataGrid
    Inherits C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Implements IMyControl

    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property MaxRow As Integer
End Class

''' <summary>A text column; Locked columns can't be edited.</summary>
Public Class MyDataGridTextColumn
    Inherits C1.Win.C1TrueDBGrid.C1DataColumn
    Implements IMyColumn

    Public Enum valAllineamento
        Sinistra
        Centro
        Destra
    End Enum

    Public Property IndiceDescrizione As Integer Implements IMyColumn.IndiceDescrizione

    Public Property Locked As Boolean
        Get
            Return [ReadOnly]
        End Get
        Set(ByVal value As Boolean)
            [ReadOnly] = value
        End Set
    End Property

    Public WriteOnly Property Allineamento As valAllineamento
        Set(ByVal value As valAllineamento)
            DefaultCellStyle.Alignment = {DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleRight}(value)
        End Set
    End Property
End Class

''' <summary>A number column, right-aligned; Locked columns can't be edited.</summary>
Public Class MyDataGridNumericColumn
    Inherits MyDataGridTextColumn

    Public Sub New()
        Allineamento = valAllineamento.Destra
    End Sub
End Class

''' <summary>
''' The toolbar at the top of a window: MenuBarTab holds its buttons and ToolTip shows the text of
''' the button under the mouse.
''' </summary>
Public Class MyBubbleBar
    Inherits Panel

    Public ReadOnly MenuBarTab As New MyBubbleBarTab
    Public ReadOnly ToolTip As New Label With {.AutoSize = False, .Width = 300, .TextAlign = ContentAlignment.MiddleRight}

    Public Sub New()
        Dock = DockStyle.Top
        Height = 36
        MenuBarTab.Dock = DockStyle.Left
        Controls.Add(MenuBarTab)
        Controls.Add(ToolTip)
    End Sub
End Class

Public Class MyBubbleBarTab
    Inherits FlowLayoutPanel

    Public Sub New()
        AutoSize = True
    End Sub

    Public ReadOnly Property Buttons As ControlCollection
        Get
            Return Controls
        End Get
    End Property
End Class

Public Class MyBubbleBarButton
    Inherits Button

    Public Property TooltipText As String = String.Empty

    Public Sub New()
        Size = New Size(30, 30)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        CType(Parent.Parent, MyBubbleBar).ToolTip.Text = TooltipText
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        CType(Parent.Parent, MyBubbleBar).ToolTip.Text = String.Empty
        MyBase.OnMouseLeave(e)
    End Sub
End Class
