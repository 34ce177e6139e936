Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' Checks for a newer version in the background, asks the user, downloads the installer through the
''' nested dialog, then copies the updater beside the package and starts it before closing the
''' application. Check starts the flow, and Checked continues it on the UI thread once CheckVersion
''' finishes.
''' </summary>
Friend Class ActualizacionSynonor

    Friend Class UpdateInfo
        Friend ReadOnly Version As Version
        Friend ReadOnly Address As Uri
        Friend ReadOnly Hash As String

        Friend Sub New(ByVal number As Version, ByVal url As Uri, ByVal sha256 As String)
            Version = number
            Address = url
            Hash = sha256
        End Sub
    End Class

    ''' <summary>
    ''' The window that owns the prompts. Its disposal stops the flow in Checked.
    ''' </summary>
    Private ReadOnly owner As Form
    ''' <summary>
    ''' Asked after the check succeeds. If it returns False, the available update is ignored without
    ''' a prompt.
    ''' </summary>
    Private ReadOnly ready As Func(Of Boolean)
    ''' <summary>
    ''' Called only after the updater process has started, so the updater can wait for this process
    ''' by its id.
    ''' </summary>
    Private ReadOnly closeApplication As Action

    Private WithEvents checker As New BackgroundWorker

    Private Shared ReadOnly BaseUri As New Uri("https://updates.example/files/actualizaciones/versiones/original/")

    Friend Sub New(ByVal window As Form, ByVal canUpdate As Func(Of Boolean), ByVal closeForUpdate As Action)
        owner = window
        ready = canUpdate
        closeApplication = closeForUpdate
    End Sub

    Friend Sub Check()
        ' A repeated call while a check is running is ignored, so only one check runs at a time.
        If Not checker.IsBusy Then checker.RunWorkerAsync()
    End Sub

    Friend Shared Function Request(ByVal address As Uri) As HttpWebRequest
        ' Every address, whether the manifest, a configured override or the installer, must be
        ' https on BaseUri's host and port, under its path, with no user info or fragment. For
        ' example, "../x.msi" resolved against BaseUri leaves ".../versiones/" and is rejected.
        If address.Scheme <> Uri.UriSchemeHttps OrElse address.Host <> BaseUri.Host OrElse
            address.Port <> BaseUri.Port OrElse Not address.AbsolutePath.StartsWith(BaseUri.AbsolutePath, StringComparison.Ordinal) OrElse
            address.UserInfo.Length <> 0 OrElse address.Fragment.Length <> 0 Then
            Throw New InvalidDataException("La dirección de actualización debe pertenecer a " + BaseUri.AbsoluteUri)
        End If
        Dim created = CType(WebRequest.Create(address), HttpWebRequest)
        ' A redirect is not followed. Its 3xx status reaches the callers' OK check and is rejected
        ' there, so a redirect cannot leave BaseUri.
        created.AllowAutoRedirect = False
        created.Timeout = 15000
        created.ReadWriteTimeout = 15000
        ' Bypasses caches so a stale manifest or installer is never reused.
        created.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
        Return created
    End Function

    ''' <summary>
    ''' Runs on the worker thread. Any exception becomes e.Error in Checked. The result is an
    ''' UpdateInfo, or Nothing when no newer version exists.
    ''' </summary>
    Private Sub CheckVersion(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles checker.DoWork
        Dim configured = System.Configuration.ConfigurationManager.AppSettings("SynonorUpdateManifestUrl")
        ' A configured URL still goes through Request, so it must also lie under BaseUri.
        Dim updateUrl = If(String.IsNullOrEmpty(configured), New Uri(BaseUri, "version.xml"), New Uri(configured))
        ' Prohibiting DTDs and clearing both resolvers stops the parser from fetching or expanding
        ' external content.
        Dim settings As New XmlReaderSettings With {.ProhibitDtd = True, .XmlResolver = Nothing}
        Dim document = New XmlDocument With {.XmlResolver = Nothing}
        Using response = CType(Request(updateUrl).GetResponse(), HttpWebResponse)
            If response.StatusCode <> HttpStatusCode.OK Then Throw New InvalidDataException("Respuesta de versión inválida.")
            Using stream = response.GetResponseStream()
                Using temporary As New MemoryStream()
                    Const maximumManifestBytes As Long = 64 * 1024
                    Dim buffer(4095) As Byte
                    Dim read = stream.Read(buffer, 0, buffer.Length)
                    While read > 0
                        ' The size is checked before each write, so a manifest of exactly 65536
                        ' bytes loads and 65537 bytes throws.
                        If temporary.Length + read > maximumManifestBytes Then Throw New InvalidDataException("El archivo de versión es demasiado grande.")
                        temporary.Write(buffer, 0, read)
                        read = stream.Read(buffer, 0, buffer.Length)
                    End While
                    temporary.Position = 0
                    Using reader = XmlReader.Create(temporary, settings)
                        document.Load(reader)
                    End Using
                End Using
            End Using
        End Using
        e.Result = ParseManifest(document, Assembly.GetExecutingAssembly().GetName().Version)
    End Sub

    ''' <summary>
    ''' Shared so a manifest can be checked without a network call. It returns Nothing when the
    ''' published version is not newer, and throws on any malformed field.
    ''' </summary>
    Friend Shared Function ParseManifest(ByVal document As XmlDocument,
                                         ByVal currentVersion As Version) As UpdateInfo
        Dim root = document.DocumentElement
        If root Is Nothing OrElse root.Name <> "synonor" Then Throw New InvalidDataException("Archivo de versión inválido.")
        ' Throws if the attribute is missing or malformed. Components left out count as -1, so
        ' "1.2" compares older than a running 1.2.0.0.
        Dim latest = New Version(root.GetAttribute("version"))
        If latest.CompareTo(currentVersion) <= 0 Then Return Nothing
        If (root.GetAttribute("url").Length = 0) Then Throw New InvalidDataException("Falta la dirección del instalador.")
        Dim address = New Uri(BaseUri, root.GetAttribute("url"))
        ' Called only for its validation, to reject an installer URL outside BaseUri. The returned
        ' request is discarded.
        Request(address)
        If Not address.AbsolutePath.EndsWith(".msi", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Se esperaba un instalador MSI.")
        End If
        ' The hash is upper-cased here because the download check compares it with BitConverter's
        ' upper-case hex with the dashes removed.
        Dim hash = root.GetAttribute("sha256").ToUpperInvariant()
        If Not Regex.IsMatch(hash, "\A[0-9A-F]{64}\z") Then Throw New InvalidDataException("Huella SHA-256 inválida.")
        Return New UpdateInfo(latest, address, hash)
    End Function

    ''' <summary>
    ''' Runs on the UI thread. Check errors are logged and not shown, so a failed check stays
    ''' silent.
    ''' </summary>
    Private Sub Checked(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles checker.RunWorkerCompleted
        If owner.IsDisposed OrElse owner.Disposing Then Return
        If e.Error IsNot Nothing Then
            My.Application.Log.WriteException(e.Error)
            Return
        End If
        If e.Result Is Nothing OrElse Not ready() Then Return
        Dim update = CType(e.Result, UpdateInfo)
        If MessageBox.Show(owner, "Está disponible SynoNor " _
            + update.Version.ToString() + "." + vbCrLf +
            "¿Desea descargar e instalar la actualización? SynoNor se cerrará al terminar la descarga." + vbCrLf +
            "La actualización se instalará para todos los usuarios y solicitará permisos de administrador.", "Actualizar SynoNor", MessageBoxButtons.YesNo,
            MessageBoxIcon.Information) <> DialogResult.Yes Then Return
        ' The updater must ship beside the executable. Without it, nothing is downloaded.
        Dim launcherSource = Path.Combine(Application.StartupPath, "SynoNor.Updater.exe")
        If Not File.Exists(launcherSource) Then
            MessageBox.Show(owner, "No se encontró SynoNor.Updater.exe. Reinstale SynoNor con el nuevo instalador.", "Actualizar SynoNor")
            Return
        End If
        Using download As New UpdateDownload(update)
            If download.ShowDialog(owner) <> DialogResult.OK Then Return
            Try
                ' The updater is copied into the package's own temp folder and run from there.
                Dim updaterPath = Path.Combine(Path.GetDirectoryName(download.PackagePath), "SynoNor.Updater.exe")
                File.Copy(launcherSource, updaterPath, True)
                Dim updater As New ProcessStartInfo(updaterPath)
                updater.UseShellExecute = False
                ' Arguments: this process id, the quoted executable path, the quoted package path
                ' and the hash. The hash is 64 hex characters with no spaces, so it needs no
                ' quotes.
                updater.Arguments = Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture) + " " +
                    Quote(Application.ExecutablePath) + " " + Quote(download.PackagePath) + " " + update.Hash
                Process.Start(updater)
                ' Reached only if Process.Start did not throw. Otherwise the error is shown and
                ' the application stays open.
                closeApplication()
            Catch ex As Exception
                MessageBox.Show(owner, "No se pudo iniciar la actualización: " + ex.Message, "Actualizar SynoNor", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Shared Function Quote(ByVal value As String) As String
        ' Wraps a path in double quotes so any spaces in it keep it as one command-line argument.
        Return """" + value + """"
    End Function

    ''' <summary>
    ''' Modal dialog that downloads and verifies the installer. It returns OK only when the verified
    ''' file is at PackagePath.
    ''' </summary>
    Private Class UpdateDownload
        Inherits Form

        Private ReadOnly info As UpdateInfo
        Private WithEvents worker As New BackgroundWorker
        Private ReadOnly progress As New ProgressBar
        Private WithEvents downloadCancel As New Button
        Friend ReadOnly PackagePath As String

        Friend Sub New(ByVal update As UpdateInfo)
            info = update
            ' A new GUID folder each time means the FileMode.CreateNew in Download does not
            ' collide with an earlier file.
            PackagePath = Path.Combine(Path.Combine(Path.GetTempPath(), "SynoNor-" + Guid.NewGuid().ToString("N")), "SynoNor.msi")

            Text = "Descargando SynoNor " + info.Version.ToString()
            ClientSize = New Size(380, 95)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ' With no control box, the dialog closes only through Finished, after the worker
            ' stops.
            ControlBox = False

            progress.SetBounds(15, 15, 350, 22)
            progress.Style = ProgressBarStyle.Marquee
            downloadCancel.Text = "Cancelar"
            downloadCancel.SetBounds(275, 52, 90, 28)
            Controls.Add(progress)
            Controls.Add(downloadCancel)

            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            ' Starting in OnShown, rather than the constructor, ensures the window is visible
            ' before progress events arrive.
            worker.RunWorkerAsync()
        End Sub

        Private Sub Cancel(ByVal sender As Object, ByVal e As EventArgs) Handles downloadCancel.Click
            ' Disabled so cancellation is requested once. The worker sees the request only between
            ' chunks.
            downloadCancel.Enabled = False
            Text = "Cancelando descarga..."
            worker.CancelAsync()
        End Sub

        Private Sub Download(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
            Directory.CreateDirectory(Path.GetDirectoryName(PackagePath))
            Dim completed = False
            Try
                Using response = CType(Request(info.Address).GetResponse(), HttpWebResponse)
                    If response.StatusCode <> HttpStatusCode.OK Then Throw New InvalidDataException("Respuesta de descarga inválida.")
                    Using stream = response.GetResponseStream()
                        Using file As New FileStream(PackagePath, FileMode.CreateNew)
                            Dim buffer(65535) As Byte
                            Dim received As Long = 0
                            While True
                                ' Cancellation is checked before each chunk. The Finally block
                                ' then deletes the partial file.
                                If worker.CancellationPending Then
                                    e.Cancel = True
                                    Return
                                End If
                                Dim read = stream.Read(buffer, 0, buffer.Length)
                                If read = 0 Then Exit While
                                file.Write(buffer, 0, read)
                                received += read
                                ' ContentLength is -1 when the server omits it, and the bar then
                                ' stays on marquee. For example, 250,000 of 1,000,000 bytes
                                ' reports 25.
                                If response.ContentLength > 0 Then
                                    worker.ReportProgress(CInt(Math.Min(100, received * 100.0 / response.ContentLength)))
                                End If
                            End While
                            ' An empty body always fails. A known length must match exactly, and
                            ' an unknown length skips only that comparison.
                            If received = 0 OrElse (response.ContentLength >= 0 AndAlso received <> response.ContentLength) Then
                                Throw New InvalidDataException("Descarga incompleta.")
                            End If
                        End Using
                    End Using
                End Using
                ' A cancel that arrives during the last chunk is still honoured before hashing.
                If worker.CancellationPending Then
                    e.Cancel = True
                    Return
                End If
                Using stream = File.OpenRead(PackagePath)
                    Using hasher = SHA256.Create()
                        If BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "") <> info.Hash Then
                            Throw New InvalidDataException("La descarga no coincide con la huella SHA-256 publicada.")
                        End If
                    End Using
                End Using
                completed = True
            Finally
                ' Any failure, mismatch or cancel removes the file, so PackagePath exists only
                ' after verification. The temp folder itself stays.
                If Not completed AndAlso File.Exists(PackagePath) Then File.Delete(PackagePath)
            End Try
        End Sub

        Private Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles worker.ProgressChanged
            ' The first report switches the bar out of marquee.
            progress.Style = ProgressBarStyle.Continuous
            progress.Value = e.ProgressPercentage
        End Sub

        Private Sub Finished(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
            ' Maps the outcome to DialogResult. Closing then returns control to ShowDialog in
            ' Checked.
            If e.Error IsNot Nothing Then
                MessageBox.Show(Me, "No se pudo descargar la actualización: " + e.Error.Message, "Actualizar SynoNor", MessageBoxButtons.OK, MessageBoxIcon.Error)
                DialogResult = DialogResult.Cancel
            ElseIf e.Cancelled Then
                DialogResult = DialogResult.Cancel
            Else
                DialogResult = DialogResult.OK
            End If
            Close()
        End Sub
    End Class
End Class
