' STAND-IN: this file replaces the commercial grid C1.Win.C1TrueDBGrid, which no package registry
' serves. It holds only the members that the dialogs call, on a plain DataGridView.

Namespace C1.Win.C1TrueDBGrid

    Public Enum ScrollBarStyleEnum
        None
        Always
        Automatic
    End Enum

    Public Class GridScrollBar
        Private ReadOnly Griglia As C1TrueDBGrid

        Friend Sub New(ByVal griglia As C1TrueDBGrid)
            Me.Griglia = griglia
        End Sub

        ''' <summary>None takes the horizontal bar away; Always and Automatic leave it to the grid.</summary>
        Public WriteOnly Property Style As ScrollBarStyleEnum
            Set(ByVal value As ScrollBarStyleEnum)
                If value = ScrollBarStyleEnum.None Then
                    Griglia.ScrollBars = Griglia.ScrollBars And Not ScrollBars.Horizontal
                Else
                    Griglia.ScrollBars = Griglia.ScrollBars Or ScrollBars.Horizontal
                End If
            End Set
        End Property
    End Class

    ''' <summary>A bound column: DataField names the field of the data source it shows.</summary>
    Public Class C1DataColumn
        Inherits DataGridViewTextBoxColumn

        Public Property DataField As String
            Get
                Return DataPropertyName
            End Get
            Set(ByVal value As String)
                DataPropertyName = value
            End Set
        End Property
    End Class

    Public Class C1TrueDBGrid
        Inherits DataGridView

        Public ReadOnly HScrollBar As GridScrollBar

        Public Sub New()
            HScrollBar = New GridScrollBar(Me)
            AutoGenerateColumns = False
        End Sub

        Public Property AllowAddNew As Boolean
            Get
                Return AllowUserToAddRows
            End Get
            Set(ByVal value As Boolean)
                AllowUserToAddRows = value
            End Set
        End Property

        Public Property AllowDelete As Boolean
            Get
                Return AllowUserToDeleteRows
            End Get
            Set(ByVal value As Boolean)
                AllowUserToDeleteRows = value
            End Set
        End Property

        ''' <summary>Binds the grid; with holdFields the columns already added stay, otherwise they are made from the source.</summary>
        Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String, ByVal holdFields As Boolean)
            AutoGenerateColumns = Not holdFields
            Me.DataMember = dataMember
            Me.DataSource = dataSource
        End Sub

        ''' <summary>Commits the cell being edited to the data source.</summary>
        Public Sub UpdateData()
            EndEdit()
            If DataSource IsNot Nothing Then BindingContext(DataSource, DataMember).EndCurrentEdit()
        End Sub
    End Class

End Namespace
