''' <summary>
''' Checks UploadFilesToRemoteUrl against a one-shot local HttpListener. A background task serves
''' exactly one request, captures its body and answers "stored". The test then asserts that the
''' multipart body holds the product form field and both files under the audit_file field name.
''' </summary>
Public Class UploadTests
    <Fact>
    Public Sub UploadSendsFormFieldAndEachFile()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        File.WriteAllText(Path.Combine(folder, "a.csv"), "first file")
        File.WriteAllText(Path.Combine(folder, "b.csv"), "second file")
        ' Binding to port 0 lets the system pick a free port. It is read and then released so
        ' HttpListener can take it.
        Dim port As New Sockets.TcpListener(IPAddress.Loopback, 0)
        port.Start()
        Dim url = "http://localhost:" & CType(port.LocalEndpoint, IPEndPoint).Port & "/"
        port.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            ' GetContext blocks until a request arrives, so it runs on a task while this thread
            ' makes the upload call.
            Dim received = Task.Run(Function()
                                        Dim context = listener.GetContext()
                                        Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
                                        Dim answer = Text.Encoding.UTF8.GetBytes("stored")
                                        context.Response.OutputStream.Write(answer, 0, answer.Length)
                                        context.Response.Close()
                                        Return body
                                    End Function)
            Dim dataLayer As New WebinstallerDemo_datalayer.WebinstallerDemo_datalayer("RPOS7")
            Assert.Equal("stored", dataLayer.UploadFilesToRemoteUrl(url, {Path.Combine(folder, "a.csv"), Path.Combine(folder, "b.csv")},
                                                                  New Specialized.NameValueCollection From {{"product", "RPOS7"}}))
            ' Each file part is expected with Content-Type application/zip, even for CSV content,
            ' and with a CRLF after the file text.
            Dim fileHeader = "name=""audit_file""; filename=""{0}""" & vbCrLf & "Content-Type: application/zip" & vbCrLf & vbCrLf & "{1}" & vbCrLf
            Assert.Contains("name=""product"";" & vbCrLf & vbCrLf & "RPOS7" & vbCrLf, received.Result)
            Assert.Contains(String.Format(fileHeader, "a.csv", "first file"), received.Result)
            Assert.Contains(String.Format(fileHeader, "b.csv", "second file"), received.Result)
        End Using
        ' The folder is deleted only after the listener is disposed and both files have been sent.
        Directory.Delete(folder, True)
    End Sub
End Class
