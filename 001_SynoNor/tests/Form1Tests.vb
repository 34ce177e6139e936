Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts SynoNor's window the way the program does, against the stand-in server, on a new
''' SystemDrive folder whose Windows system folder holds one library newer and one older than the
''' server's.
''' </summary>
Public Class Instalacion
    Inherits CarpetaTemporal

    ''' <summary>
    ''' This is where the program's installation lands, because Iniciar points SystemDrive at
    ''' Carpeta.
    ''' </summary>
    Public ReadOnly Hvrsys As String = Path.Combine(Carpeta, "hvrsys")

    ''' <summary>
    ''' As an xUnit class fixture, this is built once and shared by every test in Form1Tests, so the
    ''' constructor's first start happens only once per run.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Carpeta, "Windows", "System32"))
        File.WriteAllText(Path.Combine(Carpeta, "Windows", "System32", "COMCAT.DLL"), "nueva")
        File.WriteAllText(Path.Combine(Carpeta, "Windows", "System32", "urlmon.dll"), "antigua")
        ' Dating urlmon.dll to 2000 makes it older than the server's copy, while COMCAT.DLL keeps
        ' its fresh write time and counts as newer. Only urlmon.dll should then be fetched and
        ' registered.
        File.SetLastWriteTimeUtc(Path.Combine(Carpeta, "Windows", "System32", "urlmon.dll"), New Date(2000, 1, 1))
        ' This first start performs the installation that
        ' PrimerInicioInstalaLaBaseYLasLibreriasQueFaltanOEstanAntiguas then inspects. The window
        ' is closed at once.
        Iniciar().Dispose()
    End Sub

    Public Function Iniciar() As Form1
        ' Environment variables are process-wide, which is why the assembly attribute above turns
        ' off parallel tests.
        Environment.SetEnvironmentVariable("SystemDrive", Carpeta)
        Environment.SetEnvironmentVariable("Windir", Path.Combine(Carpeta, "Windows"))
        ' As on the program's UI thread, the workers' events come back through the message loop.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim menu As New Form1()
        menu.Show()
        ' This runs one pass over the messages queued at that moment, letting the events the
        ' workers have posted so far reach the form before it is returned.
        Application.DoEvents()
        Return menu
    End Function
End Class

Public Class Form1Tests
    Implements IClassFixture(Of Instalacion)

    Private ReadOnly instalacion As Instalacion

    Public Sub New(fixture As Instalacion)
        instalacion = fixture
    End Sub

    <Fact>
    Public Sub PrimerInicioInstalaLaBaseYLasLibreriasQueFaltanOEstanAntiguas()
        For Each carpeta In {"datausr", "Formatos", "Imagenes", "mail", "Programa", "Salida", "Temp", "Util"}
            Assert.True(Directory.Exists(Path.Combine(instalacion.Hvrsys, carpeta)), carpeta)
        Next
        Assert.True(File.Exists(Path.Combine(instalacion.Hvrsys, "datausr", "SynoNor.dat")))
        Assert.False(File.Exists(Path.Combine(instalacion.Hvrsys, "hvrsys.zip")))
        Dim libreria = Path.Combine(instalacion.Hvrsys, "Libreria")
        Assert.True(File.Exists(Path.Combine(libreria, "infdllocx.dat")))
        Assert.True(File.Exists(Path.Combine(libreria, "urlmon.dll")))
        Assert.True(File.Exists(Path.Combine(libreria, "MSCOMCTL.OCX")))
        Assert.False(File.Exists(Path.Combine(libreria, "COMCAT.DLL")))
        ' The batch is read as code page 1252 so that the í in "Librerías" decodes to the same
        ' character the assertion below looks for.
        Dim registro = File.ReadAllText(Path.Combine(libreria, "registraLibs.bat"), Text.Encoding.GetEncoding(1252))
        Assert.Contains("echo Registrando Librerías", registro)
        ' The expected line quotes regsvr32.exe under the Windir set in Iniciar, passes /s, and
        ' quotes the library's path under SystemDrive\hvrsys\Libreria.
        Assert.Contains("""" & Path.Combine(instalacion.Carpeta, "Windows") & "\System32\regsvr32.exe"" /s """ & instalacion.Carpeta & "\hvrsys\Libreria\urlmon.dll""", registro)
        Assert.DoesNotContain("COMCAT.DLL", registro)
    End Sub

    <Fact>
    Public Sub SegundoInicioNoDescargaNadaYQuedaListo()
        ' The marker file's write time is the evidence: if the second start had reinstalled the
        ' libraries, this time would change.
        Dim marca = Path.Combine(instalacion.Hvrsys, "Libreria", "infdllocx.dat")
        Dim antes = File.GetLastWriteTimeUtc(marca)
        Using menu = instalacion.Iniciar()
            Assert.Equal("SynoNor", menu.Text)
            Assert.True(menu.btnContab.Enabled)
            Assert.True(menu.FixOCX.Enabled)
            Dim area = Screen.PrimaryScreen.WorkingArea
            ' The window must sit at the bottom right of the working area. For example, a
            ' 1920×1040 area and a 300×200 window give the point (1620, 840).
            Assert.Equal(New Point(area.Width - menu.Width, area.Height - menu.Height), menu.Location)
        End Using
        Assert.Equal(antes, File.GetLastWriteTimeUtc(marca))
    End Sub

    <Fact>
    Public Sub AbrirModuloDesdeElBotonOLaBandejaRenuevaLaConexionDescargaElModuloYLoInicia()
        Dim conexion = Path.Combine(instalacion.Hvrsys, "datausr", "SynoNor.dat")
        File.SetLastWriteTimeUtc(conexion, New Date(2000, 1, 1))
        Using menu = instalacion.Iniciar()
            menu.btnContab.PerformClick()
            Dim modulo = Path.Combine(instalacion.Hvrsys, "Programa", "HVRcontab.exe")
            Assert.True(File.Exists(modulo))
            Assert.True(File.GetLastWriteTimeUtc(conexion) > New Date(2001, 1, 1))
            ' The button really starts the module, so the process is found and killed before the
            ' next module is opened.
            CerrarAlIniciarse("HVRcontab")
            menu.HVRventasToolStripMenuItem.PerformClick()
            Assert.True(File.Exists(Path.Combine(instalacion.Hvrsys, "Programa", "HVRpos.exe")))
            CerrarAlIniciarse("HVRpos")
        End Using
    End Sub

    ''' <summary>
    ''' This polls up to 100 times at 100 ms intervals, about 10 seconds in all. It then kills every
    ''' process with that name, not only the one the test started.
    ''' </summary>
    Private Shared Sub CerrarAlIniciarse(nombre As String)
        Dim procesos() As Process = {}
        For intento = 1 To 100
            procesos = Process.GetProcessesByName(nombre)
            If procesos.Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.NotEmpty(procesos)
        For Each proceso In procesos
            proceso.Kill()
        Next
    End Sub

    <Fact>
    Public Sub OcultarLlevaALaBandejaYMostrarLoDevuelve()
        Using menu = instalacion.Iniciar()
            menu.OcultarToolStripMenuItem.PerformClick()
            Assert.False(menu.Visible)
            Assert.True(menu.NotifyIcon1.Visible)
            menu.MostrarToolStripMenuItem.PerformClick()
            Assert.True(menu.Visible)
            Assert.Equal(FormWindowState.Normal, menu.WindowState)
        End Using
    End Sub

    ''' <summary>
    ''' Each case sits at a unit boundary. 1023 stays in bytes, 1024 is exactly 1 KB, 1572864 is 1.5
    ''' × 1048576, and the last two are 1024³ and 1024⁴. Every expected text has two decimals.
    ''' </summary>
    <Theory>
    <InlineData(1023UL, "1,023.00 bytes")>
    <InlineData(1024UL, "1.00 KB")>
    <InlineData(1572864UL, "1.50 MB")>
    <InlineData(1073741824UL, "1.00 GB")>
    <InlineData(1099511627776UL, "1.00 TB")>
    Public Sub FormatBytesEligeLaUnidad(bytes As ULong, texto As String)
        ' The form is created but never shown, so FormatBytes runs without the start-up work of
        ' Iniciar.
        Using menu As New Form1()
            Assert.Equal(texto, menu.FormatBytes(bytes))
        End Using
    End Sub
End Class
