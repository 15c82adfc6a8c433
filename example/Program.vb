'Usage: dotnet run --project example -- PRODUCT FROM TO OUTPUT.csv [UPLOAD_URL]
Module Program
    Sub Main(args As String())
        Dim dataLayer As New WebinstallerDemo_datalayer.WebinstallerDemo_datalayer(args(0))
        Console.WriteLine(dataLayer.getAuditlog("example", args(3), args(0), args(1), args(2)))
        If args.Length > 4 Then
            Console.WriteLine(dataLayer.UploadFilesToRemoteUrl(args(4), {args(3)}, New Specialized.NameValueCollection From {{"product", args(0)}}))
        End If
    End Sub
End Module
