Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Fields of a confirmed registration, built only from a reply that passed
''' InterpretarRespuesta.
''' </summary>
Friend Class ListaBlancaResultado
    Friend ReadOnly Pasaporte As String
    Friend ReadOnly IpPublica As String
    Friend ReadOnly Rango As String
    Friend ReadOnly Servidor As String
    Friend ReadOnly Fecha As String

    Friend Sub New(passport As String, ip As String, network As String, destination As String, created As String)
        Pasaporte = passport
        IpPublica = ip
        Rango = network
        Servidor = destination
        Fecha = created
    End Sub
End Class

''' <summary>
''' Raised for a refusal from the service or an unconfirmed connection. EstadoHttp holds the
''' HTTP status, or 0 when no reply arrived.
''' </summary>
Friend Class ListaBlancaError
    Inherits InvalidOperationException
    Friend ReadOnly Codigo As String
    Friend ReadOnly EstadoHttp As Integer

    Friend Sub New(code As String, message As String, status As Integer)
        MyBase.New(message)
        Codigo = code
        EstadoHttp = status
    End Sub
End Class

Friend Class ListaBlancaServicio
    Private ReadOnly endpoint As Uri

    ''' <summary>
    ''' Reads the endpoint from app settings and falls back to a built-in address. Either value
    ''' must pass ValidarDireccion, so a bad setting makes the constructor throw.
    ''' </summary>
    Friend Sub New()
        Dim url As String = ConfigurationManager.AppSettings("SynonorWhitelistEndpointUrl")
        If String.IsNullOrEmpty(url) Then url = "https://api.soporte-remoto.example/api/v1.0/soporte/lista-blanca"
        endpoint = ValidarDireccion(url)
    End Sub

    ''' <summary>
    ''' Accepts only an absolute HTTPS URI on the single expected host at port 443, with no user
    ''' info, query or fragment. Anything else throws InvalidDataException.
    ''' </summary>
    Friend Shared Function ValidarDireccion(value As String) As Uri
        Dim result As Uri = Nothing
        If Not Uri.TryCreate(value, UriKind.Absolute, result) OrElse result.Scheme <> Uri.UriSchemeHttps OrElse
                result.Host <> "api.soporte-remoto.example" OrElse result.Port <> 443 OrElse result.UserInfo.Length <> 0 OrElse
                result.Query.Length <> 0 OrElse result.Fragment.Length <> 0 Then
            Throw New InvalidDataException("La dirección del servicio de lista blanca debe utilizar HTTPS en api.soporte-remoto.example.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Nothing is treated as empty, then the value is trimmed and upper-cased, so " ab12 "
    ''' becomes "AB12". The result must be 1 to 50 characters long with no control characters,
    ''' or ArgumentException is thrown.
    ''' </summary>
    Friend Shared Function NormalizarPasaporte(value As String) As String
        Dim passport As String = (If(value, String.Empty)).Trim().ToUpperInvariant()
        If passport.Length = 0 Then Throw New ArgumentException("Ingrese su Pasaporte.")
        If passport.Length > 50 Then Throw New ArgumentException("El Pasaporte debe tener hasta 50 caracteres.")
        For Each caracter As Char In passport
            If Char.IsControl(caracter) Then Throw New ArgumentException("El Pasaporte contiene caracteres no válidos.")
        Next
        Return passport
    End Function

    ''' <summary>
    ''' Produces a one-member object such as {"pasaporte":"AB12"}. Normalizing an already
    ''' normalized value returns it unchanged.
    ''' </summary>
    Friend Shared Function CrearSolicitud(value As String) As String
        Dim datos As New Dictionary(Of String, Object)()
        datos.Add("pasaporte", NormalizarPasaporte(value))
        Return New JavaScriptSerializer().Serialize(datos)
    End Function

    ''' <summary>
    ''' Posts the body synchronously with 45-second timeouts and no caching, after one progress
    ''' call on the calling thread. Error statuses arrive as WebException; when one carries a
    ''' response, that body is parsed the same way, so a refusal surfaces as ListaBlancaError
    ''' with the service's code. InvalidDataException from parsing is not caught here.
    ''' </summary>
    Friend Function Registrar(value As String, progress As Action(Of String)) As ListaBlancaResultado
        Dim passport As String = NormalizarPasaporte(value)
        Dim body() As Byte = Encoding.UTF8.GetBytes(CrearSolicitud(passport))
        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(endpoint), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json; charset=utf-8"
        request.Accept = "application/json"
        ' Must equal the number of bytes written below, or the request stream rejects the
        ' write.
        request.ContentLength = body.Length
        request.AllowAutoRedirect = False
        request.Timeout = 45000
        request.ReadWriteTimeout = 45000
        request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)

        progress.Invoke("Validando Pasaporte y registrando solicitud...")
        Try
            Using stream As Stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Return InterpretarRespuesta(CInt(response.StatusCode), LeerRespuesta(response), passport)
            End Using
        Catch ex As WebException
            Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If response IsNot Nothing Then
                Using response
                    Return InterpretarRespuesta(CInt(response.StatusCode), LeerRespuesta(response), passport)
                End Using
            End If
            ' Without a response, as after a timeout or a failed connection, it is unknown
            ' whether the registration happened. The error therefore carries status 0 and a
            ' dedicated code.
            Throw New ListaBlancaError("CONEXION_NO_CONFIRMADA", "No se pudo confirmar el registro. Compruebe la conexión y consulte a soporte antes de repetir la solicitud.", 0)
        End Try
    End Function

    ''' <summary>
    ''' Reads the body in 4 KiB chunks and throws before the total would pass 65536 bytes;
    ''' exactly 65536 bytes is still accepted. The bytes are decoded as UTF-8.
    ''' </summary>
    Private Shared Function LeerRespuesta(response As HttpWebResponse) As String
        Using stream As Stream = response.GetResponseStream()
            Using memoria As New MemoryStream()
                Dim buffer(4095) As Byte
                Do
                    Dim bytes As Integer = stream.Read(buffer, 0, buffer.Length)
                    If bytes = 0 Then Exit Do
                    If memoria.Length + bytes > 65536 Then Throw New InvalidDataException("La respuesta del servicio es demasiado grande. Consulte a soporte antes de repetir la solicitud.")
                    memoria.Write(buffer, 0, bytes)
                Loop
                Return Encoding.UTF8.GetString(memoria.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The root must be a JSON object with a Boolean "ok", even for errors. A non-2xx status or
    ''' a false "ok" becomes ListaBlancaError. Otherwise every field of "data" is checked, and
    ''' any malformed part throws the generic exception from RespuestaInvalida.
    ''' </summary>
    Friend Shared Function InterpretarRespuesta(status As Integer, json As String, passport As String) As ListaBlancaResultado
        Dim serializer As New JavaScriptSerializer()
        serializer.MaxJsonLength = 65536
        serializer.RecursionLimit = 16
        Dim root As Dictionary(Of String, Object) = Nothing
        Try
            ' A JSON object deserializes to a Dictionary. Arrays and scalars become Nothing
            ' through TryCast and are rejected below.
            root = TryCast(serializer.DeserializeObject(json), Dictionary(Of String, Object))
        Catch ex As ArgumentException
            Throw RespuestaInvalida()
        Catch ex As InvalidOperationException
            Throw RespuestaInvalida()
        End Try
        If root Is Nothing OrElse Not root.ContainsKey("ok") OrElse TypeOf root("ok") IsNot Boolean Then Throw RespuestaInvalida()
        If status < 200 OrElse status >= 300 OrElse Not CBool(root("ok")) Then
            ' A missing or non-string code or message falls back to a default. A code longer
            ' than 80 characters, or a message that is empty or longer than 500, counts as
            ' malformed.
            Dim code As String = If(root.ContainsKey("code") AndAlso TypeOf root("code") Is String, CStr(root("code")), "SERVICIO_NO_DISPONIBLE")
            Dim message As String = If(root.ContainsKey("message") AndAlso TypeOf root("message") Is String, CStr(root("message")), "No se pudo completar la solicitud.")
            If code.Length > 80 OrElse message.Length = 0 OrElse message.Length > 500 Then Throw RespuestaInvalida()
            Throw New ListaBlancaError(code, message, status)
        End If
        If Not root.ContainsKey("data") Then Throw RespuestaInvalida()
        Dim data As Dictionary(Of String, Object) = TryCast(root("data"), Dictionary(Of String, Object))
        If data Is Nothing Then Throw RespuestaInvalida()

        Dim responsePassport As String = Texto(data, "pasaporte")
        ' The echoed passport must equal the normalized one exactly, including case.
        If responsePassport <> NormalizarPasaporte(passport) Then Throw RespuestaInvalida()
        ' The returned IP must pass the same public-IPv4 rules as the local lookup.
        Dim ip As String = IpPublica.InterpretarRespuesta(Texto(data, "ip_publica"))
        Dim rango As String = Texto(data, "ip_rango").Trim()
        ValidarRango(rango, ip)
        Dim destination As String = Texto(data, "ip_srv_destino")
        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(destination, address) OrElse address.AddressFamily <> AddressFamily.InterNetwork OrElse address.ToString() <> destination Then Throw RespuestaInvalida()
        ' JavaScriptSerializer turns a small JSON integer into Integer, so "estado" must be
        ' the literal 0; 0.0 or "0" fails.
        If Not data.ContainsKey("estado") OrElse TypeOf data("estado") IsNot Integer OrElse CInt(data("estado")) <> 0 Then Throw RespuestaInvalida()
        Dim fecha As String = Texto(data, "fecha_web")
        Dim timestamp As DateTime
        ' The date is only checked against the yyyy-MM-dd HH:mm:ss pattern. The result keeps
        ' the original text.
        If Not DateTime.TryParseExact(fecha, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, timestamp) Then Throw RespuestaInvalida()
        Return New ListaBlancaResultado(responsePassport, ip, rango, destination, fecha)
    End Function

    ''' <summary>
    ''' Returns a required string field of at most 100 characters. A missing field, a different
    ''' type or a longer string counts as malformed.
    ''' </summary>
    Private Shared Function Texto(data As Dictionary(Of String, Object), key As String) As String
        If Not data.ContainsKey(key) OrElse TypeOf data(key) IsNot String OrElse CStr(data(key)).Length > 100 Then Throw RespuestaInvalida()
        Return CStr(data(key))
    End Function

    Private Shared Sub ValidarRango(range As String, ip As String)
        Dim partes() As String = range.Split(New Char() {"/"c})
        Dim prefix As Integer
        Dim network As IPAddress = Nothing
        If range.Length > 20 OrElse partes.Length <> 2 OrElse Not Integer.TryParse(partes(1), prefix) OrElse
                prefix < 0 OrElse prefix > 32 OrElse Not IPAddress.TryParse(partes(0), network) OrElse
                network.AddressFamily <> AddressFamily.InterNetwork OrElse network.ToString() <> partes(0) Then
            Throw RespuestaInvalida()
        End If
        ' ULong keeps prefix 0 from overflowing, since the size is then 2^32.
        Dim tamano As ULong = 1UL << (32 - prefix)
        Dim inicio As ULong = NumeroIPv4(network)
        Dim numeroIp As ULong = NumeroIPv4(IPAddress.Parse(ip))
        If inicio Mod tamano <> 0 OrElse numeroIp < inicio OrElse numeroIp - inicio >= tamano Then Throw RespuestaInvalida()
    End Sub

    Private Shared Function NumeroIPv4(ip As IPAddress) As ULong
        Dim octetos() As Byte = ip.GetAddressBytes()
        Return CULng(octetos(0)) * 16777216UL + CULng(octetos(1)) * 65536UL + CULng(octetos(2)) * 256UL + CULng(octetos(3))
    End Function

    ''' <summary>
    ''' Creates a new exception on each call, so each Throw gets its own stack trace.
    ''' </summary>
    Private Shared Function RespuestaInvalida() As InvalidDataException
        Return New InvalidDataException("El servicio no devolvió una confirmación válida. Consulte a soporte antes de repetir la solicitud.")
    End Function
End Class
