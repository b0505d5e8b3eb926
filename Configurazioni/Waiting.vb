''' <summary>
''' A small window that shows the operation in progress and how far it has gone, on a thread of
''' its own. Fill OperationsInProgress and LastExecutionProgress (one entry a step) before
''' WaitingStart; NextStep moves to the next step and, after the last, closes the window and so
''' ends its thread.
''' </summary>
Public Class Waiting
    Inherits MyForm

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public ReadOnly OperationsInProgress As New List(Of String)
    ''' <summary>The progress, in percent, each step shows.</summary>
    Public ReadOnly LastExecutionProgress As New List(Of Integer)

    Private ReadOnly lblOperazione As New Label With {.AutoSize = True, .Location = New Point(12, 12)}
    Private ReadOnly barProgresso As New ProgressBar With {.Location = New Point(12, 40), .Width = 300}
    Private ReadOnly Pronto As New Threading.ManualResetEvent(False)
    Private Passo As Integer

    Public Sub WaitingStart()
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Text = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione)
        ControlBox = False
        ClientSize = New Size(324, 76)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(lblOperazione)
        Controls.Add(barProgresso)
        MostraPasso()
        AddHandler Shown, Sub() Pronto.Set()
        Application.Run(Me)
    End Sub

    Private Sub MostraPasso()
        If Passo >= OperationsInProgress.Count Then
            Close()
        Else
            lblOperazione.Text = OperationsInProgress(Passo)
            barProgresso.Value = LastExecutionProgress(Passo)
        End If
    End Sub

    Public Sub NextStep()
        Pronto.WaitOne()
        Invoke(Sub()
                   Passo += 1
                   MostraPasso()
               End Sub)
    End Sub
End Class
