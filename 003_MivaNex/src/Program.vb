Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography

Module Program
    ''' <summary>
    ''' Time to wait for the calling process to exit, in milliseconds; 60000 ms is one minute
    ''' before the update is abandoned.
    ''' </summary>
    Private Const parentExitTimeout As Integer = 60000
    Private Const successExitCode As Integer = 0
    ''' <summary>
    ''' An installer exit code that counts as success but needs a Windows restart; any code
    ''' other than this or zero fails the update.
    ''' </summary>
    Private Const restartRequiredExitCode As Integer = 3010
    <STAThread()> _
    Public Sub Main(args As String())
        ' Exactly four arguments are expected: the calling process ID, the program path to
        ' restart, the installer path and the expected SHA-256 digest. Any other count exits
        ' silently and restarts nothing.
        If args.Length <> 4 Then
            Return
        End If

        Dim updatedProgramPath As String = Path.GetFullPath(args(1))
        Dim installerPath As String = Path.GetFullPath(args(2))
        ' The install folder is built from the root of the system drive, so a system folder on
        ' C: gives C:\Program Files (x86)\SynoNor.
        Dim programFolder As String = Path.Combine(Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)), "Program Files (x86)\SynoNor")
        Dim programPath As String = Path.Combine(programFolder, "SynoNor.exe")
        ' This stays False until the caller has exited, so the Finally block restarts the
        ' program only if that wait succeeded.
        Dim parentClosed As Boolean = False

        Try
            Dim parentProcess As Process = Nothing
            Try
                ' A non-numeric ID throws FormatException, which reaches the outer handler
                ' with parentClosed still False. An ID with no running process raises
                ' ArgumentException, which is swallowed because the caller is already gone.
                parentProcess = Process.GetProcessById(Integer.Parse(args(0), CultureInfo.InvariantCulture))
            Catch ex As ArgumentException
            End Try

            If parentProcess IsNot Nothing Then
                Using parentProcess
                    If Not parentProcess.WaitForExit(parentExitTimeout) Then
                        Throw New IOException("SynoNor no se cerró. Intente actualizar nuevamente.")
                    End If
                End Using
            End If

            ' This is set before the session check, so any later failure still restarts the
            ' program.
            parentClosed = True
            For Each runningProcess As Process In Process.GetProcessesByName("SynoNor")
                Using runningProcess
                    ' A process that exits during the check raises InvalidOperationException
                    ' when its module is read, and that process is skipped.
                    Try
                        ' Another instance blocks the update only if it runs from the restart
                        ' path or the install path; copies elsewhere are ignored.
                        If String.Equals(runningProcess.MainModule.FileName, updatedProgramPath, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(runningProcess.MainModule.FileName, programPath, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException("Este SynoNor está abierto en otra sesión. Ciérrelo antes de actualizar.")
                        End If
                    Catch ex As Win32Exception
                        ' Access denial when reading another session's module aborts the
                        ' update, because the path of that process cannot be compared.
                        Throw New IOException("No se pudo comprobar otro proceso de SynoNor. Cierre las otras sesiones antes de actualizar.", ex)
                    Catch ex As InvalidOperationException
                    End Try
                End Using
            Next
            ' The package stays open, shared for reading only, until the installer ends, so
            ' nothing can replace it between the check and the install.
            Using installerStream As Stream = New FileStream(installerPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using sha As SHA256 = SHA256.Create()
                    ' BitConverter gives uppercase byte pairs joined by dashes. With the
                    ' dashes removed, the ordinal, case-sensitive comparison needs args(3) as
                    ' 64 uppercase hex characters.
                    If BitConverter.ToString(sha.ComputeHash(installerStream)).Replace("-", String.Empty) <> args(3) Then
                        Throw New InvalidDataException("El instalador fue modificado después de su descarga.")
                    End If
                End Using
                Dim installer As ProcessStartInfo = New ProcessStartInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "msiexec.exe"))
                installer.UseShellExecute = True
                ' The runas verb with shell execute asks for elevation; declining the prompt makes
                ' Process.Start throw, and the outer handler reports it.
                installer.Verb = "runas"
                ' /norestart leaves any reboot to the user, who is told of it through exit code
                ' 3010; the verbose log goes beside the installer.
                installer.Arguments = "/i """ + installerPath + """ /passive /norestart ALLUSERS=1 TARGETDIR=""" + programFolder + """ /L*v """ + Path.Combine(Path.GetDirectoryName(installerPath), "actualizacion.log") + """"
                Using installerProcess As Process = Process.Start(installer)
                    installerProcess.WaitForExit()
                    If installerProcess.ExitCode <> successExitCode AndAlso installerProcess.ExitCode <> restartRequiredExitCode Then
                        Throw New IOException("El instalador terminó con el código " + installerProcess.ExitCode.ToString + ".")
                    End If
                    If installerProcess.ExitCode = restartRequiredExitCode Then
                        MessageBox.Show("La actualización requiere reiniciar Windows.", "Actualizar SynoNor")
                    End If
                End Using
            End Using

            ' After a successful install, the restart target becomes the installed copy; on
            ' failure, the original path is restarted.
            updatedProgramPath = programPath

            ' The file is deleted only after success, so a rejected or failed installer
            ' remains on disk.
            File.Delete(installerPath)
        Catch ex As Exception
            MessageBox.Show("No se completó la actualización de SynoNor: " + ex.Message, "Actualizar SynoNor", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try
                ' A missing file skips the restart, and any start failure tells the user to
                ' use the shortcut instead.
                If parentClosed AndAlso File.Exists(updatedProgramPath) Then
                    Process.Start(New ProcessStartInfo(updatedProgramPath) With {
                        .UseShellExecute = True,
                        .WorkingDirectory = Path.GetDirectoryName(updatedProgramPath)
                    })
                End If
            Catch ex As Exception
                MessageBox.Show("Abra SynoNor desde el acceso directo: " + ex.Message, "SynoNor")
            End Try
        End Try
    End Sub
End Module
