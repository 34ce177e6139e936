''' <summary>
''' Shows the download progress dialog, whose cancel button sets Form1.btnCancelClick and then asks
''' Form1.bWorker to stop.
''' </summary>
Public Class ProgresoDescarga

    Private Sub ProgresoDescarga_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        panDownloader.Show()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Form1.btnCancelClick = True
        ' CancelAsync only requests a stop; it throws unless bWorker supports cancellation.
        Form1.bWorker.CancelAsync()
    End Sub
End Class
