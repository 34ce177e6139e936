Imports System.IO
Imports System.Net
Imports System.Net.Cache

''' <summary>
''' Reaches the files of the download server: the base, the connection file, the libraries and
''' the modules. Remote paths are written with backslashes, as in Form1.
''' </summary>
Friend Module DescargasWeb

    Private ReadOnly BaseUri As New Uri("https://updates.example/files/")

    ''' <summary>
    ''' What the server says of a file: Last-Modified in UTC, or Date.MinValue when it gives none,
    ''' and the length, or -1 when it gives none.
    ''' </summary>
    Friend Class InfoRemota
        Friend ReadOnly ModifiedUtc As Date
        Friend ReadOnly Size As Long

        Friend Sub New(modified As Date, length As Long)
            ModifiedUtc = modified
            Size = length
        End Sub
    End Class

    Friend Function Direccion(remotePath As String) As Uri
        Return New Uri(BaseUri, remotePath.Replace("\"c, "/"c))
    End Function

    ''' <summary>
    ''' Redirects are not followed and nothing is cached, as in the other requests of SynoNor.
    ''' </summary>
    Private Function Solicitud(remotePath As String, method As String) As HttpWebRequest
        Dim request = DirectCast(WebRequest.Create(Direccion(remotePath)), HttpWebRequest)
        request.Method = method
        request.AllowAutoRedirect = False
        request.Timeout = 15000
        request.ReadWriteTimeout = 15000
        request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
        Return request
    End Function

    ''' <summary>
    ''' Nothing when the file can't be reached: no connection, not found or any other status
    ''' than OK.
    ''' </summary>
    Friend Function Consultar(remotePath As String) As InfoRemota
        Try
            Using response = DirectCast(Solicitud(remotePath, "HEAD").GetResponse(), HttpWebResponse)
                If response.StatusCode <> HttpStatusCode.OK Then Return Nothing
                Dim modified = If(String.IsNullOrEmpty(response.Headers(HttpResponseHeader.LastModified)), Date.MinValue, response.LastModified.ToUniversalTime())
                Return New InfoRemota(modified, response.ContentLength)
            End Using
        Catch ex As WebException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Downloads into a part file beside outputPath, reporting the percentage when the length is
    ''' known. On cancel the part file is removed and the result is False; an error throws. Only a
    ''' complete download replaces outputPath, after moving the file there to backupPath.
    ''' </summary>
    Friend Function Descargar(remotePath As String, outputPath As String, backupPath As String,
                              cancelled As Func(Of Boolean), progress As Action(Of Integer)) As Boolean
        Dim partPath = outputPath & ".part"
        Dim completed = False
        Try
            Using response = DirectCast(Solicitud(remotePath, "GET").GetResponse(), HttpWebResponse)
                If response.StatusCode <> HttpStatusCode.OK Then Throw New IOException("El servidor respondió " & CInt(response.StatusCode) & " para " & Direccion(remotePath).AbsoluteUri)
                Using stream = response.GetResponseStream()
                    Using file As New FileStream(partPath, FileMode.Create)
                        Dim buffer(65535) As Byte
                        Dim received As Long = 0
                        Do
                            If cancelled() Then Return False
                            Dim read = stream.Read(buffer, 0, buffer.Length)
                            If read = 0 Then Exit Do
                            file.Write(buffer, 0, read)
                            received += read
                            If response.ContentLength > 0 Then progress(CInt(Math.Min(100, received * 100 \ response.ContentLength)))
                        Loop
                        If response.ContentLength >= 0 AndAlso received <> response.ContentLength Then Throw New IOException("Descarga incompleta: " & Direccion(remotePath).AbsoluteUri)
                    End Using
                End Using
            End Using
            If backupPath IsNot Nothing AndAlso File.Exists(outputPath) Then
                Directory.CreateDirectory(Path.GetDirectoryName(backupPath))
                File.Move(outputPath, backupPath)
            End If
            If File.Exists(outputPath) Then File.Delete(outputPath)
            File.Move(partPath, outputPath)
            completed = True
            Return True
        Finally
            If Not completed AndAlso File.Exists(partPath) Then File.Delete(partPath)
        End Try
    End Function
End Module
