''' <summary>
''' Runs a one-shot job from a timer started on load: read settings, log, check version, export,
''' log, then end the process whether or not a step failed.
''' </summary>
Public Class frmEstrattore32Bit

    Private Sub frmEstrattore32Bit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer1.Enabled = True
    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopped first so the job runs only once.
        Timer1.Enabled = False
        Try
            EstrazioneDati32Bit.LeggiImpostazioni()
            EstrazioneDati32Bit.ScriviLog("Inizio Attività")
            EstrazioneDati32Bit.VerificaVersione()
            EstrazioneDati32Bit.Esporta()
            EstrazioneDati32Bit.ScriviLog("Fine Attività")
        Catch ex As Exception
            EstrazioneDati32Bit.ScriviLog(ex.Message)
        End Try
        End
    End Sub
End Class
