Imports System.IO

Friend Class SoporteSynonor
    Friend Const AnyDeskUrl As String = "https://get.anydesk.com/<ANYDESK_CLIENT_ID>/TorveBex-AnyDesk.exe"

    ''' <summary>
    ''' Returns the first existing path from a fixed search order: the x86 program-files folder,
    ''' the native program-files folder, then two file names in the user's Downloads folder. It
    ''' returns Nothing when none of them exists.
    ''' </summary>
    Friend Shared Function BuscarAnyDesk() As String
        Dim rutas As New List(Of String)()
        Dim carpetasProgramas() As String = {
            Environment.GetEnvironmentVariable("ProgramFiles(x86)"),
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        }
        For Each carpeta As String In carpetasProgramas
            ' Unset variables are skipped, so on 32-bit Windows, which has no
            ' ProgramFiles(x86) variable, only the native folder is checked.
            If Not String.IsNullOrEmpty(carpeta) Then rutas.Add(Path.Combine(Path.Combine(carpeta, "AnyDesk"), "AnyDesk.exe"))
        Next

        Dim user As String = Environment.GetEnvironmentVariable("UserProfile")
        If Not String.IsNullOrEmpty(user) Then
            Dim descargas As String = Path.Combine(user, "Downloads")
            rutas.Add(Path.Combine(descargas, "AnyDesk.exe"))
            rutas.Add(Path.Combine(descargas, "TorveBex-AnyDesk.exe"))
        End If

        For Each ruta As String In rutas
            If File.Exists(ruta) Then Return ruta
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the PE headers by hand and returns True only if the export table names
    ''' DllRegisterServer. Any file that is not a well-formed PE32 or PE32+ image with exports
    ''' gives False. Header fields are bounds-checked, but a truncated section table can still
    ''' make a read throw EndOfStreamException.
    ''' </summary>
    Friend Shared Function TieneRegistroCOM(path As String) As Boolean
        Using lector As New BinaryReader(File.OpenRead(path))
            Dim stream As Stream = lector.BaseStream
            ' The file must hold at least the 64-byte DOS header and begin with the DOS
            ' signature.
            If stream.Length < 64 OrElse lector.ReadUInt16() <> &H5A4D Then Return False
            ' Offset 60 holds the file offset of the NT headers. The 24 bytes checked there
            ' are the 4-byte PE signature plus the 20-byte file header.
            stream.Position = 60
            Dim peOffset As Long = lector.ReadUInt32()
            If peOffset + 24 > stream.Length Then Return False
            stream.Position = peOffset
            If lector.ReadUInt32() <> &H4550 Then Return False

            ' In the file header, offset 6 is the section count and offset 20 the optional
            ' header size. The optional header follows at peOffset + 24.
            stream.Position = peOffset + 6
            Dim sectionCount As Integer = lector.ReadUInt16()
            If sectionCount = 0 OrElse sectionCount > 96 Then Return False
            stream.Position = peOffset + 20
            Dim optionalSize As Integer = lector.ReadUInt16()
            Dim optionalOffset As Long = peOffset + 24
            stream.Position = optionalOffset
            Dim magic As Integer = lector.ReadUInt16()
            Dim prefixSize As Integer
            ' The magic selects PE32 or PE32+. The data directories begin 96 or 112 bytes into
            ' the optional header, and the export table is the first of them.
            If magic = &H10B Then
                prefixSize = 96
            ElseIf magic = &H20B Then
                prefixSize = 112
            Else
                Return False
            End If
            ' The declared optional header must contain the whole 8-byte export directory
            ' entry.
            If optionalSize < prefixSize + 8 Then Return False
            stream.Position = optionalOffset + prefixSize
            Dim exportRva As Long = lector.ReadUInt32()
            If exportRva = 0 Then Return False

            Dim sections As New List(Of Long())()
            For indice As Integer = 0 To sectionCount - 1
                ' Section headers are 40 bytes each and follow the optional header; the +8
                ' skips the section name. Each entry is kept as {virtual address, larger of
                ' virtual and raw size, raw pointer, raw size} for OffsetRva.
                stream.Position = optionalOffset + optionalSize + indice * 40 + 8
                Dim virtualSize As Long = lector.ReadUInt32()
                Dim virtualAddress As Long = lector.ReadUInt32()
                Dim rawSize As Long = lector.ReadUInt32()
                Dim rawPointer As Long = lector.ReadUInt32()
                sections.Add(New Long() {virtualAddress, Math.Max(virtualSize, rawSize), rawPointer, rawSize})
            Next

            Dim exportOffset As Long = OffsetRva(exportRva, sections, stream.Length)
            ' The export directory is 40 bytes long. Offset 24 holds the number of names and
            ' offset 32 the RVA of an array of 4-byte name RVAs.
            If exportOffset < 0 OrElse exportOffset + 40 > stream.Length Then Return False
            stream.Position = exportOffset + 24
            Dim nameCount As Long = lector.ReadUInt32()
            If nameCount > 65536 Then Return False
            stream.Position = exportOffset + 32
            Dim namesOffset As Long = OffsetRva(lector.ReadUInt32(), sections, stream.Length)
            If namesOffset < 0 OrElse namesOffset + nameCount * 4 > stream.Length Then Return False

            ' Each name is read as single bytes up to a NUL, the end of the file or 128
            ' characters, then compared case-sensitively. A name RVA outside every section
            ' ends the scan with False.
            For indice As Long = 0 To nameCount - 1
                stream.Position = namesOffset + indice * 4
                Dim nameOffset As Long = OffsetRva(lector.ReadUInt32(), sections, stream.Length)
                If nameOffset < 0 Then Return False
                stream.Position = nameOffset
                Dim nombre As New System.Text.StringBuilder()
                Dim i As Integer = 0
                Do While i <= 127
                    If stream.Position >= stream.Length Then Exit Do
                    Dim value As Byte = lector.ReadByte()
                    If value = 0 Then Exit Do
                    nombre.Append(ChrW(value))
                    i += 1
                Loop
                If nombre.ToString() = "DllRegisterServer" Then Return True
            Next
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Finds the section whose range contains the RVA and converts it to a file offset.
    ''' Example: a section at virtual address 0x1000 with raw pointer 0x400 maps RVA 0x1234 to
    ''' 0x400 + 0x234 = 0x634. If the delta falls outside the raw data or the offset lies past
    ''' the end of the file, the result is -1.
    ''' </summary>
    Private Shared Function OffsetRva(rva As Long, sections As List(Of Long()), length As Long) As Long
        For Each section As Long() In sections
            Dim delta As Long = rva - section(0)
            If delta >= 0 AndAlso delta < section(1) AndAlso delta < section(3) Then
                Dim offset As Long = section(2) + delta
                If offset < length Then Return offset
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Builds a batch script that runs the tool silently on each file in order and logs OK or
    ''' ERROR for each one. The log is created with &gt; and then appended with &gt;&gt;. The
    ''' script exits with 1 if any call failed, otherwise 0. An empty list throws.
    ''' </summary>
    Friend Shared Function CrearRegistro(regsvr As String, files() As String, log As String) As String
        If files.Length = 0 Then Throw New InvalidDataException("No se encontraron librerías con registro COM para reparar.")
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("@echo off")
        sb.AppendLine("setlocal EnableExtensions")
        sb.AppendLine("set hvr_failed=0")
        sb.AppendLine(">" & Quote(log) & " echo Reparacion de librerias SynoNor")
        For Each fileName As String In files
            sb.AppendLine(Quote(regsvr) & " /s " & Quote(fileName))
            ' "if errorlevel 1" is true for any exit code of 1 or higher, so every non-zero
            ' result counts as a failure.
            sb.AppendLine("if errorlevel 1 (")
            sb.AppendLine("  >>" & Quote(log) & " echo ERROR: " & Quote(fileName))
            sb.AppendLine("  set hvr_failed=1")
            sb.AppendLine(") else (")
            sb.AppendLine("  >>" & Quote(log) & " echo OK: " & Quote(fileName))
            sb.AppendLine(")")
        Next
        sb.AppendLine("exit /b %hvr_failed%")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Wraps a value in double quotes for cmd. Empty values, quotes, percent signs and line
    ''' breaks are rejected, since they would end the quoting, expand variables or split the
    ''' line. The tool and log paths pass through here too.
    ''' </summary>
    Private Shared Function Quote(value As String) As String
        If String.IsNullOrEmpty(value) OrElse value.IndexOfAny(New Char() {""""c, "%"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Throw New InvalidDataException("Ruta de librería inválida.")
        End If
        Return """" & value & """"
    End Function
End Class
