Imports System.Net
Imports System.Net.Cache
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.IO
Imports System.Text

''' <summary>
''' Looks up the public IPv4 address once on a BackgroundWorker and shows it in the label. A
''' value pushed through ActualizarDireccion wins over a lookup still running.
''' </summary>
Friend Class IpPublica
    Implements IDisposable

    Private ReadOnly destination As Label
    Private WithEvents worker As New BackgroundWorker()
    Private disposed As Boolean
    Private started As Boolean
    Private current As String
    ''' <summary>
    ''' Set by ActualizarDireccion; once it is set, Completar discards a late worker result.
    ''' </summary>
    Private updated As Boolean

    Friend ReadOnly Property DireccionActual As String
        Get
            Return current
        End Get
    End Property

    Friend Sub New(label As Label)
        destination = label
    End Sub

    ''' <summary>
    ''' Only the first call starts a lookup; later calls, and calls after Dispose, do nothing.
    ''' </summary>
    Friend Sub Iniciar()
        If started OrElse disposed Then Return
        started = True
        Consultar()
    End Sub

    Private Sub Consultar()
        If disposed OrElse worker.IsBusy Then Return
        worker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread, so it must not touch the label. An exception thrown here reaches
    ''' Completar as e.Error.
    ''' </summary>
    Private Sub Descargar(sender As Object, e As DoWorkEventArgs) Handles worker.DoWork
        e.Result = ConsultarDireccion()
    End Sub

    ''' <summary>
    ''' Runs on the thread that started the worker, so it may set the label. It does nothing
    ''' after Dispose, after a manual update, or while the label is being torn down. On error it
    ''' clears the address and shows a placeholder text.
    ''' </summary>
    Private Sub Completar(sender As Object, e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        If disposed OrElse updated OrElse destination.IsDisposed OrElse destination.Disposing Then Return
        If e.Error IsNot Nothing Then
            current = Nothing
            destination.Text = "IP no disponible"
        Else
            current = CStr(e.Result)
            destination.Text = current
        End If
    End Sub

    Friend Sub ActualizarDireccion(value As String)
        If disposed OrElse destination.IsDisposed OrElse destination.Disposing Then Return
        ' Validation comes first, so an invalid value throws and leaves the label, the address
        ' and the flags unchanged.
        Dim direccion As String = InterpretarRespuesta(value)
        updated = True
        started = True
        current = direccion
        destination.Text = direccion
        ' Repaints the label at once instead of waiting for the message loop.
        destination.Refresh()
    End Sub

    ''' <summary>
    ''' Blocking request with 5-second timeouts and no caching. Redirects are not followed, so a
    ''' redirect status fails the OK check.
    ''' </summary>
    Friend Shared Function ConsultarDireccion() As String
        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create("https://api.ipify.org/"), HttpWebRequest)
        request.AllowAutoRedirect = False
        request.Timeout = 5000
        request.ReadWriteTimeout = 5000
        request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)

        Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            If response.StatusCode <> HttpStatusCode.OK Then Throw New InvalidDataException("No se pudo consultar la IP pública.")

            Using reader As New StreamReader(response.GetResponseStream(), Encoding.ASCII)
                ' The array holds 65 characters. A read that fills it means the body is at
                ' least 65 long, so at most 64 characters are accepted.
                Dim buffer(64) As Char
                Dim longitud As Integer = reader.ReadBlock(buffer, 0, buffer.Length)
                If longitud = buffer.Length Then Throw New InvalidDataException("La respuesta de IP pública es demasiado larga.")
                Return InterpretarRespuesta(New String(buffer, 0, longitud))
            End Using
        End Using
    End Function

    Friend Shared Function InterpretarRespuesta(value As String) As String
        Dim ip As String = value.Trim()
        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(ip, address) OrElse address.AddressFamily <> AddressFamily.InterNetwork OrElse Not address.ToString() = ip Then
            Throw New InvalidDataException("La respuesta no contiene una dirección IPv4 válida.")
        End If

        Dim octetos() As Byte = address.GetAddressBytes()
        If IPAddress.IsLoopback(address) OrElse octetos(0) = 0 OrElse octetos(0) >= 224 OrElse
                octetos(0) = 10 OrElse (octetos(0) = 172 AndAlso octetos(1) >= 16 AndAlso octetos(1) <= 31) OrElse
                (octetos(0) = 192 AndAlso octetos(1) = 168) OrElse (octetos(0) = 169 AndAlso octetos(1) = 254) Then
            Throw New InvalidDataException("La respuesta no contiene una IP pública.")
        End If
        Return ip
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If disposed Then Return
        ' Set before the worker is disposed, so a completion that arrives later is ignored.
        disposed = True
        worker.Dispose()
    End Sub
End Class
