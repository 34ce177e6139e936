Imports System.IO

Public Class ProgramTests
    ''' <summary>
    ''' SynoNor starts the updater with exactly four arguments; any other count ends it at once,
    ''' with nothing installed or started.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("123 ""C:\SynoNor\SynoNor.exe"" ""C:\Temp\SynoNor.msi""")>
    <InlineData("123 a b c d")>
    Public Sub OtraCantidadDeArgumentosTerminaEnSeguida(argumentos As String)
        Dim inicio As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SynoNor.Updater.exe"), argumentos)
        inicio.UseShellExecute = False
        Using actualizador = Process.Start(inicio)
            Assert.True(actualizador.WaitForExit(10000))
            Assert.Equal(0, actualizador.ExitCode)
        End Using
    End Sub
End Class
