Imports System.IO
Imports System.Net
Imports System.Xml

''' <summary>
''' The public IP, the white list and the update manifest, against the stand-in server and on
''' their own rules.
''' </summary>
Public Class ServiciosTests
    ''' <summary>
    ''' This is the address the server is expected to report as the public IP. SYNONOR_IP_PUBLICA
    ''' replaces the default when it is set.
    ''' </summary>
    Private Shared ReadOnly IpDelServidor As String = If(Environment.GetEnvironmentVariable("SYNONOR_IP_PUBLICA"), "203.0.113.45")

    <Fact>
    Public Sub ConsultarDireccionDaLaIpPublica()
        Assert.Equal(IpDelServidor, IpPublica.ConsultarDireccion())
    End Sub

    ''' <summary>
    ''' Each value must throw InvalidDataException. The values are loopback, the 10/8, 172.16/12 and
    ''' 192.168/16 private ranges, link-local, 0/8, multicast, IPv6 loopback, an address with only
    ''' three parts, and text that is not an address at all.
    ''' </summary>
    <Theory>
    <InlineData("127.0.0.1")>
    <InlineData("10.1.2.3")>
    <InlineData("172.20.0.1")>
    <InlineData("192.168.1.1")>
    <InlineData("169.254.0.1")>
    <InlineData("0.1.2.3")>
    <InlineData("224.0.0.1")>
    <InlineData("::1")>
    <InlineData("1.2.3")>
    <InlineData("<html>")>
    Public Sub InterpretarRespuestaRechazaLoQueNoEsIpPublica(respuesta As String)
        Assert.Throws(Of InvalidDataException)(Function() IpPublica.InterpretarRespuesta(respuesta))
    End Sub

    <Fact>
    Public Sub ComprobarIpConsultaYActualizaSoloSiHayRespuesta()
        Dim vista As String = Nothing
        ' ComprobarIp returns the address it got and also passes that same address to the update
        ' callback.
        Assert.Equal(IpDelServidor, ListaBlancaDialog.ComprobarIp(AddressOf IpPublica.ConsultarDireccion, Sub(ip) vista = ip))
        Assert.Equal(IpDelServidor, vista)
        vista = Nothing
        ' A private address throws InvalidOperationException, and vista stays Nothing. So the
        ' check runs before the callback, and a rejected address is never shown.
        Assert.Throws(Of InvalidOperationException)(Function() ListaBlancaDialog.ComprobarIp(Function() "10.0.0.1", Sub(ip) vista = ip))
        Assert.Null(vista)
    End Sub

    <Fact>
    Public Sub DialogoRechazaUnPasaporteVacioEnLaLineaDeEstado()
        ' Agregar is clicked with the passport box still empty, and the rejection must appear in a
        ' status label rather than in an exception.
        Using dialogo As New ListaBlancaDialog(IpDelServidor, New ListaBlancaServicio())
            dialogo.Show()
            Dim agregar = dialogo.Controls.OfType(Of Button)().First(Function(b) b.Text = "Agregar")
            agregar.PerformClick()
            Assert.Contains(dialogo.Controls.OfType(Of Label)(), Function(l) l.Text = "Ingrese su Pasaporte.")
            ' After the rejection the button must still be enabled, so the user can try again.
            Assert.True(agregar.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub RegistrarAceptaUnPasaporteDeLaListaYMuestraElRechazoDeOtro()
        Dim avisos As New List(Of String)
        ' The spaces are trimmed and the letters upper-cased before sending, and the progress
        ' messages arrive through the callback.
        Dim resultado = New ListaBlancaServicio().Registrar(" ab123456 ", Sub(m) avisos.Add(m))
        Assert.Equal("AB123456", resultado.Pasaporte)
        Assert.Equal(IpDelServidor, resultado.IpPublica)
        Assert.NotEmpty(avisos)
        ' A passport not on the list throws ListaBlancaError. The error keeps the HTTP status, and
        ' its message names the passport that was sent.
        Dim rechazo = Assert.Throws(Of ListaBlancaError)(Function() New ListaBlancaServicio().Registrar("ZZ999", Sub(m)
                                                                                                                End Sub))
        Assert.Equal(403, rechazo.EstadoHttp)
        Assert.Contains("ZZ999", rechazo.Message)
    End Sub

    Private Const Confirmacion As String = "{""ok"":true,""data"":{""pasaporte"":""AB1"",""ip_publica"":""203.0.113.9"",""ip_rango"":""203.0.113.0/24"",""ip_srv_destino"":""198.51.100.2"",""estado"":0,""fecha_web"":""2026-01-02 03:04:05""}}"

    ''' <summary>
    ''' Each 200 case breaks one thing relative to Confirmacion: a top-level array, text that is not
    ''' JSON, no ok field, ok with no data, a different passport, a range that excludes the IP, a
    ''' range with host bits set, a nonzero estado, or a date in another format. The 403 case
    ''' carries an empty message.
    ''' </summary>
    <Theory>
    <InlineData(200, "[1]")>
    <InlineData(200, "no json")>
    <InlineData(200, "{""data"":{}}")>
    <InlineData(200, "{""ok"":true}")>
    <InlineData(200, "{""ok"":true,""data"":{""pasaporte"":""AB2"",""ip_publica"":""203.0.113.9"",""ip_rango"":""203.0.113.0/24"",""ip_srv_destino"":""198.51.100.2"",""estado"":0,""fecha_web"":""2026-01-02 03:04:05""}}")>
    <InlineData(200, "{""ok"":true,""data"":{""pasaporte"":""AB1"",""ip_publica"":""203.0.113.9"",""ip_rango"":""203.0.114.0/24"",""ip_srv_destino"":""198.51.100.2"",""estado"":0,""fecha_web"":""2026-01-02 03:04:05""}}")>
    <InlineData(200, "{""ok"":true,""data"":{""pasaporte"":""AB1"",""ip_publica"":""203.0.113.9"",""ip_rango"":""203.0.113.8/24"",""ip_srv_destino"":""198.51.100.2"",""estado"":0,""fecha_web"":""2026-01-02 03:04:05""}}")>
    <InlineData(200, "{""ok"":true,""data"":{""pasaporte"":""AB1"",""ip_publica"":""203.0.113.9"",""ip_rango"":""203.0.113.0/24"",""ip_srv_destino"":""198.51.100.2"",""estado"":1,""fecha_web"":""2026-01-02 03:04:05""}}")>
    <InlineData(200, "{""ok"":true,""data"":{""pasaporte"":""AB1"",""ip_publica"":""203.0.113.9"",""ip_rango"":""203.0.113.0/24"",""ip_srv_destino"":""198.51.100.2"",""estado"":0,""fecha_web"":""02/01/2026""}}")>
    <InlineData(403, "{""ok"":false,""message"":""""}")>
    Public Sub InterpretarRespuestaRechazaUnaConfirmacionMalFormada(estado As Integer, json As String)
        ' The requested passport "ab1" must match "AB1" in the reply, so the comparison is made
        ' after normalizing.
        Assert.Throws(Of InvalidDataException)(Function() ListaBlancaServicio.InterpretarRespuesta(estado, json, "ab1"))
    End Sub

    <Fact>
    Public Sub InterpretarRespuestaLeeLaConfirmacionYLosRechazos()
        Dim resultado = ListaBlancaServicio.InterpretarRespuesta(200, Confirmacion, "ab1")
        Assert.Equal("203.0.113.0/24", resultado.Rango)
        Assert.Equal("2026-01-02 03:04:05", resultado.Fecha)
        ' ok false under HTTP 200 is a refusal, not malformed data. It surfaces as
        ' ListaBlancaError with the server's code.
        Dim negado = Assert.Throws(Of ListaBlancaError)(Function() ListaBlancaServicio.InterpretarRespuesta(200, "{""ok"":false,""code"":""X"",""message"":""No.""}", "ab1"))
        Assert.Equal("X", negado.Codigo)
        ' A 503 with a valid body still fails as SERVICIO_NO_DISPONIBLE, which shows that the
        ' status is checked before the body.
        Dim caido = Assert.Throws(Of ListaBlancaError)(Function() ListaBlancaServicio.InterpretarRespuesta(503, Confirmacion, "ab1"))
        Assert.Equal("SERVICIO_NO_DISPONIBLE", caido.Codigo)
        Assert.Equal(503, caido.EstadoHttp)
    End Sub

    ''' <summary>
    ''' Only the exact https address of the service is accepted. The cases reject plain http,
    ''' another host, an explicit port, user info, a query, a fragment and a relative path.
    ''' </summary>
    <Theory>
    <InlineData("http://api.soporte-remoto.example/api/v1.0/soporte/lista-blanca")>
    <InlineData("https://otro.example/api/v1.0/soporte/lista-blanca")>
    <InlineData("https://api.soporte-remoto.example:8443/api/v1.0/soporte/lista-blanca")>
    <InlineData("https://u:p@api.soporte-remoto.example/api/v1.0/soporte/lista-blanca")>
    <InlineData("https://api.soporte-remoto.example/api/v1.0/soporte/lista-blanca?x=1")>
    <InlineData("https://api.soporte-remoto.example/api/v1.0/soporte/lista-blanca#x")>
    <InlineData("lista-blanca")>
    Public Sub ValidarDireccionAceptaSoloElServicio(direccion As String)
        ' The valid address is rechecked in every case, so each rejection is compared against a
        ' known pass.
        Assert.NotNull(ListaBlancaServicio.ValidarDireccion("https://api.soporte-remoto.example/api/v1.0/soporte/lista-blanca"))
        Assert.Throws(Of InvalidDataException)(Function() ListaBlancaServicio.ValidarDireccion(direccion))
    End Sub

    <Fact>
    Public Sub NormalizarPasaporteRecortaYExigeDeUnoACincuentaCaracteres()
        ' Trimming happens before the length check, and the result is upper-cased.
        Assert.Equal("AB12", ListaBlancaServicio.NormalizarPasaporte(" ab12 "))
        ' Nothing is treated like an empty passport, and it gets the same message the dialog
        ' shows.
        Assert.Equal("Ingrese su Pasaporte.", Assert.Throws(Of ArgumentException)(Function() ListaBlancaServicio.NormalizarPasaporte(Nothing)).Message)
        Assert.Throws(Of ArgumentException)(Function() ListaBlancaServicio.NormalizarPasaporte(New String("A"c, 51)))
        ' A tab between characters survives trimming and must still be rejected.
        Assert.Throws(Of ArgumentException)(Function() ListaBlancaServicio.NormalizarPasaporte("A" & vbTab & "B"))
    End Sub

    ''' <summary>
    ''' The manifest is fetched through ActualizacionSynonor.Request, so it passes the same address
    ''' checks the program uses.
    ''' </summary>
    Private Shared Function Manifiesto() As XmlDocument
        Dim documento As New XmlDocument()
        Using respuesta = ActualizacionSynonor.Request(New Uri("https://updates.example/files/actualizaciones/versiones/original/version.xml")).GetResponse()
            documento.Load(respuesta.GetResponseStream())
        End Using
        Return documento
    End Function

    <Fact>
    Public Sub ManifiestoOfreceUnaVersionMasNuevaCuyoPaqueteCoincideConLaHuella()
        Dim documento = Manifiesto()
        Dim publicada = New Version(documento.DocumentElement.GetAttribute("version"))
        ' The version published now is not newer than itself, so no offer is made. Any older
        ' installed version, such as 1.0, gets one.
        Assert.Null(ActualizacionSynonor.ParseManifest(documento, publicada))
        Dim oferta = ActualizacionSynonor.ParseManifest(documento, New Version(1, 0))
        Assert.Equal(publicada, oferta.Version)
        Using respuesta = ActualizacionSynonor.Request(oferta.Address).GetResponse(), huella = System.Security.Cryptography.SHA256.Create()
            ' ComputeHash reads the package stream. BitConverter gives uppercase hex pairs joined
            ' by dashes, and removing the dashes gives the form the offer carries in Hash.
            Assert.Equal(oferta.Hash, BitConverter.ToString(huella.ComputeHash(respuesta.GetResponseStream())).Replace("-", ""))
        End Using
    End Sub

    ''' <summary>
    ''' Each manifest breaks one rule: a root other than synonor, an empty url, a url not ending in
    ''' .msi, a parent-folder path, an absolute http url, a 4-character hash, or a non-numeric
    ''' version.
    ''' </summary>
    <Theory>
    <InlineData("<otro version=""2.0"" url=""a.msi"" sha256=""{0}""/>")>
    <InlineData("<synonor version=""2.0"" url="""" sha256=""{0}""/>")>
    <InlineData("<synonor version=""2.0"" url=""a.exe"" sha256=""{0}""/>")>
    <InlineData("<synonor version=""2.0"" url=""../a.msi"" sha256=""{0}""/>")>
    <InlineData("<synonor version=""2.0"" url=""http://updates.example/files/actualizaciones/versiones/original/a.msi"" sha256=""{0}""/>")>
    <InlineData("<synonor version=""2.0"" url=""a.msi"" sha256=""1234""/>")>
    <InlineData("<synonor version=""dos"" url=""a.msi"" sha256=""{0}""/>")>
    Public Sub ParseManifestRechazaUnManifiestoMalFormado(xml As String)
        Dim documento As New XmlDocument()
        ' {0} becomes 64 lowercase "a"s, a hash of the right length, so only the deliberate fault
        ' can cause the rejection.
        documento.LoadXml(String.Format(xml, New String("a"c, 64)))
        Assert.ThrowsAny(Of Exception)(Function() ActualizacionSynonor.ParseManifest(documento, New Version(1, 1, 5, 0)))
    End Sub

    <Fact>
    Public Sub ParseManifestComparaVersionesYPasaLaHuellaAMayusculas()
        Dim documento As New XmlDocument()
        documento.LoadXml("<synonor version=""1.2"" url=""a.msi"" sha256=""" & New String("a"c, 64) & """/>")
        Assert.Null(ActualizacionSynonor.ParseManifest(documento, New Version(1, 2, 0, 0)))
        Dim oferta = ActualizacionSynonor.ParseManifest(documento, New Version(1, 1, 5, 0))
        Assert.Equal(New String("A"c, 64), oferta.Hash)
        ' The relative url is resolved against the manifest's own folder, and the lowercase hash
        ' comes back upper-cased.
        Assert.Equal("https://updates.example/files/actualizaciones/versiones/original/a.msi", oferta.Address.AbsoluteUri)
    End Sub

    <Theory>
    <InlineData("http://updates.example/files/actualizaciones/versiones/original/version.xml")>
    <InlineData("https://otro.example/files/actualizaciones/versiones/original/version.xml")>
    <InlineData("https://updates.example:8443/files/actualizaciones/versiones/original/version.xml")>
    <InlineData("https://updates.example/files/actualizaciones/versiones/version.xml")>
    <InlineData("https://u@updates.example/files/actualizaciones/versiones/original/version.xml")>
    <InlineData("https://updates.example/files/actualizaciones/versiones/original/version.xml#x")>
    Public Sub RequestSoloAceptaDireccionesBajoLaCarpetaDeVersiones(direccion As String)
        ' The valid address must give a request that does not follow redirects. Each case must
        ' throw: plain http, another host, a port, a folder outside original, user info, or a
        ' fragment.
        Dim valida = ActualizacionSynonor.Request(New Uri("https://updates.example/files/actualizaciones/versiones/original/version.xml"))
        Assert.False(valida.AllowAutoRedirect)
        Assert.Throws(Of InvalidDataException)(Function() ActualizacionSynonor.Request(New Uri(direccion)))
    End Sub
End Class
