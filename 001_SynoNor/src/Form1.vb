Imports System.IO
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text
Imports System.Diagnostics
''' <summary>
''' Main menu form. On load it checks connectivity and duplicate instances, then builds the local
''' install tree from a downloaded ZIP and registers missing libraries. Module buttons download a
''' newer executable when one is available and then launch it. Only one download runs at a time,
''' through bWorker; the boolean flags below gate which actions may start.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Created in Form1_Shown with two callbacks: PuedeActualizarSynonor reports when the menu is
    ''' idle, and CerrarParaActualizar closes the app without a prompt.
    ''' </summary>
    Dim actualizador As ActualizacionSynonor
    Dim consultaIP As IpPublica
    ''' <summary>
    ''' Set True only in bWorker_RunWorkerCompleted, after the file was saved and any ZIP was
    ''' extracted. Callers read it after procesoDescarga returns to decide whether to go on.
    ''' </summary>
    Dim ultimaDescargaCorrecta As Boolean
    ''' <summary>
    ''' Set by descargaModulo, AgregarIP, FixOCX and CompruebaConn while they run. Every action
    ''' handler and PuedeActualizarSynonor refuse to start while it is True.
    ''' </summary>
    Dim operacionEnCurso As Boolean
    Dim reparandoLibrerias As Boolean
    Dim solicitudListaBlancaEnCurso As Boolean
    ''' <summary>
    ''' True until the Finally block of Form1_Load ends. Until then module clicks are ignored and
    ''' the three tool buttons stay disabled.
    ''' </summary>
    Dim inicializando As Boolean = True
    ''' <summary>
    ''' When True, Form1_Closing lets the form close without asking for confirmation. It is set
    ''' before a restart and before closing for an update.
    ''' </summary>
    Dim salirSinConfirmar As Boolean
    ''' <summary>
    ''' Makes the base-folder check in Form1_Load run only once per form instance.
    ''' </summary>
    Dim CarpetaBase As Boolean = False
    Dim esIncompleto As Boolean = False
    Dim conInternet As Boolean = True
    Private procesos() As Process
    ''' <summary>
    ''' Per-click module state, filled by the module button handlers before they call
    ''' descargaModulo. esModulo also steers where bWorker_DoWork saves a file.
    ''' </summary>
    Dim esModulo As Boolean
    Dim modulo As String
    Dim moduloExe As String
    Dim HVRmodulo As String
    Dim ConnData As String = "SynoNor.dat"
    Dim ConnFolder As String = "datausr"
    ''' <summary>
    ''' Fills lpBuffer with the WOW64 system directory and returns its length. It returns 0 when
    ''' there is no such directory, and then sysFolderPath keeps the System32 path.
    ''' </summary>
    Private Declare Function GetSystemWow64Directory _
        Lib "Kernel32.dll" Alias "GetSystemWow64DirectoryA" _
        (ByVal lpBuffer As String, ByVal uSize As Integer) As Integer
    Private Declare Function ShowWindow Lib "user32" (ByVal handle As IntPtr, ByVal nCmdShow As Integer) As Integer
    Dim Proceso As String
    Dim Marca As Boolean
    ''' <summary>
    ''' Counts minimizations so that only the first one shows the background balloon.
    ''' </summary>
    Dim btNroVeces As Integer = 1
    ''' <summary>
    ''' Cancel request flag. It is polled by the DescargasWeb callback, by procesoDescarga and by
    ''' the UnZip wait loop. IniciarDescarga clears it at the start of each download.
    ''' </summary>
    Public btnCancelClick As Boolean = False
    ''' <summary>
    ''' File name of the last successful download; IniciarDescarga clears it.
    ''' </summary>
    Dim Completo As String
    Dim dateLibrary As String
    Dim localDirectory As String = "hvrsys"
    Dim SystemDrive As String = Environment.GetEnvironmentVariable("SystemDrive")
    Dim winDirFolder As String = Environment.GetEnvironmentVariable("Windir")
    Dim sysFolderPath As String = Environment.GetEnvironmentVariable("Windir") & "\System32"
    Dim sysWOW As String = (Environment.GetEnvironmentVariable("Windir") & "\SysWOW64")
    ''' <summary>
    ''' Root of the local install. With SystemDrive C: it is C:\hvrsys, and the folders below are
    ''' built from it.
    ''' </summary>
    Public localInstall As String = SystemDrive & "\" & localDirectory

    Dim carpetaModulo As String = localInstall & "\Programa\"
    Dim respaldoModulo As String = (localInstall & "\versiones_anteriores\")
    ''' <summary>
    ''' Full local path of the connection file. ConnRemoto is the same relative path on the server,
    ''' which bWorker_DoWork maps back under localInstall because it ends in .dat.
    ''' </summary>
    Dim ConnLocal As String = localInstall & "\" & ConnFolder & "\" & ConnData
    Dim ConnRemoto As String = ConnFolder & "\" & ConnData
    Dim remoteInstall As String = "HVRbase\hvrsys.zip"
    Dim servlibreria As String = "Libreria"
    Dim loclibreria As String = localInstall & "\" & servlibreria
    Dim infDat As String = "infdllocx.dat"
    ''' <summary>
    ''' Marker file. Its existence makes Form1_Load skip the library check, and it is written after
    ''' the libraries are registered during setup or by FixOCX.
    ''' </summary>
    Dim installed As String = loclibreria & "\" & infDat
    Dim moduloRemoto As String
    ''' <summary>
    ''' Folders that must all exist under localInstall. If any is missing, Form1_Load downloads the
    ''' base ZIP, and UnZip rejects a ZIP that lacks any of them.
    ''' </summary>
    Private ReadOnly baseFolders As String() = {"datausr", "Formatos", "Imagenes", "mail", "Programa", "Salida", "Temp", "Util"}
    ''' <summary>
    ''' Libraries that the setup step checks in the system folder and that FixOCX re-registers.
    ''' </summary>
    Private ReadOnly listadllocx As String() = {"ADODCES.DLL", "ASYCFILT.DLL", "CMCTLES.DLL", "CMDLGES.DLL",
                                                "COMCAT.DLL", "COMCTL32.OCX", "COMDLG32.OCX", "FLXGDES.DLL",
                                                "MSADODC.OCX", "MSCC2ES.DLL", "MSCH2ES.DLL", "MSCHRT20.OCX",
                                                "MSCMCES.DLL", "MSCOMCT2.OCX", "MSCOMCTL.OCX", "MSFLXGRD.OCX",
                                                "MSHFGES.DLL", "MSHFLXGD.OCX", "MSMAPI32.OCX", "MSMASK32.OCX",
                                                "MSMPIES.DLL", "MSMSKES.DLL", "msstdfmt.dll", "msvbvm60.dll",
                                                "MSWINSCK.ocx", "OLEAUT32.DLL", "OLEPRO32.DLL", "STDFTES.DLL",
                                                "TABCTES.DLL", "tabctl32.ocx", "ubGrid.ocx", "urlmon.dll",
                                                "VB6ES.DLL", "VB6STKIT.DLL", "wininet.dll", "WINSKES.DLL"}
    ''' <summary>
    ''' Filled by Form1_Load with the libraries that are missing from the system folder or older
    ''' than the server copy.
    ''' </summary>
    Private ReadOnly listaDescargaLib As New List(Of String)
    Dim OutputFilePath As String 'define where to save file from the WebClient to. Class-level variable to use in Sub bWorker_RunWorkerCompleted
    ''' <summary>
    ''' Late-bound Shell.Application object used by UnZip to expand ZIP archives through the shell's
    ''' folder namespace.
    ''' </summary>
    Dim shObj = CreateObject("Shell.Application") 'winzip with shell
    Dim DirPath As String = Space(255)
    ''' <summary>
    ''' Runs as a field initializer, so DirPath is filled before Form1_Load reads Result.
    ''' </summary>
    Dim Result As Integer = GetSystemWow64Directory(DirPath, DirPath.Length) 'winzip

    ''' <summary>
    ''' Lays out the status bar, starts the public IP lookup and creates the updater. The update
    ''' check is skipped while Load is still initializing, because Load's Finally block runs Check
    ''' itself once actualizador exists.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        AjustarBarraInferior()
        consultaIP = New IpPublica(lblIPPublica)
        consultaIP.Iniciar()
        actualizador = New ActualizacionSynonor(Me, AddressOf PuedeActualizarSynonor, AddressOf CerrarParaActualizar)
        If Not inicializando Then actualizador.Check()
    End Sub

    ''' <summary>
    ''' Keeps lblVersion 10 px from the right edge and stretches lblIPPublica over the gap between
    ''' the two labels. Example: panel width 400 and version width 50 give Left 340. With
    ''' lblProtocolo.Right at 100 the IP label spans 104 to 336, so it is 232 wide. Math.Max keeps
    ''' the width at 0 when the labels overlap.
    ''' </summary>
    Private Sub AjustarBarraInferior()
        lblVersion.Left = Panel1.ClientSize.Width - lblVersion.Width - 10
        Dim inicio = lblProtocolo.Right + 4
        Dim fin = lblVersion.Left - 4
        lblIPPublica.SetBounds(inicio, 2, Math.Max(0, fin - inicio), 14)
    End Sub

    Private Sub LiberarConsultaIP(sender As Object, e As EventArgs) Handles Me.Disposed
        If consultaIP IsNot Nothing Then consultaIP.Dispose()
    End Sub

    ''' <summary>
    ''' Passed to the updater as its gate: updates are allowed only after initialization and while
    ''' no download or operation is running.
    ''' </summary>
    Private Function PuedeActualizarSynonor() As Boolean
        Return Not inicializando AndAlso Not bWorker.IsBusy AndAlso Not operacionEnCurso
    End Function

    ''' <summary>
    ''' Sets salirSinConfirmar first so that Form1_Closing does not ask the user before
    ''' Application.Exit.
    ''' </summary>
    Private Sub CerrarParaActualizar()
        salirSinConfirmar = True
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Resets the per-download state and starts bWorker with the server-relative path. The caller
    ''' must check that bWorker is not busy, because RunWorkerAsync throws otherwise. The caller
    ''' then calls procesoDescarga to wait for the download.
    ''' </summary>
    Private Sub IniciarDescarga(remotePath As String)
        ultimaDescargaCorrecta = False
        btnCancelClick = False
        Marca = False
        Completo = Nothing
        deshabilitaBtns()
        bWorker.RunWorkerAsync(remotePath)
    End Sub

    ''' <summary>
    ''' Picks the largest unit the value reaches and shows two decimals. Example: 1536 falls in the
    ''' 1024 to 1048575 range, 1536 / 1024 = 1.5, so it returns "1.50 KB".
    ''' </summary>
    Public Function FormatBytes(ByVal BytesCaller As ULong) As String
        'Campos necesarios para cálculo y resultado según SIZE (in bytes)
        '1 bytes = 0.0009765625 Kb
        '1 Kb (Kilobyte) = 1,024 bytes
        '1 MB (Megabyte) = 1,048,576 bytes
        '1 GB (Gigabyte) = 1,073,741,824 bytes
        '1 TB (Terabyte) = 1,099,511,627,776 bytes

        'Código FUNCTION ----------------------------
        Try
            Select Case BytesCaller
                Case Is >= 1099511627776
                    Return FormatNumber(BytesCaller / 1099511627776, 2) & " TB"
                Case 1073741824 To 1099511627775
                    Return FormatNumber(BytesCaller / 1073741824, 2) & " GB"
                Case 1048576 To 1073741823
                    Return FormatNumber(BytesCaller / 1048576, 2) & " MB"
                Case 1024 To 1048575
                    Return FormatNumber(BytesCaller / 1024, 2) & " KB"
                Case 0 To 1023
                    Return FormatNumber(BytesCaller, 2) & " bytes"
                Case Else
                    Return ""
            End Select

        Catch
            Return ""
        End Try
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Setup sequence: TLS 1.2, connectivity probe, duplicate-instance restart, window
        ' placement, the base ZIP when folders are missing, then library download and registration
        ' when the marker file is absent. Each Exit Sub inside this Try still runs the Finally
        ' block, which ends initialization and runs the update check.
        Try
            'Carga de forma estándar a la derecha y abajo de la pantalla
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            If Not IsConnectionAvailable() Then
                conInternet = False
                MsgBox("No hay conexión a internet, el sistema no funcionará correctamente y es posible que se tarde en abrir o que se cierre", MsgBoxStyle.Critical, "Problemas de Conexión")
            End If
            'Carga versión de SynoNor en el menú
            lblVersion.Text = "v" + Application.ProductVersion
            AjustarBarraInferior()
            'Proceso a matar si existe instancia abierta
            Proceso = "synonor"
            ' A count above 1 means another synonor process runs besides this one. KillAppWindow
            ' ends all the others and the app restarts; salirSinConfirmar suppresses the close
            ' prompt.
            If CheckIfRunning(Proceso, 1) Then
                salirSinConfirmar = True
                MsgBox("De detectó otro proceso de SynoNor en ejecución" + vbCrLf + "El menú se reiniciará", vbOKOnly, "Aviso de SynoNor")
                KillAppWindow(Proceso)
                Application.Restart()
                Exit Sub
            End If

            'Posición donde desplegar menú
            Dim res = My.Computer.Screen.WorkingArea
            ' Places the window in the bottom-right corner of the screen's working area. Show
            ' makes it visible while the setup downloads run.
            Me.Location = New Point(res.Width - Me.Width, res.Height - Me.Height)
            Me.Text = "SynoNor"
            Me.Show()
            CheckForIllegalCrossThreadCalls = False
            ' A nonzero Result means the WOW64 directory exists, so libraries go to that folder.
            ' Null characters and padding are stripped from the fixed-size buffer first.
            If Result <> 0 Then
                sysFolderPath = Replace$(DirPath.ToString, Chr(0), "")  'winzip
                sysFolderPath = Trim(sysFolderPath)
            End If
            If Not CarpetaBase Then
                esIncompleto = False
                For Each folder In baseFolders
                    Dim fullFolderName = Path.Combine(localInstall, folder)
                    If Not Directory.Exists(fullFolderName) Then
                        esIncompleto = True
                    End If
                Next
                ' A single missing base folder triggers the full base ZIP download.
                ' bWorker_RunWorkerCompleted extracts the ZIP over localInstall and then deletes
                ' nothing.
                If esIncompleto Then
                    Me.Text = "Configuración base..."
                    Directory.CreateDirectory(localInstall)
                    IniciarDescarga(remoteInstall)
                    procesoDescarga()
                    If Not ultimaDescargaCorrecta Then Exit Sub
                End If
                CarpetaBase = True
                Try

                    ' Normally idle already, since procesoDescarga waited for the download; this
                    ' loop pumps messages until bWorker finishes.
                    While bWorker.IsBusy

                        Application.DoEvents()

                    End While

                Catch ex As Exception

                    MessageBox.Show(ex.Message)

                End Try

                If Not btnCancelClick Then
                    ' The ZIP is removed only after the worker finishes, because extraction
                    ' happens in the completion handler.
                    If File.Exists(localInstall & "\hvrsys.zip") Then
                        My.Computer.FileSystem.DeleteFile(localInstall & "\hvrsys.zip")
                    End If
                    If Not File.Exists(installed) Then
                        Me.Text = "Comprobando Librerías..."
                        Directory.CreateDirectory(loclibreria)
                        For Each filedll In listadllocx
                            ' Queues a library when it is missing from the system folder, or when
                            ' the server copy is newer than the local one. Because Or does not
                            ' short-circuit, the server date is queried even for missing files.
                            If Not File.Exists(sysFolderPath & "\" & filedll) Or compFechaModif(sysFolderPath & "\" & filedll, "Libreria\" & filedll) Then
                                listaDescargaLib.Add(filedll)
                            End If
                        Next
                        ' Batch header: if the admin check fails, it writes a helper script that
                        ' relaunches the batch elevated, then exits. The regsvr32 lines appended
                        ' below run only in the elevated run.
                        Dim batch As New StringBuilder
                        batch.AppendLine("@echo off")
                        batch.AppendLine("")
                        batch.AppendLine(":: BatchGotAdmin")
                        batch.AppendLine(":-------------------------------------")
                        batch.AppendLine("REM  --> Check for permissions")
                        batch.AppendLine(">nul 2>&1 ""%SYSTEMROOT%\system32\cacls.exe"" ""%SYSTEMROOT%\system32\config\system""")
                        batch.AppendLine("")
                        batch.AppendLine("REM --> If error flag set, we do not have admin.")
                        batch.AppendLine("if '%errorlevel%' NEQ '0' (")
                        batch.AppendLine("    echo Requesting administrative privileges...")
                        batch.AppendLine("    goto UACPrompt")
                        batch.AppendLine(") else ( goto gotAdmin )")
                        batch.AppendLine("")
                        batch.AppendLine(":UACPrompt")
                        batch.AppendLine("    echo Set UAC = CreateObject^(""Shell.Application""^) > ""%temp%\getadmin.vbs""")
                        batch.AppendLine("    echo UAC.ShellExecute ""%~s0"", """", """", ""runas"", 1 >> ""%temp%\getadmin.vbs""")
                        batch.AppendLine("")
                        batch.AppendLine("    ""%temp%\getadmin.vbs""")
                        batch.AppendLine("    exit /B")
                        batch.AppendLine("")
                        batch.AppendLine(":gotAdmin")
                        batch.AppendLine("    if exist ""%temp%\getadmin.vbs"" ( del ""%temp%\getadmin.vbs"" )")
                        batch.AppendLine("    pushd ""%CD%""")
                        batch.AppendLine("    CD /D ""%~dp0""")
                        batch.AppendLine(":--------------------------------------")
                        batch.AppendLine("")
                        batch.AppendLine("echo Registrando Librerías (por favor espere mientras termina este proceso)")
                        batch.AppendLine("")

                        ' Downloads each queued library into loclibreria. A failed download aborts
                        ' setup before the batch is written, and the marker file is left missing
                        ' so the next start retries.
                        For Each nomDll In listaDescargaLib
                            IniciarDescarga(servlibreria & "\" & nomDll)
                            Me.Text = "Instalando Librerías..."
                            procesoDescarga()
                            If Not ultimaDescargaCorrecta Then Exit Sub
                            batch.AppendLine("""" & sysFolderPath & "\regsvr32.exe"" /s """ & loclibreria & "\" & nomDll & """")
                        Next
                        ' Written in code page 1252 so non-ASCII characters in paths match what
                        ' cmd.exe expects.
                        File.WriteAllText(loclibreria & "\registraLibs.bat", batch.ToString(), System.Text.Encoding.GetEncoding(1252))
                        Try
                            Me.Text = "Registrando Librerías..."
                            Dim batchLibs As New Process
                            batchLibs.StartInfo.FileName = loclibreria & "\registraLibs.bat"
                            batchLibs.StartInfo.RedirectStandardOutput = True
                            batchLibs.StartInfo.UseShellExecute = False
                            batchLibs.Start()
                            ' Blocks until the batch ends. The non-elevated first run ends as soon
                            ' as it has launched the elevated copy, so this wait does not cover
                            ' the registration itself.
                            batchLibs.WaitForExit()
                        Catch ex As System.Exception
                            Console.WriteLine(ex.ToString())
                        End Try
                        habilitaBtns()
                        ' Creates the empty marker file so later starts skip the library check.
                        Using Archivo As FileStream = File.Create(installed)
                        End Using
                    End If
                End If


            End If
            Me.Text = "SynoNor"
        Finally
            ' Runs on every exit path, including early Exit Sub and the restart branch; the checks
            ' guard against a form that was already disposed.
            inicializando = False
            If Not Me.IsDisposed Then habilitaBtns()
            If actualizador IsNot Nothing AndAlso Not Me.IsDisposed Then actualizador.Check()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The output folder depends on the extension and on esModulo: .zip
    ''' goes to the install root, and .dat keeps its relative path under the root. A module goes to
    ''' Programa and gets a timestamped backup path under versiones_anteriores. Anything else goes
    ''' to Libreria. Example: "HVRstock\HVRstock.exe" with esModulo True is saved to
    ''' localInstall\Programa\HVRstock.exe.
    ''' </summary>
    Public Sub bWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bWorker.DoWork
        Dim remotePath = CStr(e.Argument)
        ' Backslashes are turned into slashes before taking the name, so both separator styles in
        ' the remote path yield the last segment.
        Dim fileName = Path.GetFileName(remotePath.Replace("\"c, "/"c))
        Dim extension = Path.GetExtension(fileName).ToLowerInvariant()
        Dim backupPath As String = Nothing
        If extension = ".zip" Then
            OutputFilePath = Path.Combine(localInstall, fileName)
        ElseIf extension = ".dat" Then
            OutputFilePath = Path.Combine(localInstall, remotePath.Replace("/"c, "\"c))
        ElseIf esModulo Then
            OutputFilePath = Path.Combine(carpetaModulo, fileName)
            backupPath = Path.Combine(respaldoModulo, fileName & "_" & Date.Now.ToString("yyyyMMdd_HHmmss_fff") & ".bak")
        Else
            OutputFilePath = Path.Combine(loclibreria, fileName)
        End If

        ' The cancel callback combines the worker's own flag and the UI cancel flag. Progress
        ' percentages are relayed through ReportProgress so the UI thread updates the bar.
        If Not DescargasWeb.Descargar(remotePath, OutputFilePath, backupPath,
                                      Function() bWorker.CancellationPending OrElse btnCancelClick,
                                      Sub(percent) bWorker.ReportProgress(percent)) Then
            ' A False result is reported as a cancellation, so RunWorkerCompleted shows "Descarga
            ' cancelada" rather than an error.
            e.Cancel = True
            Exit Sub
        End If

        e.Result = OutputFilePath
    End Sub

    Public Sub bWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bWorker.ProgressChanged
        ProgresoDescarga.pBar.Value = e.ProgressPercentage
        ProgresoDescarga.lblPercent.Text = e.ProgressPercentage.ToString() + "%"
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, usually while procesoDescarga pumps messages. The success flag is set
    ''' only after descargado, which extracts any ZIP, returns without error. Download and
    ''' extraction errors are shown to the user and leave the flag False.
    ''' </summary>
    Public Sub bWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bWorker.RunWorkerCompleted
        ultimaDescargaCorrecta = False
        If e.Cancelled Then
            Me.Text = "Descarga cancelada"
        ElseIf e.Error IsNot Nothing Then
            MessageBox.Show("No se pudo descargar el archivo: " & e.Error.Message & vbCrLf & "Se conserva la versión instalada.",
                            "Descarga fallida", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Try
                OutputFilePath = CStr(e.Result)
                descargado(OutputFilePath)
                Completo = Path.GetFileName(OutputFilePath)
                ultimaDescargaCorrecta = True
            Catch ex As Exception
                MessageBox.Show("No se pudo completar la instalación: " & ex.Message,
                                "Instalación fallida", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        ProgresoDescarga.Hide()
        habilitaBtns()
    End Sub

    ''' <summary>
    ''' Waits for the download started by IniciarDescarga while keeping the UI responsive, and shows
    ''' the progress window. It does nothing if the worker is not busy, so it must be called right
    ''' after IniciarDescarga. The 10 ms sleep keeps the loop from spinning a full core.
    ''' </summary>
    Private Sub procesoDescarga()

        If bWorker.IsBusy = True Then
            ProgresoDescarga.pBar.Value = 0
            ProgresoDescarga.lblPercent.Text = "0%"
            ProgresoDescarga.Show(Me)
            deshabilitaBtns()
            While bWorker.IsBusy = True
                Application.DoEvents()
                If btnCancelClick = True Then
                    bWorker.CancelAsync()
                End If
                System.Threading.Thread.Sleep(10)
            End While
            ProgresoDescarga.Hide()
            habilitaBtns()
        End If
    End Sub

    ''' <summary>
    ''' Only .zip downloads need post-processing; other files are already in place once DoWork
    ''' returns.
    ''' </summary>
    Private Sub descargado(fileName As String)
        If Path.GetExtension(fileName) = ".zip" Then
            UnZip(localInstall, fileName)
            Marca = True
        End If
    End Sub

    ''' <summary>
    ''' Extracts through the shell, which copies in the background. The method first takes an
    ''' inventory of the expected folders and file sizes, starts the copy, then polls until
    ''' everything exists with the right size. It throws when the user cancels, after two minutes,
    ''' or when a base folder is missing.
    ''' </summary>
    Private Sub UnZip(ByVal salida As String, ByVal zipFile As String) 'For winzip2Vb6
        Dim destination As Object = shObj.NameSpace(salida)
        Dim target As Object = shObj.NameSpace(zipFile)
        If destination Is Nothing OrElse target Is Nothing Then
            Throw New IO.InvalidDataException("No se pudo abrir el ZIP o su carpeta de destino.")
        End If
        Dim expectedFiles As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        Dim expectedFolders As New List(Of String)
        InventarioZip(target.Items(), salida, expectedFiles, expectedFolders)
        If expectedFiles.Count = 0 AndAlso expectedFolders.Count = 0 Then
            Throw New IO.InvalidDataException("El ZIP está vacío.")
        End If
        ' The summed option flags suppress the shell's progress, confirmation and error dialogs
        ' and answer yes to overwrites.
        destination.CopyHere(target.Items(), 4 + 16 + 512 + 1024)
        ' Despite its name, inicio holds the deadline: two minutes from now.
        Dim inicio = DateTime.UtcNow.AddMinutes(2)
        While True
            Dim disponible = True
            For Each carpeta In expectedFolders
                If Not Directory.Exists(carpeta) Then disponible = False
            Next
            For Each archivo In expectedFiles
                Dim local = New FileInfo(archivo.Key)
                ' A file counts as done only when its length equals the size listed in the ZIP, so
                ' a file that is still being written keeps the loop waiting.
                If Not File.Exists(archivo.Key) OrElse local.Length <> archivo.Value Then disponible = False
            Next
            If disponible Then Exit While
            If btnCancelClick Then
                Throw New OperationCanceledException("Se canceló la configuración base.")
            End If
            If DateTime.UtcNow > inicio Then
                Throw New IO.IOException("La descompresión del ZIP no terminó. Vuelva a abrir SynoNor para reintentar.")
            End If
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        For Each carpeta In baseFolders
            If Not Directory.Exists(Path.Combine(salida, carpeta)) Then
                Throw New IO.InvalidDataException("El ZIP no contiene la carpeta base " & carpeta & ".")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the ZIP tree recursively and records the full target path of every folder and file. It
    ''' throws on an entry without a name, on a target that resolves outside localInstall, and on a
    ''' duplicate file path. raiz ends with a separator, so a sibling folder whose name starts with
    ''' "hvrsys" does not pass the prefix test.
    ''' </summary>
    Private Sub InventarioZip(items As Object, destination As String, expected As Dictionary(Of String, Long), folders As List(Of String))
        Dim raiz = Path.GetFullPath(localInstall).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        For Each elemento In items
            Dim nombre = Path.GetFileName(CStr(elemento.Path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            If String.IsNullOrEmpty(nombre) Then
                Throw New IO.InvalidDataException("El ZIP contiene un archivo sin nombre válido.")
            End If
            Dim destino = Path.GetFullPath(Path.Combine(destination, nombre))
            If Not destino.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.InvalidDataException("El ZIP contiene una ruta fuera de la instalación.")
            End If
            If CBool(elemento.IsFolder) Then
                folders.Add(destino)
                InventarioZip(elemento.GetFolder.Items(), destino, expected, folders)
            Else
                If expected.ContainsKey(destino) Then
                    Throw New IO.InvalidDataException("El ZIP contiene un archivo repetido: " & destino)
                End If
                expected.Add(destino, CType(elemento.Size, Long))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Date.MinValue when the server cannot be queried. Callers treat that value as
    ''' "unknown" and do not download.
    ''' </summary>
    Private Function fechaModifWeb(remotePath As String) As DateTime
        Dim info = DescargasWeb.Consultar(remotePath)
        Return If(info Is Nothing, Date.MinValue, info.ModifiedUtc)
    End Function

    ''' <summary>
    ''' Queries moduloRemoto, so the module fields must be set first. It returns -1 when the size is
    ''' unknown.
    ''' </summary>
    Private Function filesizeWeb() As Long
        Dim info = DescargasWeb.Consultar(moduloRemoto)
        Return If(info Is Nothing, -1, info.Size)
    End Function

    ''' <summary>
    ''' True only when the server date is known and later than the local file's last write time.
    ''' </summary>
    Private Function compFechaModif(pathFileLocal As String, remotePath As String) As Boolean

        Dim remoteDate = fechaModifWeb(remotePath)
        If remoteDate = Date.MinValue Then Return False
        Return File.GetLastWriteTimeUtc(pathFileLocal) < remoteDate
    End Function
    ''' <summary>
    ''' True when the local file exists and either the server size is unknown or both sizes match.
    ''' </summary>
    Private Function compSizeFile(pathFileLocal As String) As Boolean
        If Not File.Exists(pathFileLocal) Then Return False
        Dim remoteSize = filesizeWeb()
        Return remoteSize < 0 OrElse New FileInfo(pathFileLocal).Length = remoteSize
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        btnCancelClick = True
        bWorker.CancelAsync()
    End Sub

    ''' <summary>
    ''' True when more than numero processes have that name. Pass 1 to detect another instance of
    ''' this app, or 0 to detect any running copy.
    ''' </summary>
    Private Function CheckIfRunning(ByVal proceso As String, ByVal numero As Integer) As Boolean
        procesos = Process.GetProcessesByName(proceso)
        If procesos.Length > numero Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ShowAppWindow(ByVal proceso As String)

        Try
            Dim localByName As Process() = Process.GetProcessesByName(proceso)
            For Each proc In localByName
                ShowWindow(proc.MainWindowHandle, 1)
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Kills every process with the name except this one and waits for each to exit. Errors such as
    ''' access denied are swallowed.
    ''' </summary>
    Public Sub KillAppWindow(ByVal proceso As String)

        Try
            Dim localByName As Process() = Process.GetProcessesByName(proceso)
            For Each proc In localByName
                If proc.Id <> Process.GetCurrentProcess().Id Then proc.Kill() : proc.WaitForExit()
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Closing is refused during library repair. Otherwise the user is asked unless
    ''' salirSinConfirmar is set. Yes cancels any running download; No cancels the close.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If reparandoLibrerias Then
            e.Cancel = True
            MessageBox.Show("Espere a que termine la reparación de librerías antes de cerrar SynoNor.", "Reparar OCX")
            Return
        End If
        If Not salirSinConfirmar AndAlso MsgBox("¿Está seguro que desea salir?", MsgBoxStyle.YesNo, "Salir de SynoNor") = vbYes Then
            bWorker.CancelAsync()
            btnCancelClick = True
        ElseIf Not salirSinConfirmar Then
            e.Cancel = True
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
#Region "Módulos"
    ''' <summary>
    ''' Opens the selected module, first updating it when needed. When the server is unreachable it
    ''' opens the installed copy, if there is one. An update is needed when the module is missing,
    ''' older than the server copy, or a different size. A running copy blocks the update, and the
    ''' user may decline it. Exit Sub paths still reach Finally, which clears the busy state.
    ''' </summary>
    Private Sub descargaModulo()
        If operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        operacionEnCurso = True
        deshabilitaBtns()
        Try
            Dim moduloInstalado = File.Exists(HVRmodulo)
            Dim moduloWeb = DescargasWeb.Consultar(moduloRemoto)
            If moduloWeb Is Nothing Then
                If moduloInstalado Then
                    abreModulo(HVRmodulo)
                Else
                    MessageBox.Show("El módulo no está instalado y no se pudo descargar desde " &
                                    DescargasWeb.Direccion(moduloRemoto).AbsoluteUri,
                                    "Módulo no disponible", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            End If

            Dim requiereDescarga = Not moduloInstalado
            If moduloInstalado Then
                ' Each test is skipped when the server did not report that value, so unknown
                ' metadata alone never forces a download.
                requiereDescarga = (moduloWeb.ModifiedUtc <> Date.MinValue AndAlso
                    File.GetLastWriteTimeUtc(HVRmodulo) < moduloWeb.ModifiedUtc) OrElse
                    (moduloWeb.Size >= 0 AndAlso New FileInfo(HVRmodulo).Length <> moduloWeb.Size)
            End If
            ' Passing 0 means any running copy of the executable blocks the replacement.
            If requiereDescarga AndAlso CheckIfRunning(Path.GetFileNameWithoutExtension(moduloExe), 0) Then
                MessageBox.Show("El módulo " & modulo & " debe actualizarse, pero está en uso. Es necesario cerrarlo.",
                                "Actualización pendiente", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If moduloInstalado Then
                If requiereDescarga AndAlso MessageBox.Show("Se encuentra disponible una actualización del módulo " & modulo & ". ¿Desea descargarla?",
                                                             "Actualización disponible", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    abreModulo(HVRmodulo)
                    Exit Sub
                End If
            End If
            If requiereDescarga Then
                Me.Text = "Descargando " & modulo
                IniciarDescarga(moduloRemoto)
                procesoDescarga()
                If Not ultimaDescargaCorrecta Then Exit Sub
            End If
            abreModulo(HVRmodulo)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Abrir módulo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            operacionEnCurso = False
            Me.Text = "SynoNor"
            habilitaBtns()
        End Try
    End Sub

    ''' <summary>
    ''' The parameter hides the field of the same name. The executable starts directly, without the
    ''' shell, and the menu does not wait for it.
    ''' </summary>
    Private Sub abreModulo(HVRmodulo)
        Try
            NotifyIcon1.ShowBalloonTip(300, "SynoNor", "Abriendo " & modulo, ToolTipIcon.Info)
            Dim open As New Process
            open.StartInfo.FileName = HVRmodulo
            open.StartInfo.UseShellExecute = False
            open.StartInfo.RedirectStandardOutput = True
            open.Start()
            habilitaBtns()
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir el módulo " & modulo & ": " & ex.Message, "Abrir módulo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Each module handler sets the module fields and then calls descargaModulo. CompruebaConn runs
    ''' first and sets esModulo to False, so esModulo must be set to True after it and before the
    ''' download.
    ''' </summary>
    Private Sub btnContab_Click(sender As Object, e As EventArgs) Handles btnContab.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        CompruebaConn()
        esModulo = True
        modulo = "HVRcontab"
        moduloExe = modulo & ".exe"
        HVRmodulo = localInstall & "\Programa\" & moduloExe
        moduloRemoto = modulo & "\" & moduloExe

        descargaModulo()
    End Sub

    Private Sub btnSueldos_Click(sender As Object, e As EventArgs) Handles btnSueldos.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        CompruebaConn()
        esModulo = True
        modulo = "HVRsueldos"
        moduloExe = modulo & ".exe"
        HVRmodulo = localInstall & "\Programa\" & moduloExe
        moduloRemoto = modulo & "\" & moduloExe

        descargaModulo()
    End Sub

    Private Sub btnVentas_Click(sender As Object, e As EventArgs) Handles btnVentas.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        CompruebaConn()
        esModulo = True
        modulo = "HVRventas"
        ' This module's executable and server folder differ from its module name, unlike the other
        ' handlers.
        moduloExe = "HVRpos.exe"
        HVRmodulo = localInstall & "\Programa\" & moduloExe
        moduloRemoto = "EVDELIAVentas\" & moduloExe

        descargaModulo()
    End Sub

    Private Sub btnStock_Click(sender As Object, e As EventArgs) Handles btnStock.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        CompruebaConn()
        esModulo = True
        modulo = "HVRstock"
        moduloExe = modulo & ".exe"
        HVRmodulo = localInstall & "\Programa\" & moduloExe
        moduloRemoto = modulo & "\" & moduloExe

        descargaModulo()
    End Sub

    Private Sub btnDocs_Click(sender As Object, e As EventArgs) Handles btnDocs.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        CompruebaConn()
        esModulo = True
        modulo = "HVRdocumentos"
        moduloExe = modulo & ".exe"
        HVRmodulo = localInstall & "\Programa\" & moduloExe
        moduloRemoto = modulo & "\" & moduloExe

        descargaModulo()
    End Sub

    Private Sub btnAba_Click(sender As Object, e As EventArgs) Handles btnAba.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        CompruebaConn()
        esModulo = True
        modulo = "HVRaba"
        moduloExe = modulo & ".exe"
        HVRmodulo = localInstall & "\Programa\" & moduloExe
        moduloRemoto = modulo & "\" & moduloExe

        descargaModulo()
    End Sub

    ''' <summary>
    ''' Errors are swallowed so the method can be called while controls are being disposed.
    ''' </summary>
    Sub deshabilitaBtns()
        Try
            btnContab.Enabled = False
            btnSueldos.Enabled = False
            btnVentas.Enabled = False
            btnAba.Enabled = False
            btnStock.Enabled = False
            btnDocs.Enabled = False
            FixOCX.Enabled = False
            AnyDesk.Enabled = False
            AgregarIP.Enabled = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Module buttons are always re-enabled, even mid-operation, because their handlers check the
    ''' busy flags themselves. The three tool buttons stay disabled while initializing or while an
    ''' operation runs.
    ''' </summary>
    Sub habilitaBtns()
        Try
            btnContab.Enabled = True
            btnSueldos.Enabled = True
            btnVentas.Enabled = True
            btnAba.Enabled = True
            btnStock.Enabled = True
            btnDocs.Enabled = True
            FixOCX.Enabled = Not inicializando AndAlso Not operacionEnCurso
            AnyDesk.Enabled = Not inicializando AndAlso Not operacionEnCurso
            AgregarIP.Enabled = Not inicializando AndAlso Not operacionEnCurso
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Connectivity is judged by whether the metadata query for the base ZIP succeeds.
    ''' </summary>
    Function IsConnectionAvailable() As Boolean
        Return DescargasWeb.Consultar(remoteInstall) IsNot Nothing
    End Function

    ''' <summary>
    ''' Hides the window to the tray area. The balloon appears only when contador is 1, which is the
    ''' first minimize.
    ''' </summary>
    Private Sub Minimizar(ByVal contador As Integer)
        Me.WindowState = FormWindowState.Minimized
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
            NotifyIcon1.Visible = True
            If contador = 1 Then
                NotifyIcon1.ShowBalloonTip(300, "Información", "La aplicación se está ejecutando en segundo plano", ToolTipIcon.Info)
            End If
        End If
    End Sub
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Minimizar(btNroVeces)
            btNroVeces += 1
        End If
    End Sub
    Private Sub MostrarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MostrarToolStripMenuItem.Click
        Me.Show()
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub OcultarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OcultarToolStripMenuItem.Click
        Me.WindowState = FormWindowState.Minimized
        Me.Hide()
    End Sub

    ''' <summary>
    ''' End stops the process at once and Form1_Closing is not raised, so this handler repeats the
    ''' guards for the whitelist dialog and the library repair.
    ''' </summary>
    Private Sub SalirToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SalirToolStripMenuItem.Click
        If solicitudListaBlancaEnCurso Then
            MessageBox.Show("Termine o cierre la ventana de lista blanca antes de salir de SynoNor.", "Lista blanca")
            Exit Sub
        End If
        If reparandoLibrerias Then
            MessageBox.Show("Espere a que termine la reparación de librerías antes de cerrar SynoNor.", "Reparar OCX")
            Exit Sub
        End If
        NotifyIcon1.Visible = False
        End
    End Sub

    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon1.DoubleClick
        If Not Visible Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    Private Sub HVRcontabToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HVRcontabToolStripMenuItem.Click
        Call btnContab_Click(sender, New System.EventArgs())
    End Sub

    Private Sub HVRsueldosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HVRsueldosToolStripMenuItem.Click
        Call btnSueldos_Click(sender, New System.EventArgs())
    End Sub

    Private Sub HVRventasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HVRventasToolStripMenuItem.Click
        Call btnVentas_Click(sender, New System.EventArgs())
    End Sub

    Private Sub HVRabaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HVRabaToolStripMenuItem.Click
        Call btnAba_Click(sender, New System.EventArgs())
    End Sub

    Private Sub HVRstockToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HVRstockToolStripMenuItem.Click
        Call btnStock_Click(sender, New System.EventArgs())
    End Sub

    Private Sub HVRdocsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HVRdocsToolStripMenuItem.Click
        Call btnDocs_Click(sender, New System.EventArgs())
    End Sub

    Private Sub NotifyIcon1_Click(sender As Object, e As EventArgs) Handles NotifyIcon1.Click
        If Not Visible Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    ''' <summary>
    ''' Opens the whitelist dialog modally with the current public IP. ActualizarIPMenu is passed as
    ''' the callback that updates the status bar. Both flags are cleared in Finally even when the
    ''' dialog throws.
    ''' </summary>
    Private Sub AgregarIP_Click(sender As Object, e As EventArgs) Handles AgregarIP.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        operacionEnCurso = True
        solicitudListaBlancaEnCurso = True
        deshabilitaBtns()
        Try
            Dim ipActual As String = Nothing
            If consultaIP IsNot Nothing Then ipActual = consultaIP.DireccionActual
            Using dialogo = New ListaBlancaDialog(ipActual, New ListaBlancaServicio(), AddressOf ActualizarIPMenu)
                dialogo.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Agregar IP a lista blanca", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            solicitudListaBlancaEnCurso = False
            operacionEnCurso = False
            habilitaBtns()
        End Try
    End Sub

    ''' <summary>
    ''' Ignored once the form is being torn down. The IP helper is created if Form1_Shown has not
    ''' created it yet.
    ''' </summary>
    Private Sub ActualizarIPMenu(ip As String)
        If IsDisposed OrElse Disposing Then Exit Sub
        If consultaIP Is Nothing Then consultaIP = New IpPublica(lblIPPublica)
        consultaIP.ActualizarDireccion(ip)
    End Sub

    ''' <summary>
    ''' Looks up the support tool's path; when it is not found, the user may open the download
    ''' address in the browser. Both launches use the shell, and the tool starts with its own folder
    ''' as working directory.
    ''' </summary>
    Private Sub AnyDesk_Click(sender As Object, e As EventArgs) Handles AnyDesk.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        Try
            Dim rutaAnyDesk = SoporteSynonor.BuscarAnyDesk()
            If rutaAnyDesk Is Nothing Then
                If MessageBox.Show("No se ha encontrado AnyDesk. ¿Desea abrir el navegador para descargar TorveBex-AnyDesk.exe?",
                                  "Descargar AnyDesk", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Process.Start(New ProcessStartInfo(SoporteSynonor.AnyDeskUrl) With {.UseShellExecute = True})
                End If
                Exit Sub
            End If
            Process.Start(New ProcessStartInfo(rutaAnyDesk) With {.UseShellExecute = True,
                                                                  .WorkingDirectory = Path.GetDirectoryName(rutaAnyDesk)})
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir AnyDesk: " & ex.Message, "AnyDesk", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Re-registers the libraries with elevation. All modules must be closed first. A library is
    ''' downloaded only when neither a local nor a system copy exists. An .ocx with no registration
    ''' entry aborts the repair; other libraries without one are skipped. Exit Sub after a failed
    ''' download still runs Finally.
    ''' </summary>
    Private Sub FixOCX_Click(sender As Object, e As EventArgs) Handles FixOCX.Click
        If inicializando OrElse operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        Dim continuar = MessageBox.Show("Este botón repara el registro de las librerías de SynoNor." & vbCrLf &
                                        "Cierre todos los módulos y las otras sesiones antes de continuar." & vbCrLf &
                                        "Windows solicitará permisos de administrador. ¿Desea continuar?",
                                        "Reparar OCX", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If continuar <> DialogResult.Yes Then Exit Sub
        operacionEnCurso = True
        reparandoLibrerias = True
        deshabilitaBtns()
        btnClose.Enabled = False
        Try
            ' "HVRpos" is the executable name used by the sales module.
            For Each nombreModulo In {"HVRcontab", "HVRsueldos", "HVRpos", "HVRstock", "HVRdocumentos", "HVRaba"}
                If CheckIfRunning(nombreModulo, 0) Then Throw New IO.IOException("Cierre el módulo " & nombreModulo & " antes de reparar las librerías.")
            Next
            Directory.CreateDirectory(loclibreria)
            Dim registrados As New List(Of String)
            ' Library downloads must not be treated as modules, or DoWork would save them to
            ' Programa.
            esModulo = False
            For Each libreria In listadllocx
                Dim rutaLocal = Path.Combine(loclibreria, libreria)
                Dim rutaSys = Path.Combine(sysFolderPath, libreria)
                If Not File.Exists(rutaLocal) AndAlso Not File.Exists(rutaSys) Then
                    Me.Text = "Descargando " & libreria
                    IniciarDescarga(servlibreria & "\" & libreria)
                    procesoDescarga()
                    If Not ultimaDescargaCorrecta Then Exit Sub
                End If
                ' The local copy in Libreria wins over the system copy when both exist.
                Dim archivo = If(File.Exists(rutaLocal), rutaLocal, rutaSys)
                Dim tieneRegistro = SoporteSynonor.TieneRegistroCOM(archivo)
                If Path.GetExtension(libreria).Equals(".ocx", StringComparison.OrdinalIgnoreCase) AndAlso Not tieneRegistro Then
                    Throw New IO.InvalidDataException("El OCX no tiene una función de registro válida: " & libreria)
                End If
                If tieneRegistro Then registrados.Add(archivo)
            Next
            Dim batchPath = Path.Combine(loclibreria, "repararOCX.bat")
            Dim logPath = Path.Combine(loclibreria, "repararOCX.log")
            File.WriteAllText(batchPath, SoporteSynonor.CrearRegistro(Path.Combine(sysFolderPath, "regsvr32.exe"), registrados.ToArray(), logPath), Encoding.GetEncoding(1252))
            Me.Text = "Reparando librerías..."
            Dim info As New ProcessStartInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "cmd.exe"))
            info.Arguments = "/d /c """ & batchPath & """"
            info.UseShellExecute = True
            ' The runas verb shows the elevation prompt and needs UseShellExecute.
            info.Verb = "runas"
            info.WindowStyle = ProcessWindowStyle.Hidden
            info.WorkingDirectory = loclibreria
            Using reparador = Process.Start(info)
                ' Polls every 100 ms and pumps messages so the form keeps repainting while the
                ' elevated batch runs.
                While Not reparador.WaitForExit(100)
                    Application.DoEvents()
                End While
                ' A nonzero exit code from the batch is reported as a failed registration and
                ' points to the log file.
                If reparador.ExitCode <> 0 Then
                    Throw New IO.IOException("Una o más librerías no se registraron. Revise el informe: " & logPath)
                End If
            End Using
            Using archivo = File.Create(installed) : End Using
            MessageBox.Show("Las librerías se repararon correctamente.", "Reparar OCX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Win32Exception
            ' 1223 is the Win32 code for a cancelled operation, which Process.Start raises when
            ' the user declines the elevation prompt.
            MessageBox.Show(If(ex.NativeErrorCode = 1223, "Se canceló la solicitud de permisos de administrador. No se completó la reparación.", ex.Message),
                            "Reparar OCX", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se completó la reparación: " & ex.Message, "Reparar OCX", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            reparandoLibrerias = False
            operacionEnCurso = False
            btnClose.Enabled = True
            Me.Text = "SynoNor"
            habilitaBtns()
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the connection file when it is missing locally or older than the server copy. It
    ''' does nothing when the server cannot be queried or an operation is running. The download
    ''' result is not checked, so a failure here does not stop the module handlers from continuing.
    ''' </summary>
    Private Sub CompruebaConn()
        'Comprobación oara actualizar Archivo de conexión
        If operacionEnCurso OrElse bWorker.IsBusy Then Exit Sub
        operacionEnCurso = True
        Try
            Dim remota = DescargasWeb.Consultar(ConnRemoto)
            If remota Is Nothing Then Exit Sub
            If Not File.Exists(ConnLocal) OrElse
                (remota.ModifiedUtc <> Date.MinValue AndAlso File.GetLastWriteTimeUtc(ConnLocal) < remota.ModifiedUtc) Then
                esModulo = False
                IniciarDescarga(ConnRemoto)
                procesoDescarga()
            End If
        Finally
            operacionEnCurso = False
            habilitaBtns()
        End Try
    End Sub

End Class
