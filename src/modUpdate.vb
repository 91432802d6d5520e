' Checks a web endpoint for a newer release of the running program and, with the user's consent,
' downloads the installer, verifies its hash, zips a backup of the install folder, launches the
' installer and exits. ThreadUpdate runs on a worker thread. An automatic pass only shows a tray
' balloon. A click on that balloon within a minute starts a second pass with bManual set, which
' asks for confirmation and then installs. All UI work is marshalled to the FrmMain found by
' ResolveMainForm. Http_Request turns every failure into a string starting with "ERR" instead of
' throwing, and requests to the trusted domain go through a client with a custom certificate
' check.
Imports System.IO
Imports System.Net
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports GalriLia.UI

Module modUpdate

    ''' <summary>
    ''' Sent as the p query value, so the server can tell which program is asking.
    ''' </summary>
    Public Program_id As Integer

    Public Const CompanyUrl As String = "https://www.vendor.example/"
    ''' <summary>
    ''' Timeout for each single attempt in Http_Request, not for all retries together.
    ''' </summary>
    Private Const RequestTimeOutMs As Integer = 15000
    Private Const MaxRetries As Integer = 3
    Private Const trustedIssuer_zendedor As String = "Let's Encrypt"
    Private Const trustedDomain_zendedor As String = "vendor.example"

    ''' <summary>
    ''' Set by the caller before a worker thread is started and cleared in ThreadUpdate's Finally,
    ''' so only one update pass runs at a time.
    ''' </summary>
    Public bUpdating As Boolean = False
    ''' <summary>
    ''' True when the user is driving the pass. It routes messages to dialog boxes instead of
    ''' balloons and allows installing.
    ''' </summary>
    Public bManual As Boolean = False

    Private UpdateForm As FrmMain = Nothing
    Private ToastClickHooked As Boolean = False
    ''' <summary>
    ''' Date.MinValue means no update offer is pending. Any balloon click then falls outside
    ''' ToastClickWindow and is ignored.
    ''' </summary>
    Private UpdateOfferShownUtc As DateTime = Date.MinValue
    Private ReadOnly ToastClickWindow As TimeSpan = TimeSpan.FromMinutes(1)

    ''' <summary>
    ''' Holds the fields parsed from the server's key=value answer. Every string starts empty, so a
    ''' missing key never yields Nothing.
    ''' </summary>
    Private Class UpdateInfo
        Public Name As String = ""
        Public Version As String = ""
        Public [Date] As String = ""
        Public Url As String = ""
        Public DownUrl As String = ""
        Public MD5 As String = ""
        Public Beta As Boolean = False
        Public UpdateNeeded As Boolean = False
    End Class

    Public Sub ThreadUpdate()

        ' Runs first so the balloon click handler is attached and every message below has a form
        ' to marshal to.
        ResolveMainForm()

        Try
            If My.Computer.Network.IsAvailable = False Then
                ShowMessage("CHK: No network available", "Vendor Updater", MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim sResponse As String = Http_Request("https://www.vendor.example/prg_update.php?p=" & Program_id & "&RAW&v=" & Uri.EscapeDataString(VersionX(True)))

            If String.IsNullOrWhiteSpace(sResponse) Then
                ShowMessage("No answer from the update server", "Vendor Updater", MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' Http_Request reports failures as text, so this prefix test is how transport errors
            ' are told apart from real answers.
            If sResponse.StartsWith("ERR", StringComparison.OrdinalIgnoreCase) Then
                Logging.DumpStringTofile(New Exception("Update answer"), sResponse)
                ShowMessage(sResponse, "Vendor Updater: website error", MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim info As UpdateInfo = ParseUpdateInfo(sResponse)
            If info Is Nothing Then
                Logging.DumpStringTofile(New Exception("Update answer"), sResponse)
                ShowMessage("No valid response, check logbook", "Vendor Updater", MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Rejects answers meant for another program before anything is offered or installed.
            If Not String.Equals(info.Name, ProductTitle, StringComparison.OrdinalIgnoreCase) Then
                ShowMessage("CHK: Program names aren't correct", "Vendor Updater", MessageBoxIcon.Warning)
                Exit Sub
            End If

            If Not info.UpdateNeeded Then
                If bManual Then
                    ShowMessage("No update needed", "Vendor Updater", MessageBoxIcon.Information)
                End If
                Exit Sub
            End If

            ' The automatic pass stops here. It records the offer time and shows a balloon, and
            ' UpdateToast_Clicked later starts the manual pass that continues below.
            If Not bManual Then
                UpdateOfferShownUtc = Date.UtcNow
                ShowToast("Vendor Updater", "Version " & info.Version & If(info.Beta, " (beta)", "") & " is available." & Environment.NewLine & "Click here to install it.", ToolTipIcon.Info)
                Exit Sub
            End If

            Dim result As DialogResult = AskQuestion("Updating to " & info.Version & If(info.Beta, Environment.NewLine & "!!!This is a beta version, it can be funky!!!", ""), "Vendor Updater")

            If result <> DialogResult.OK Then Exit Sub

            ' Fixed name in the temp folder, so GetInstaller can reuse a file left by an earlier
            ' run if its hash still matches.
            Dim installerPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, ProductTitle & ".exe")

            ' The order matters: the tray icon is hidden and the backup is taken while the current
            ' files are still in place, and the log is closed before the installer starts and the
            ' application exits.
            If GetInstaller(installerPath, info) Then
                HideTrayIcon()
                BackupCurrentInstall()
                Logging.Close()
                RunInstaller(installerPath)
            End If

        Catch ex As Exception
            Logging.DumpStringTofile(ex, "ThreadUpdate")
            ShowMessage("ERR:" & ex.Message, "Vendor Updater", MessageBoxIcon.Error)
        Finally
            ' Runs on every exit path, including the early Exit Sub lines, so a later balloon
            ' click or check can start a new pass.
            bUpdating = False
            bManual = False
        End Try

    End Sub

    ''' <summary>
    ''' Expects text like "{program_name=X;program_version=2.1;update_needed=1}". Braces are
    ''' trimmed, the text is split on ';', and each pair is split at its first '='. Keys are
    ''' lower-cased, so PROGRAM_NAME also matches. Returns Nothing when the text is empty, when no
    ''' program_name key was seen, or when parsing throws.
    ''' </summary>
    Private Function ParseUpdateInfo(Raw As String) As UpdateInfo
        Try
            Dim Trimmed As String = Raw.Trim.Trim("{"c, "}"c).Trim
            If Trimmed.Length = 0 Then Return Nothing
            Dim info As New UpdateInfo
            Dim NameSeen As Boolean = False
            For Each pair As String In Trimmed.Split(";"c)
                Dim sep As Integer = pair.IndexOf("="c)
                ' A sep of -1 means the pair has no '=', and 0 means the key is empty. Both are
                ' skipped. Because only the first '=' splits the pair, a value such as "a=b" stays
                ' whole.
                If sep < 1 Then Continue For
                Dim key As String = pair.Substring(0, sep).Trim.Trim("{"c).Trim.ToLowerInvariant
                Dim value As String = pair.Substring(sep + 1).Trim.Trim("}"c).Trim
                Select Case key
                    Case "program_name" : info.Name = value : NameSeen = True
                    Case "program_version" : info.Version = value
                    Case "program_date" : info.Date = value
                    Case "program_url" : info.Url = value
                    Case "program_downurl" : info.DownUrl = value
                    Case "program_md5" : info.MD5 = value
                    Case "program_beta" : info.Beta = ParseBool(value)
                    Case "update_needed" : info.UpdateNeeded = ParseBool(value)
                End Select
            Next
            If Not NameSeen Then Return Nothing
            Return info
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only for "1", "true", "yes", "y", "on" or "-1", in any case and with surrounding
    ''' spaces. Anything else, including Nothing, is False, because concatenating "" turns Nothing
    ''' into an empty string.
    ''' </summary>
    Private Function ParseBool(Value As String) As Boolean
        Return (Value & "").Trim.ToLowerInvariant = "1" Or (Value & "").Trim.ToLowerInvariant = "true" Or (Value & "").Trim.ToLowerInvariant = "yes" Or (Value & "").Trim.ToLowerInvariant = "y" Or (Value & "").Trim.ToLowerInvariant = "on" Or (Value & "").Trim.ToLowerInvariant = "-1"
    End Function

    ''' <summary>
    ''' Returns True only when a file at InstallerPath matches Info.MD5, either a cached copy or a
    ''' fresh download. Every failure shows a message with the website offer and returns False.
    ''' </summary>
    Private Function GetInstaller(InstallerPath As String, Info As UpdateInfo) As Boolean
        If IO.File.Exists(InstallerPath) Then
            If HashMatches(InstallerPath, Info.MD5) Then Return True
            Try
                ' A stale or mismatching copy is removed so the download below starts clean. A
                ' failed delete is ignored, because FileMode.Create overwrites the file anyway.
                IO.File.Delete(InstallerPath)
            Catch ex As Exception
            End Try
        End If
        If Info.DownUrl.Length = 0 Then
            ShowMessage("The server did not say where to download the update", "Vendor Updater", MessageBoxIcon.Warning, True)
            Return False
        End If
        Try
            ' The download gets five minutes, far longer than the per-attempt timeout in
            ' Http_Request, because installers are large.
            Using cts As New CancellationTokenSource(TimeSpan.FromMinutes(5))
                ' Uses the certificate-checking client directly and builds the address as
                ' CompanyUrl plus the server's DownUrl, so DownUrl is treated as a path relative
                ' to that base. ResponseHeadersRead lets the body stream to disk instead of being
                ' buffered in memory.
                Using response = CompanyClient.SendAsync(New HttpRequestMessage(HttpMethod.Get, CompanyUrl & Info.DownUrl), HttpCompletionOption.ResponseHeadersRead, cts.Token).GetAwaiter().GetResult()
                    response.EnsureSuccessStatusCode()
                    Using s As IO.Stream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                        Using f As New IO.FileStream(InstallerPath, IO.FileMode.Create, IO.FileAccess.Write)
                            s.CopyTo(f)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "modUpdate::download")
            ShowMessage("Error when getting the update:" & Environment.NewLine & ex.Message, "Vendor Updater", MessageBoxIcon.Warning, True)
            Return False
        End Try
        ' Checked after the download as well. A blank MD5 from the server makes HashMatches return
        ' False, so such an update is never installed.
        If HashMatches(InstallerPath, Info.MD5) Then Return True
        ShowMessage("UPD_MD5: hashing not the same", "Vendor Updater", MessageBoxIcon.Warning, True)
        Return False
    End Function

    ''' <summary>
    ''' Compares the file's lower-case hex MD5 with the expected text, ignoring case and surrounding
    ''' spaces. Any read error counts as a mismatch.
    ''' </summary>
    Private Function HashMatches(FilePath As String, Expected As String) As Boolean
        If String.IsNullOrWhiteSpace(Expected) Then Return False
        Try
            Using s As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
                Return String.Equals(GetMD5FileHash(s), Expected.Trim, StringComparison.OrdinalIgnoreCase)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hides the icon before the application exits so the tray keeps no stale icon while the
    ''' installer runs.
    ''' </summary>
    Private Sub HideTrayIcon()
        Try
            If UpdateForm Is Nothing Then Exit Sub
            OnUiThread(Sub() UpdateForm.NotifyIcon1.Visible = False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the top-level files of the program folder into a "_zip" staging folder, zips that
    ''' folder into a backup archive in the program folder, and always removes the staging folder.
    ''' Failures are reported but do not stop the update.
    ''' </summary>
    Private Sub BackupCurrentInstall()
        Dim SourcePath As String = IO.Path.Combine(Application.StartupPath, "_zip")
        Dim BackupFile As String = IO.Path.Combine(Application.StartupPath, "TrayStreamer_backup.zip")
        Try
            If IO.Directory.Exists(SourcePath) Then IO.Directory.Delete(SourcePath, True)
            IO.Directory.CreateDirectory(SourcePath)
            For Each f In IO.Directory.GetFiles(Application.StartupPath)
                Dim FileOnly = IO.Path.GetFileName(f)
                ' Leaving out .zip files keeps earlier backup archives from being packed into the
                ' new one.
                If Not String.Equals(IO.Path.GetExtension(FileOnly), ".zip", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        ' A file that cannot be copied, for example one held open, is left out and
                        ' the backup goes on with the rest.
                        IO.File.Copy(f, IO.Path.Combine(SourcePath, FileOnly), True)
                    Catch ex As IO.IOException

                    End Try
                End If
            Next
            ' Deleted first, because ZipFile.CreateFromDirectory fails when the target archive
            ' already exists.
            If IO.File.Exists(BackupFile) Then IO.File.Delete(BackupFile)
            IO.Compression.ZipFile.CreateFromDirectory(SourcePath, BackupFile, IO.Compression.CompressionLevel.Optimal, False)
        Catch ex As Exception
            ShowMessage("ERR:" & ex.Message, "Vendor Updater:: zip backup", MessageBoxIcon.Error)
        Finally
            Try
                If IO.Directory.Exists(SourcePath) Then IO.Directory.Delete(SourcePath, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Starts the downloaded installer silently into the current program folder and then ends this
    ''' application, so the installer can replace its files.
    ''' </summary>
    Private Sub RunInstaller(InstallerPath As String)
        Try
            Process.Start(
            New ProcessStartInfo() With {.UseShellExecute = True,
                                     .FileName = InstallerPath,
                                     .Arguments = "/FORCECLOSEAPPLICATIONS /RESTARTAPPLICATIONS /SILENT /DIR=" & """" & Application.StartupPath & """"
            })
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "modUpdate::RunInstaller")
            ShowMessage("Could not start the installer: " & ex.Message, "Vendor Updater", MessageBoxIcon.Error)
            ' If the installer could not start, the application keeps running.
            Exit Sub
        End Try

        Try
            ' When this runs on the worker thread, the exit is posted to the form's thread with
            ' BeginInvoke. Any failure falls back to calling Application.Exit directly.
            If UpdateForm IsNot Nothing AndAlso UpdateForm.IsHandleCreated AndAlso UpdateForm.InvokeRequired Then
                Dim f As FrmMain = UpdateForm
                f.BeginInvoke(Sub() Application.Exit())
            Else
                Application.Exit()
            End If
        Catch
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the form again whenever none is cached or the cached one was disposed. The click
    ''' handler is attached only once, because ToastClickHooked guards against adding a second
    ''' handler that would start two passes per click.
    ''' </summary>
    Private Sub ResolveMainForm()
        Try
            If UpdateForm Is Nothing OrElse UpdateForm.IsDisposed Then
                UpdateForm = Application.OpenForms.OfType(Of FrmMain).FirstOrDefault
            End If
            If UpdateForm IsNot Nothing AndAlso Not ToastClickHooked Then
                AddHandler UpdateForm.NotifyIcon1.BalloonTipClicked, AddressOf UpdateToast_Clicked
                ToastClickHooked = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When bManual is False and a form exists, the message becomes a balloon and OfferWebsite is
    ''' ignored. Otherwise a message box is shown on the form's thread. With OfferWebsite set, it
    ''' asks Yes/No and opens the website on Yes.
    ''' </summary>
    Private Sub ShowMessage(Text As String, Title As String, Icon As MessageBoxIcon, Optional OfferWebsite As Boolean = False)
        If Not bManual AndAlso UpdateForm IsNot Nothing Then
            ShowToast(Title, Text, ToToolTipIcon(Icon))
            Exit Sub
        End If
        Try
            Dim finalText As String = Text
            If OfferWebsite Then
                finalText = Text & Environment.NewLine & Environment.NewLine & "Do you want to open the website to download the update yourself?"
                OnUiThread(Sub()
                    Dim q As DialogResult = MessageBox.Show(finalText, Title, MessageBoxButtons.YesNo, Icon, MessageBoxDefaultButton.Button1)
                    If q = DialogResult.Yes Then OpenWebsite()
                End Sub)
            Else
                OnUiThread(Sub() MessageBox.Show(Text, Title, MessageBoxButtons.OK, Icon))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OpenWebsite()
        Try
            ' Falls back to CompanyUrl when the public UpdateWebsiteUrl has been set blank.
            Dim webSite As String = If(String.IsNullOrWhiteSpace(UpdateWebsiteUrl), CompanyUrl, UpdateWebsiteUrl)
            Desktop.Open(webSite)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Without a form there is no tray icon, so the message is silently dropped. The balloon shows
    ''' for 5000 ms.
    ''' </summary>
    Private Sub ShowToast(Title As String, Text As String, Icon As ToolTipIcon)
        Try
            If UpdateForm Is Nothing Then Exit Sub
            OnUiThread(Sub() UpdateForm.NotifyIcon1.ShowBalloonTip(5000, Title, Text, Icon))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps message box icons onto the three balloon icons. Any other value gets no icon.
    ''' </summary>
    Private Function ToToolTipIcon(Icon As MessageBoxIcon) As ToolTipIcon
        Select Case Icon
            Case MessageBoxIcon.Error : Return ToolTipIcon.Error
            Case MessageBoxIcon.Warning : Return ToolTipIcon.Warning
            Case MessageBoxIcon.Information : Return ToolTipIcon.Info
            Case Else : Return ToolTipIcon.None
        End Select
    End Function

    ''' <summary>
    ''' A click counts only within one minute of the offer. For example, a click 45 s after the
    ''' offer starts a manual pass, and a click after 90 s is ignored. The timestamp is reset first,
    ''' so a second click on the same balloon does nothing.
    ''' </summary>
    Private Sub UpdateToast_Clicked(sender As Object, e As EventArgs)
        If Date.UtcNow - UpdateOfferShownUtc > ToastClickWindow Then Exit Sub
        UpdateOfferShownUtc = Date.MinValue
        If Not bUpdating Then
            bUpdating = True
            bManual = True
            ' A background thread, so a pending check or dialog does not keep the process alive
            ' when the application closes.
            Dim updateThread As New Thread(AddressOf ThreadUpdate)
            updateThread.IsBackground = True
            updateThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Invoke blocks until the UI thread has run the action. When no usable form exists, or the
    ''' caller is already on the UI thread, the action runs right here.
    ''' </summary>
    Private Sub OnUiThread(Action As Action)
        Dim f = UpdateForm
        If f IsNot Nothing AndAlso Not f.IsDisposed AndAlso f.IsHandleCreated AndAlso f.InvokeRequired Then
            f.Invoke(Action)
        Else
            Action.Invoke
        End If
    End Sub

    ''' <summary>
    ''' Same marshalling as OnUiThread, but it returns the button the user pressed. Any exception
    ''' returns Cancel, so ThreadUpdate stops instead of installing.
    ''' </summary>
    Private Function AskQuestion(Text As String, Title As String) As DialogResult
        Try
            Dim f = UpdateForm
            If f IsNot Nothing AndAlso Not f.IsDisposed AndAlso f.IsHandleCreated AndAlso f.InvokeRequired Then
                Return f.Invoke(New Func(Of DialogResult)(Function() MessageBox.Show(Text, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)))
            End If
            Return MessageBox.Show(Text, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

        Catch ex As Exception
            Return DialogResult.Cancel
        End Try
    End Function

    Private Function ProductTitle() As String
        Try : Return Application.ProductName : Catch ex As Exception : Return "TrayStreamer" : End Try
    End Function

    ''' <summary>
    ''' Shared by both clients, so cookies set by one are sent by the other. It must be declared
    ''' above the clients, because module field initializers run in textual order and BuildClient
    ''' reads it.
    ''' </summary>
    Private ReadOnly tempCookies As New Net.CookieContainer
    Private ReadOnly Utf8NoBom As New System.Text.UTF8Encoding(False)
    ''' <summary>
    ''' Holds the request URI of the last successful response from Http_Request.
    ''' </summary>
    Dim sResponseUrl As String = ""
    Friend ReadOnly GeneralClient As HttpClient = BuildClient(PinCertificate:=False)
    Private ReadOnly CompanyClient As HttpClient = BuildClient(PinCertificate:=True)
    Public UpdateWebsiteUrl As String = "https://www.vendor.example/"

    ''' <summary>
    ''' Performs a GET, a form POST (UseForm) or a multipart POST (aFile) and returns the body as
    ''' UTF-8 text. Every failure returns a string starting with "ERR" instead of throwing.
    ''' </summary>
    Public Function Http_Request(Uri As String, Optional Parameters As String = "", Optional UseForm As Boolean = False, Optional aFile As String = "") As String
        Const HttpMaxRetries As Integer = 3
        Try
            ' Parameters go into the query string only for a plain GET, for example "a.php" plus
            ' "x=1" gives "a.php?x=1", and "a.php?p=2" plus "x=1" gives "a.php?p=2&x=1". For POSTs
            ' they become the body instead.
            If Not UseForm AndAlso aFile.Length = 0 AndAlso Parameters.Length > 0 Then
                Uri = Uri & If(Uri.IndexOf("?"c) >= 0, "&", "?") & Parameters
            End If

            Dim parsedUri As System.Uri = Nothing
            If Not System.Uri.TryCreate(Uri, UriKind.Absolute, parsedUri) Then
                Return "ERR: not a valid url: " & Uri
            End If

            ' Hosts ending with the trusted domain, subdomains included, go through the
            ' certificate-checking client, and all other hosts go through the general one.
            Dim client As HttpClient = If(IsCompanyHost(parsedUri), CompanyClient, GeneralClient)
            For httpTryIndex As Integer = 1 To HttpMaxRetries
                Try
                    ' A new request object is built on every attempt, because an
                    ' HttpRequestMessage cannot be sent twice.
                    Using request As New HttpRequestMessage
                        request.RequestUri = parsedUri
                        If aFile.Length > 0 Then
                            request.Method = HttpMethod.Post
                            request.Content = BuildMultipartContent(Parameters, aFile)
                        ElseIf UseForm AndAlso Parameters.Length > 0 Then
                            request.Method = HttpMethod.Post
                            request.Content = BuildFormContent(Parameters)
                        Else
                            request.Method = HttpMethod.Get
                        End If

                        Using cts As New CancellationTokenSource(RequestTimeOutMs)
                            Using response As HttpResponseMessage = client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cts.Token).GetAwaiter().GetResult()
                                If response.IsSuccessStatusCode Then
                                    sResponseUrl = response.RequestMessage.RequestUri.ToString

                                    Using responseStream As Stream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                                        Using streamReader As New StreamReader(responseStream, System.Text.Encoding.UTF8)
                                            Return streamReader.ReadToEnd()
                                        End Using
                                    End Using
                                End If
                                ' A non-success status code returns at once and is not retried.
                                Return "ERR: HTTP Error: " & CInt(response.StatusCode) & Environment.NewLine & response.ReasonPhrase
                            End Using
                        End Using
                    End Using
                Catch ex As OperationCanceledException
                    ' Timeouts are retried. Only the last attempt reports one.
                    If httpTryIndex >= HttpMaxRetries Then
                        Return "ERR: timed out" & Environment.NewLine & ex.Message
                    End If
                Catch ex As HttpRequestException
                    ' Certificate and TLS failures return at once, since retrying would fail the
                    ' same way. Other request errors are retried.
                    If TypeOf ex.InnerException Is AuthenticationException _
                        OrElse ex.Message.IndexOf("SSL", StringComparison.OrdinalIgnoreCase) >= 0 _
                        OrElse ex.Message.IndexOf("certificate", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return "ERR: SSL ERROR" & Environment.NewLine & ex.Message
                    End If
                    If httpTryIndex >= HttpMaxRetries Then
                        Return "ERR: IO ERROR" & Environment.NewLine & ex.Message
                    End If
                Catch ex As System.Security.SecurityException
                    Return "ERR: SECURITY ERROR" & Environment.NewLine & ex.Message
                Catch ex As Exception
                    Return "ERR: " & ex.Message
                End Try

                ' Waits 500 ms between attempts but not after the last one. With three attempts of
                ' 15 s each, a call can take about 46 s at worst.
                If httpTryIndex < HttpMaxRetries Then
                    Threading.Thread.Sleep(500)
                End If
            Next

            Return "ERR: request failed after " & HttpMaxRetries & " attempts"
        Catch ex As Exception
            Return "ERR: " & ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Both clients share the cookie container and accept gzip or deflate. Only the pinned client
    ''' swaps the default certificate validation for ValidateRemoteCertificate and checks
    ''' revocation. The client owns its handler and disposes it with itself.
    ''' </summary>
    Private Function BuildClient(PinCertificate As Boolean) As HttpClient
        Dim handler As New HttpClientHandler With {
            .CookieContainer = tempCookies,
            .UseCookies = True,
            .AutomaticDecompression = DecompressionMethods.Deflate Or DecompressionMethods.GZip,
            .AllowAutoRedirect = True
        }
        If PinCertificate Then
            handler.CheckCertificateRevocationList = True
            handler.ServerCertificateCustomValidationCallback = AddressOf ValidateRemoteCertificate
        End If
        Dim client As New HttpClient(handler, True)
        client.DefaultRequestHeaders.UserAgent.ParseAdd(ProductTitle() & "/" & VersionX(True))
        client.DefaultRequestHeaders.Accept.ParseAdd("text/plain")
        client.DefaultRequestHeaders.Accept.ParseAdd("text/html")
        client.DefaultRequestHeaders.Accept.ParseAdd("application/json")
        Return client
    End Function

    Private Function IsCompanyHost(RequestUri As Uri) As Boolean
        Try
            Return RequestUri.Host.EndsWith(trustedDomain_zendedor, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends Parameters unchanged, so the caller must already have URL-encoded them.
    ''' </summary>
    Private Function BuildFormContent(Parameters As String) As HttpContent
        Dim bytes As Byte() = Utf8NoBom.GetBytes(Parameters)
        Dim content As New ByteArrayContent(bytes)
        content.Headers.ContentType = New MediaTypeHeaderValue("application/x-www-form-urlencoded")
        Return content
    End Function

    ''' <summary>
    ''' Splits Parameters on '&amp;' into form fields, URL-decoding only the values. For example
    ''' "a=1&amp;b=x%20y" gives a="1" and b="x y", and a pair without '=' becomes a field with an
    ''' empty value. The file goes in as field "upfile" only if it exists.
    ''' </summary>
    Private Function BuildMultipartContent(Parameters As String, FilePath As String) As HttpContent
        Dim multipart As New MultipartFormDataContent
        For Each pair As String In Parameters.Split("&"c)
            If pair.Length = 0 Then Continue For
            Dim sep As Integer = pair.IndexOf("="c)
            Dim key As String = If(sep >= 0, pair.Substring(0, sep), pair)
            Dim value As String = If(sep >= 0, Uri.UnescapeDataString(pair.Substring(sep + 1)), "")
            multipart.Add(New StringContent(value, Utf8NoBom), key)
        Next
        If IO.File.Exists(FilePath) Then
            Dim fileBytes As Byte() = IO.File.ReadAllBytes(FilePath)
            Dim fileContent As New ByteArrayContent(fileBytes)
            fileContent.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
            multipart.Add(fileContent, "upfile", IO.Path.GetFileName(FilePath))
        End If
        Return multipart
    End Function

    ''' <summary>
    ''' Rejects any policy error or chain status other than NoError, a missing certificate, a time
    ''' outside the validity period, and a subject that does not contain the trusted domain. Any
    ''' exception also rejects.
    ''' </summary>
    Public Function ValidateRemoteCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, policyErrors As Net.Security.SslPolicyErrors) As Boolean
        Try
            If policyErrors <> Net.Security.SslPolicyErrors.None Then Return False
            If chain IsNot Nothing Then
                For Each status In chain.ChainStatus
                    If status.Status <> X509ChainStatusFlags.NoError Then Return False
                Next
            End If
            If certificate Is Nothing Then Return False
            Dim currentTime As Date = Date.Now
            Dim effectiveTime As Date : Dim expirationTime As Date
            ' The validity dates are read back from local-time strings. If one does not parse,
            ' that bound is not checked.
            If Date.TryParse(certificate.GetEffectiveDateString, effectiveTime) AndAlso Date.Compare(currentTime, effectiveTime) < 0 Then Return False
            If Date.TryParse(certificate.GetExpirationDateString, expirationTime) AndAlso Date.Compare(currentTime, expirationTime) > 0 Then Return False
            If certificate.Subject.IndexOf(trustedDomain_zendedor, StringComparison.OrdinalIgnoreCase) = -1 Then Return False
            If certificate.Issuer.IndexOf(trustedIssuer_zendedor, StringComparison.OrdinalIgnoreCase) = -1 Then Return True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hashes from the stream's current position to its end. The bytes come out as lower-case hex
    ''' without separators, for example bytes AB and 01 give "AB-01" from BitConverter and then
    ''' "ab01".
    ''' </summary>
    Public Function GetMD5FileHash(stream As IO.Stream) As String
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant
        End Using
    End Function

End Module
