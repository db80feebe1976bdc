Imports System.IO
Imports System.Net
Imports System.Xml
Imports Microsoft.Deployment.WindowsInstaller


''' <summary>
''' Form that, when run without a debugger, hides itself and asks a web service whether the
''' installed product needs an update, installing it if so; on first run it writes the settings file
''' and downloads images instead, then closes.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Without a debugger the update starts at load with no click; under a debugger nothing runs
    ''' until Button1 is pressed.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Debugger.IsAttached = False Then
            Button1_Click(Nothing, Nothing)
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try


            If Debugger.IsAttached = False Then
                Hide()
                Visible = False
                Opacity = 0
                ShowInTaskbar = False
            End If

            Dim iniText As String = String.Empty
            Dim infFile As New FileInfo("C:\ProgramData\SoftCRMaS\SoftCRMData.ini")
            Dim webServiceServer = "http://www.updates.example/"
            If infFile.Exists = True Then
                iniText = My.Computer.FileSystem.ReadAllText("C:\ProgramData\SoftCRMaS\SoftCRMData.ini", System.Text.Encoding.ASCII)

                Dim pomList = iniText.Split({vbCr, vbLf}, System.StringSplitOptions.RemoveEmptyEntries).ToList
                If pomList.Count > 1 Then
                    Dim pomSW = pomList(1).Split("="c)
                    If pomSW.Count > 1 Then
                        webServiceServer = pomSW(1)
                    End If
                End If

                pomList = Nothing
                ' Under a debugger a local server replaces the configured one; otherwise "cms/" is
                ' appended, so the stored value needs a trailing slash.
                If Debugger.IsAttached = True Then
                    webServiceServer = "http://localhost:1519/"
                Else
                    webServiceServer = webServiceServer & "cms/"
                End If

                Dim Enk = New Enkripcija
                Dim postData = String.Empty
                Dim buildVersion = String.Empty
                Dim buildID = String.Empty


                ' If several installed products match the name, the last one enumerated wins; if
                ' none match, an empty checkValue is sent.
                For Each product In ProductInstallation.AllProducts.Where(Function(installedProduct) installedProduct.ProductName = "SoftCRM")
                    buildVersion = product.ProductVersion.ToString
                    buildID = product.ProductCode

                Next


                ' Both values are URL-escaped because the body is form-urlencoded; parmKey carries
                ' the current tick count passed through Enk.Encrypt.
                postData = String.Format("parmKey={0}&checkValue={1}", System.Uri.EscapeDataString(Enk.Encrypt(DateAndTime.Now.Ticks.ToString())), System.Uri.EscapeDataString(buildVersion))
                Dim pBuffer As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                Enk = Nothing
                Dim webReqObj As HttpWebRequest = DirectCast(WebRequest.Create(webServiceServer & "InstalUpdate.asmx/CheckVersion"), HttpWebRequest)
                webReqObj.Method = "POST"
                webReqObj.ContentType = "application/x-www-form-urlencoded"
                ' ContentLength must match the UTF-8 byte count written to the request stream
                ' below.
                webReqObj.ContentLength = pBuffer.Length
                webReqObj.Accept = "text/xml"

                Dim dataStream As Stream = webReqObj.GetRequestStream()
                dataStream.Write(pBuffer, 0, pBuffer.Length)
                dataStream.Close()
                Dim webResp As HttpWebResponse = Nothing
                ' A WebException such as an HTTP error status is logged here and leaves webResp
                ' Nothing, so Exit Try skips straight to Me.Close without a second log entry.
                Try
                    webResp = DirectCast(webReqObj.GetResponse(), HttpWebResponse)
                Catch ex As WebException
                    WriteErr2Log(ex, False)
                End Try
                If webResp Is Nothing Then Exit Try

                Dim readStream = New StreamReader(webResp.GetResponseStream())
                Dim xmlResp = New XmlDocument()
                xmlResp.LoadXml(readStream.ReadToEnd())
                readStream.Close()
                Dim retValue As Boolean = False
                ' Only text in the response's last node that parses as True starts the update;
                ' False or unparseable text leaves everything untouched.
                If [Boolean].TryParse(xmlResp.LastChild.InnerText, retValue) Then
                    If retValue = True Then
                        Dim softWasClosed = False
                        ' Running instances are killed before installing, and softWasClosed
                        ' records whether to relaunch one afterwards.
                        For Each item As Process In Process.GetProcessesByName("SoftCRMAs")
                            item.Kill()
                            softWasClosed = True
                        Next
                        ' The old MSI is deleted first because My.Computer.Network.DownloadFile
                        ' does not overwrite by default and would throw on an existing file.
                        Dim MsiFile As New FileInfo("C:\ProgramData\SoftCRMaS\SoftCRMSetup.msi")
                        If MsiFile.Exists Then
                            MsiFile.Delete()
                        End If
                        MsiFile = Nothing
                        My.Computer.Network.DownloadFile(webServiceServer & "Installwpf/SoftCRMSetup.msi", "C:\ProgramData\SoftCRMaS\SoftCRMSetup.msi")

                        Installer.InstallProduct("C:\ProgramData\SoftCRMaS\SoftCRMSetup.msi", "")
                        Threading.Thread.Sleep(1234)
                        If softWasClosed Then
                            ' Relaunch happens only when an instance was killed, using the x86
                            ' Program Files folder.
                            System.Diagnostics.Process.Start(Environment.ExpandEnvironmentVariables("%ProgramFiles(x86)%") & "\SoftCRM\SoftCRMaS.exe")
                        End If

                    End If
                End If
            Else
                ' No settings file yet: create the folder and file, storing the default server
                ' before "cms/" is appended so later reads append it the same way.
                Dim SoftCRMaSDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                SoftCRMaSDir = SoftCRMaSDir & "\SoftCRMaS"

                Dim infDir As New DirectoryInfo(SoftCRMaSDir)
                If infDir.Exists = False Then
                    infDir.Create()
                End If
                infDir = Nothing

                ' FileInfo.Create creates or truncates the file; the trailing blank line is
                ' dropped again when the file is read.
                Dim fs = infFile.Create()
                Dim contents = "[SoftCRMaS]" & vbCrLf
                contents &= "WebServiceServer=" & webServiceServer & vbCrLf & vbCrLf
                Dim ascii As Byte() = System.Text.Encoding.ASCII.GetBytes(contents)
                fs.Write(ascii, 0, ascii.Count())
                fs.Close()
                fs.Dispose()

                If Debugger.IsAttached = True Then
                    webServiceServer = "http://localhost:1519/"
                Else
                    webServiceServer = webServiceServer & "cms/"
                End If

                ' WebClient.DownloadFile overwrites existing images, so no delete is needed here.
                Using webClObj As WebClient = New WebClient()
                    webClObj.DownloadFile(webServiceServer & "Installwpf/main_bkg_1.png", "C:\ProgramData\SoftCRMaS\main_bkg.png")
                    webClObj.DownloadFile(webServiceServer & "Installwpf/soft-crm-logo2.png", "C:\ProgramData\SoftCRMaS\soft-crm-logo.png")
                End Using

            End If
        Catch ex As Exception
            ' Any failure not handled above ends here; the form is closed afterwards in either
            ' case.
            WriteErr2Log(ex, False)
        End Try

        Me.Close()
    End Sub


    ''' <summary>
    ''' Builds one entry, a time-stamped header plus one "Error" line per stack trace line, and
    ''' appends it to err_log.txt, creating the file when absent.
    ''' </summary>
    Public Sub WriteErr2Log(ByRef myErr As Exception, nekaj As Boolean)
        Dim fs As StreamWriter

        Dim error_log As String = vbNullString


        Dim errorSt() As String
        Dim lineSt As String = vbNullString
        Dim vNow As DateTime = Now
        ' With an inner exception only its message is logged, without Source, while the stack
        ' trace still comes from the outer exception.
        If myErr.InnerException Is Nothing Then
            error_log = vNow.ToString("dd.MM.yyyy HH:mm") & " " & myErr.Message & "/" & myErr.Source & vbCrLf
        Else
            error_log = vNow.ToString("dd.MM.yyyy HH:mm") & " " & myErr.InnerException.Message & vbCrLf
        End If
        If String.IsNullOrEmpty(myErr.StackTrace) Then
            errorSt = {String.Empty}
        Else
            ' Splitting on CR and LF separately leaves an empty element between each CR LF pair,
            ' which is written as an "Error" line with no text.
            errorSt = myErr.StackTrace.Split(New Char() {vbCr, vbLf})
        End If

        For Each lineSt In errorSt
            error_log = error_log & vNow.ToString("dd.MM.yyyy HH:mm") & " Error " & lineSt.Replace(vbCr, "").Trim & vbCrLf
        Next
        Dim dirLocAll As String = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
        ' 11 is the length of "\SoftCRMaS\", so the cut keeps its trailing backslash, e.g.
        ' "C:\ProgramData\SoftCRMaS\X\1.0" becomes "C:\ProgramData\SoftCRMaS\".
        If dirLocAll.Contains("\SoftCRMaS\") Then
            dirLocAll = dirLocAll.Substring(0, dirLocAll.IndexOf("\SoftCRMaS\") + 11)
        End If
        Dim infFile As New FileInfo(dirLocAll & "err_log.txt")

        ' Append mode keeps earlier entries; a missing file is created fresh.
        If infFile.Exists Then
            fs = New StreamWriter(dirLocAll & "err_log.txt", True)
        Else
            fs = New StreamWriter(dirLocAll & "err_log.txt", False)
        End If
        fs.WriteLine(error_log)
        fs.Close()

        fs.Dispose()
        infFile = Nothing

    End Sub

End Class
