''' <summary>
''' End-to-end check of photo upload: it records the existing .jpg files in src/privado/fotos, runs
''' the root start script, waits for port 8080, then posts one random body twice. It expects exactly
''' two new files, each byte-identical to the body.
''' </summary>
Public Class SubirFotoTest
    <Fact>
    Public Sub PostedPhotoIsSavedUnderFotos()
        Dim root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
        Dim fotos As String = Path.Combine(root, "src/privado/fotos")
        Dim before As String() = Directory.GetFiles(fotos, "*.jpg")
        Dim server As Process = Process.Start(Path.Combine(root, "start"))
        ' VB array bounds are inclusive, so this holds 100,000 bytes.
        Dim photo(99999) As Byte
        Random.Shared.NextBytes(photo)
        Try
            Using client As New HttpClient()
                Dim ready As Boolean = False
                For i As Integer = 1 To 60
                    Try
                        ' Connection failures surface through .Result as AggregateException and
                        ' count as not ready, as does BadGateway; this allows up to 60 one-second
                        ' tries.
                        ready = client.GetAsync("http://127.0.0.1:8080/").Result.StatusCode <> Net.HttpStatusCode.BadGateway
                    Catch ex As AggregateException
                    End Try
                    If ready Then Exit For
                    Threading.Thread.Sleep(1000)
                Next
                Dim body As New ByteArrayContent(photo)
                body.Headers.ContentType = New Headers.MediaTypeHeaderValue("image/jpeg")
                ' Two uploads within the same second each get their own file.
                For i As Integer = 1 To 2
                    Dim response = client.PostAsync("http://127.0.0.1:8080/subirfoto.aspx", body).Result
                    Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
                Next
            End Using
            ' Except matches full paths, so only files absent from the earlier snapshot count.
            Dim added As String() = Directory.GetFiles(fotos, "*.jpg").Except(before).ToArray()
            Assert.Equal(2, added.Length)
            Assert.All(added, Sub(f) Assert.Equal(photo, File.ReadAllBytes(f)))
        Finally
            ' Kill(True) also ends processes started by the script.
            server.Kill(True)
        End Try
    End Sub
End Class
