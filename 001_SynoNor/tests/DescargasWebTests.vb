Imports System.IO

''' <summary>
''' A new folder of its own for each test, removed after it.
''' </summary>
Public MustInherit Class CarpetaTemporal
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path. The folder is named from a fresh GUID
    ''' in "N" form, which is 32 hex digits with no dashes, so no two test instances share files.
    ''' </summary>
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "synonor-pruebas-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Every test class that inherits this runs its own constructor only after this one, so the
    ''' folder already exists when derived field initializers and constructors use it.
    ''' </summary>
    Protected Sub New()
        Directory.CreateDirectory(carpeta)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the folder and everything a test left in it, including
        ' subfolders such as the backup folder.
        Directory.Delete(carpeta, True)
    End Sub
End Class

''' <summary>
''' DescargasWeb against the stand-in download server.
''' </summary>
Public Class DescargasWebTests
    Inherits CarpetaTemporal

    ''' <summary>
    ''' Visual Basic runs these initializers after the base constructor, so Carpeta already holds
    ''' the new folder's path when these paths are built.
    ''' </summary>
    Private ReadOnly destino As String = Path.Combine(carpeta, "HVRcontab.exe")
    Private ReadOnly respaldo As String = Path.Combine(carpeta, "versiones_anteriores", "HVRcontab.exe.bak")

    <Fact>
    Public Sub ConsultarDaFechaYTamanoONothingSiNoExiste()
        Dim info = DescargasWeb.Consultar("HVRcontab\HVRcontab.exe")
        Assert.True(info.Size > 0)
        Assert.True(info.ModifiedUtc > New Date(2001, 1, 1) AndAlso info.ModifiedUtc <= Date.UtcNow)
        ' A path the server does not have must give Nothing, not an exception.
        Assert.Null(DescargasWeb.Consultar("HVRcontab\NoExiste.exe"))
        ' Backslashes in the remote path become slashes, and the result is resolved against the
        ' download server's base address.
        Assert.Equal("https://updates.example/files/EVDELIAVentas/HVRpos.exe", DescargasWeb.Direccion("EVDELIAVentas\HVRpos.exe").AbsoluteUri)
    End Sub

    <Fact>
    Public Sub DescargarInformaElAvanceYGuardaElAnteriorEnElRespaldo()
        File.WriteAllText(destino, "anterior")
        Dim avance As New List(Of Integer)
        Assert.True(DescargasWeb.Descargar("HVRcontab\HVRcontab.exe", destino, respaldo, Function() False, Sub(p) avance.Add(p)))
        ' The last report must be exactly 100, which can only happen when the server sends a
        ' length.
        Assert.Equal(100, avance.Last())
        Assert.Equal(DescargasWeb.Consultar("HVRcontab\HVRcontab.exe").Size, New FileInfo(destino).Length)
        Assert.Equal("anterior", File.ReadAllText(respaldo))
    End Sub

    <Fact>
    Public Sub DescargaCanceladaOFallidaConservaElInstalado()
        File.WriteAllText(destino, "instalado")
        Dim consultas = 0
        ' The callback answers False on its first call and True on every later call, so the
        ' download is cancelled after at most one 64 KB block reaches the part file.
        Assert.False(DescargasWeb.Descargar("HVRcontab\HVRcontab.exe", destino, respaldo, Function()
                                                                                              consultas += 1
                                                                                              Return consultas > 1
                                                                                          End Function, Sub(p)
                                                                                                        End Sub))
        Assert.ThrowsAny(Of Exception)(Function() DescargasWeb.Descargar("HVRcontab\NoExiste.exe", destino, respaldo, Function() False, Sub(p)
                                                                                                                                          End Sub))
        Assert.Equal("instalado", File.ReadAllText(destino))
        ' Only the installed file may remain here. Neither the cancel nor the failure may leave a
        ' .part file, and since neither download completed, the backup folder must never be
        ' created.
        Assert.Equal({destino}, Directory.GetFiles(carpeta))
        Assert.False(Directory.Exists(Path.GetDirectoryName(respaldo)))
    End Sub
End Class
