Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Dialog that takes a passport number, confirms the current public IP on a worker thread, then
''' registers it through ListaBlancaServicio.
''' </summary>
Friend Class ListaBlancaDialog

    ''' <summary>
    ''' Replaced by the freshly looked-up address once the check succeeds.
    ''' </summary>
    Private publicIp As String
    Private ReadOnly service As ListaBlancaServicio
    ''' <summary>
    ''' Optional, and may be Nothing. It lets the caller mirror the new IP elsewhere.
    ''' </summary>
    Private ReadOnly updateMenuIp As Action(Of String)
    ''' <summary>
    ''' True while the worker runs. It blocks a second Agregar and any close.
    ''' </summary>
    Private processing As Boolean

    Friend Sub New(ByVal ip As String, ByVal operation As ListaBlancaServicio)
        Me.New(ip, operation, Nothing)
    End Sub

    Friend Sub New(ByVal ip As String, ByVal operation As ListaBlancaServicio, ByVal updateIp As Action(Of String))
        publicIp = ip
        service = operation
        updateMenuIp = updateIp
        Text = "Agregar IP a lista blanca"
        ClientSize = New Size(350, 214)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False

        Dim instruction As New Label()
        instruction.Text = "Ingrese su Pasaporte"
        instruction.AutoSize = True
        instruction.SetBounds(20, 18, 310, 20)
        passport.Name = "Pasaporte"
        passport.AccessibleName = "Ingrese su Pasaporte"
        passport.CharacterCasing = CharacterCasing.Upper
        passport.MaxLength = 50
        passport.SetBounds(20, 44, 310, 24)
        status.Text = "La IP pública se comprobará antes de enviar la solicitud."
        status.SetBounds(20, 78, 310, 48)
        progress.SetBounds(20, 132, 310, 12)
        progress.Style = ProgressBarStyle.Marquee
        progress.Visible = False
        add.Text = "Agregar"
        add.SetBounds(154, 166, 84, 28)
        cancel.Text = "Cancelar"
        cancel.SetBounds(246, 166, 84, 28)
        ' Cancel closes with DialogResult.Cancel through CancelButton. It is disabled while
        ' processing.
        cancel.DialogResult = DialogResult.Cancel
        AcceptButton = add
        CancelButton = cancel

        Controls.AddRange(New Control() {instruction, passport, status, progress, add, cancel})
        worker.WorkerReportsProgress = True
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Dim area = Screen.FromControl(Me).WorkingArea
        ' Keeps the dialog inside the screen's working area. For example, with the area ending at
        ' 1920, a width of 356 and a left of 1800, the left becomes min(1800, 1564) = 1564.
        Location = New Point(Math.Max(area.Left, Math.Min(Left, area.Right - Width)), Math.Max(area.Top, Math.Min(Top, area.Bottom - Height)))
        passport.Focus()
    End Sub

    Private Sub Agregar(ByVal sender As Object, ByVal e As EventArgs) Handles add.Click
        If processing Then Return
        Try
            ' The normalised text is written back, so the user sees exactly what is sent. An
            ' ArgumentException from it is shown in the status line instead.
            passport.Text = ListaBlancaServicio.NormalizarPasaporte(passport.Text)
        Catch ex As ArgumentException
            status.ForeColor = Color.Firebrick
            status.Text = ex.Message
            passport.Focus()
            Return
        End Try
        processing = True
        add.Enabled = False
        cancel.Enabled = False
        passport.Enabled = False
        progress.Visible = True
        status.ForeColor = SystemColors.ControlText
        status.Text = "Comprobando IP pública actual..."
        worker.RunWorkerAsync(passport.Text)
    End Sub

    Private Sub Registrar(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
        ' The IP is checked first, so registration never runs if the lookup fails. Invoke moves
        ' the label update onto the UI thread.
        ComprobarIp(AddressOf IpPublica.ConsultarDireccion, Sub(address) Invoke(New Action(Of String)(AddressOf ActualizarIpActual), New Object() {address}))
        ' Progress messages from the service arrive as UserState strings in Progreso.
        e.Result = service.Registrar(CStr(e.Argument), Sub(message) worker.ReportProgress(0, message))
    End Sub

    ''' <summary>
    ''' Shared with lookup and update as parameters, so it can run without a network call or a form.
    ''' The update action runs only on success.
    ''' </summary>
    Friend Shared Function ComprobarIp(ByVal lookup As Func(Of String), ByVal update As Action(Of String)) As String
        Dim address As String
        Try
            address = IpPublica.InterpretarRespuesta(lookup.Invoke())
        Catch ex As Exception
            ' Any lookup or parsing failure becomes this exception, whose message Terminar shows
            ' to the user.
            Throw New InvalidOperationException("No se pudo comprobar la IP pública actual. No se envió la solicitud. Compruebe su conexión e intente nuevamente.", ex)
        End Try
        update.Invoke(address)
        Return address
    End Function

    ''' <summary>
    ''' Must run on the UI thread because it writes to the status label.
    ''' </summary>
    Private Sub ActualizarIpActual(ByVal address As String)
        publicIp = address
        If updateMenuIp IsNot Nothing Then updateMenuIp.Invoke(address)
        status.Text = "IP pública actual: " + address
    End Sub

    Friend Shared Function MensajeExito(ByVal address As String) As String
        Return "Solicitud registrada correctamente" + vbCrLf +
            "Hemos registrado su IP pública exitosamente." + vbCrLf +
            "En unos minutos podrá acceder a los módulos SynoNor." + vbCrLf +
            "IP pública: " + IpPublica.InterpretarRespuesta(address)
    End Function

    Private Sub Progreso(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles worker.ProgressChanged
        If Not IsDisposed Then status.Text = CStr(e.UserState)
    End Sub

    Private Sub Terminar(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        ' Skips UI work if the form was disposed while the worker ran.
        If IsDisposed OrElse Disposing Then Return
        ' Cleared before Close so OnFormClosing lets the dialog close.
        processing = False
        progress.Visible = False
        ' On failure, the inputs are re-enabled and the passport is selected so the user can
        ' retry.
        If e.Error IsNot Nothing Then
            status.ForeColor = Color.Firebrick
            status.Text = e.Error.Message
            add.Enabled = True
            cancel.Enabled = True
            passport.Enabled = True
            passport.SelectAll()
            passport.Focus()
            Return
        End If
        Dim result = CType(e.Result, ListaBlancaResultado)
        ActualizarIpActual(result.IpPublica)
        MessageBox.Show(Me, MensajeExito(result.IpPublica), "Lista blanca", MessageBoxButtons.OK, MessageBoxIcon.Information)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Blocks every close path while the worker runs, so its completion never reaches a closed
        ' form.
        If processing Then e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub
End Class
