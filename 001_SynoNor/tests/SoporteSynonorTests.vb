Imports System.IO

''' <summary>
''' The rules of Reparar OCX and of the AnyDesk search.
''' </summary>
Public Class SoporteSynonorTests
    Inherits CarpetaTemporal

    ''' <summary>
    ''' A DLL image with one section at RVA 0x1000 (file offset 0x200) holding the export
    ''' directory, the array of name RVAs at 0x1028 and the names from 0x1100.
    ''' </summary>
    Private Function Imagen(nombres As String(), Optional pe32Plus As Boolean = False, Optional exportaciones As Integer = &H1000) As String
        ' The data directories begin 96 bytes into the optional header for PE32 and 112 bytes in
        ' for PE32+.
        Dim prefijo = If(pe32Plus, 112, 96)
        ' Adding 16 directories of 8 bytes each gives the optional header's size: 224 for PE32 and
        ' 240 for PE32+.
        Dim opcional = prefijo + 16 * 8
        ' The image is 1024 bytes. The MemoryStream over a fixed array cannot grow, so the names
        ' from file offset 0x300 must fit in the last 256 bytes.
        Dim datos(&H3FF) As Byte
        Using w As New BinaryWriter(New MemoryStream(datos))
            w.Write(CUShort(&H5A4D))
            ' The new-header offset is written at 0x3C. It points to 0x40, where the signature,
            ' the machine and a count of one section follow.
            w.Seek(&H3C, SeekOrigin.Begin) : w.Write(&H40)
            w.Seek(&H40, SeekOrigin.Begin) : w.Write(&H4550) : w.Write(CUShort(&H14C)) : w.Write(CUShort(1))
            w.Seek(&H54, SeekOrigin.Begin) : w.Write(CUShort(opcional))
            w.Seek(&H58, SeekOrigin.Begin) : w.Write(CUShort(If(pe32Plus, &H20B, &H10B)))
            ' The first data directory is the export directory. Its RVA is exportaciones and its
            ' size is 40. Passing 0, or an RVA outside the section, builds an image with no usable
            ' exports.
            w.Seek(&H58 + prefijo, SeekOrigin.Begin) : w.Write(exportaciones) : w.Write(40)
            ' The section header follows the optional header. From its eighth byte come size
            ' 0x200, RVA 0x1000, raw size 0x200 and raw offset 0x200, so RVA r sits at file offset
            ' r − 0x1000 + 0x200.
            w.Seek(&H58 + opcional + 8, SeekOrigin.Begin) : w.Write(&H200) : w.Write(&H1000) : w.Write(&H200) : w.Write(&H200)
            ' At byte 24 of the export directory goes the number of names.
            w.Seek(&H200 + 24, SeekOrigin.Begin) : w.Write(nombres.Length)
            ' At byte 32 goes the RVA of the name-pointer array. RVA 0x1028 maps to file offset
            ' 0x228.
            w.Seek(&H200 + 32, SeekOrigin.Begin) : w.Write(&H1028)
            Dim texto = &H1100
            For i = 0 To nombres.Length - 1
                w.Seek(&H228 + 4 * i, SeekOrigin.Begin) : w.Write(texto)
                ' Each name is written as ASCII with a terminating zero. For example,
                ' "DllCanUnloadNow" goes at RVA 0x1100, and the next name starts 16 bytes later at
                ' 0x1110.
                w.Seek(texto - &H1000 + &H200, SeekOrigin.Begin) : w.Write(Text.Encoding.ASCII.GetBytes(nombres(i) & vbNullChar))
                texto += nombres(i).Length + 1
            Next
        End Using
        Dim ruta = Path.Combine(carpeta, Guid.NewGuid().ToString("N") & ".ocx")
        File.WriteAllBytes(ruta, datos)
        Return ruta
    End Function

    <Fact>
    Public Sub TieneRegistroCOMSoloConLaExportacionDllRegisterServer()
        Assert.True(SoporteSynonor.TieneRegistroCOM(Imagen({"DllCanUnloadNow", "DllRegisterServer"})))
        Assert.True(SoporteSynonor.TieneRegistroCOM(Imagen({"DllRegisterServer"}, pe32Plus:=True)))
        ' Only the exact, case-sensitive name DllRegisterServer counts, so the unregister export
        ' and a lowercase copy do not.
        Assert.False(SoporteSynonor.TieneRegistroCOM(Imagen({"DllUnregisterServer", "dllregisterserver"})))
        ' Both images keep the name but break the export directory: its RVA is 0 or lies past the
        ' one section.
        Assert.False(SoporteSynonor.TieneRegistroCOM(Imagen({"DllRegisterServer"}, exportaciones:=0)))
        Assert.False(SoporteSynonor.TieneRegistroCOM(Imagen({"DllRegisterServer"}, exportaciones:=&H5000)))
        Dim texto = Path.Combine(carpeta, "texto.ocx")
        File.WriteAllText(texto, New String("x"c, 200))
        ' Text with no image headers, and a file of only two bytes, must both give False instead
        ' of an exception.
        Assert.False(SoporteSynonor.TieneRegistroCOM(texto))
        File.WriteAllText(texto, "MZ")
        Assert.False(SoporteSynonor.TieneRegistroCOM(texto))
    End Sub

    <Fact>
    Public Sub CrearRegistroRegistraCadaLibreriaYFallaSiAlgunaFalla()
        Dim lote = SoporteSynonor.CrearRegistro("C:\Windows\SysWOW64\regsvr32.exe", {"C:\hvrsys\Libreria\A.OCX", "C:\hvrsys\Libreria\B.OCX"}, "C:\hvrsys\Libreria\repararOCX.log")
        Dim lineas = lote.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("@echo off", lineas.First())
        ' The fourth non-empty line creates the log with > before anything is appended to it with
        ' >>.
        Assert.Equal(">""C:\hvrsys\Libreria\repararOCX.log"" echo Reparacion de librerias SynoNor", lineas(3))
        Assert.Equal(2, lineas.Count(Function(l) l.StartsWith("""C:\Windows\SysWOW64\regsvr32.exe"" /s ""C:\hvrsys\Libreria\")))
        ' Each library gets its own indented error line that names it, so the log shows which
        ' registration failed.
        Assert.Contains("  >>""C:\hvrsys\Libreria\repararOCX.log"" echo ERROR: ""C:\hvrsys\Libreria\B.OCX""", lineas)
        ' The batch's exit code comes from hvr_failed, so any failed library makes the whole run
        ' fail.
        Assert.Equal("exit /b %hvr_failed%", lineas.Last())
        ' An empty list of libraries is rejected.
        Assert.Throws(Of InvalidDataException)(Function() SoporteSynonor.CrearRegistro("regsvr32.exe", {}, "a.log"))
        ' A % would be expanded by cmd as a variable reference, and a quote would end the quoted
        ' path early. Both must be refused.
        Assert.Throws(Of InvalidDataException)(Function() SoporteSynonor.CrearRegistro("regsvr32.exe", {"C:\100%\A.OCX"}, "a.log"))
        Assert.Throws(Of InvalidDataException)(Function() SoporteSynonor.CrearRegistro("regsvr32.exe", {"C:\""A.OCX"}, "a.log"))
    End Sub

    <Fact>
    Public Sub BuscarAnyDeskSigueElOrdenDeLasCarpetas()
        Dim programas = Path.Combine(carpeta, "Program Files (x86)")
        Dim descargas = Path.Combine(carpeta, "Usuario", "Downloads")
        Dim variables = {Environment.GetEnvironmentVariable("ProgramFiles(x86)"), Environment.GetEnvironmentVariable("UserProfile")}
        ' Both variables are pointed into the test folder, so the search sees only files this test
        ' creates.
        Environment.SetEnvironmentVariable("ProgramFiles(x86)", programas)
        Environment.SetEnvironmentVariable("UserProfile", Path.Combine(carpeta, "Usuario"))
        Try
            ' With none of the candidate files present, the search gives Nothing.
            Assert.Null(SoporteSynonor.BuscarAnyDesk())
            Directory.CreateDirectory(descargas)
            Directory.CreateDirectory(Path.Combine(programas, "AnyDesk"))
            ' The files are created in increasing order of preference. After each one is created,
            ' the search must return it, so the program folder copy beats AnyDesk.exe in
            ' Downloads, which beats a name that only ends in -AnyDesk.exe.
            For Each ruta In {Path.Combine(descargas, "TorveBex-AnyDesk.exe"), Path.Combine(descargas, "AnyDesk.exe"), Path.Combine(programas, "AnyDesk", "AnyDesk.exe")}
                File.WriteAllText(ruta, "")
                Assert.Equal(ruta, SoporteSynonor.BuscarAnyDesk())
            Next
        Finally
            ' The earlier values are restored even when an assertion fails, since these variables
            ' are shared by the whole test process.
            Environment.SetEnvironmentVariable("ProgramFiles(x86)", variables(0))
            Environment.SetEnvironmentVariable("UserProfile", variables(1))
        End Try
    End Sub
End Class
