' Working replacement of SoftCRM's update service, which can't be had here. Started as
' UpdateServer PORT FOLDER, it answers InstalUpdate.asmx/CheckVersion against the stand-in package
' FOLDER/cms/Installwpf/SoftCRMSetup.msi (a line ProductCode;ProductName;ProductVersion, as
' stubs/WindowsInstaller reads it) and serves the files under FOLDER. Its prefix http://+:PORT/ also
' takes requests sent to it as an HTTP proxy.
Imports System.IO
Imports System.Net

Module UpdateServer

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://+:" & args(0) & "/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context.Request, context.Response, args(1))
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(request As HttpListenerRequest, response As HttpListenerResponse, folder As String)
        Dim body As Byte()
        If request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath.EndsWith("/cms/InstalUpdate.asmx/CheckVersion") Then
            Dim form = System.Web.HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
            Dim ticks As Long
            If Not Long.TryParse(New Enkripcija().Decrypt(form("parmKey")), ticks) Then
                response.StatusCode = 500
                Return
            End If
            Dim package = File.ReadAllText(Path.Combine(folder, "cms", "Installwpf", "SoftCRMSetup.msi")).Trim.Split(";"c)
            Dim installed As Version = Nothing
            Dim newer = Not Version.TryParse(form("checkValue"), installed) OrElse installed < New Version(package(2))
            response.ContentType = "text/xml; charset=utf-8"
            body = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><boolean xmlns=""http://tempuri.org/"">" & newer.ToString.ToLower & "</boolean>")
        Else
            Dim served = Path.Combine(folder, request.Url.AbsolutePath.TrimStart("/"c))
            If request.HttpMethod <> "GET" OrElse Not File.Exists(served) Then
                response.StatusCode = 404
                Return
            End If
            body = File.ReadAllBytes(served)
        End If
        response.OutputStream.Write(body, 0, body.Length)
    End Sub

End Module
