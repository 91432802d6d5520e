Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports GalriLia.Edb
Imports GalriLia.Model
Imports GalriLia.Render

Namespace Support
''' <summary>
''' Builds and sends the JSON bug report.  The report is a single object: the
''' program/os info, the user's message and e-mail, the open project, the
''' current page with what could not be drawn, optionally the objects of the
''' page (as the EDB records and properties the page was made from, texts
''' masked), optionally the session log and optionally a picture of the page.
''' </summary>
Public NotInheritable Class BugReport
   ''' <summary>Where the report is normally sent.</summary>
   Public Const DefaultUrl As String = "https://www.reports.example/bug_report.php"

   ''' <summary>Key of the HMAC that lets the server check that a report comes
   ''' from this program (it is not a secure signature).</summary>
   Private Const SignatureKey As String = "<signature-key>"

   ''' <summary>The application number the server stores the report under: it
   ''' tells the server which program sent it.</summary>
   Public Const ProgramNumber As String = "29"

   'The object list and the log in a report are limited.
   Private Const MaxObjects As Integer = 20000
   Private Const MaxLogLines As Integer = 1500

   ''' <summary>
   ''' One client is shared by all sends. A send taking longer than 60 seconds fails.
   ''' </summary>
   Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}

   ''' <summary>Builds the report (as UTF-8 JSON).</summary>
   Public Shared Function Build(o As BugReportOptions, project As EplanProject, sheet As Sheet,
                                renderOptions As RenderOptions, installId As String) As String
      Dim anon As New Anonymiser(project, o.IncludeNames)
      Using ms As New MemoryStream
         Using w As New Utf8JsonWriter(ms, New JsonWriterOptions With {
               .Indented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
            w.WriteStartObject()
            w.WriteNumber("schema", 1)
            ' The timestamp is written in UTC with a fixed, culture-independent format.
            w.WriteString("created", Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture))
            w.WriteString("install", If(installId, ""))
            'the program and its environment
            w.WriteStartObject("program")
            w.WriteString("version", Application.ProductVersion)
            ' The build time comes from the executable's file time. If that cannot be read, the
            ' field is left out.
            Try
               w.WriteString("build", File.GetLastWriteTimeUtc(Application.ExecutablePath).ToString("yyyy-MM-dd HH:mm"))
            Catch
            End Try
            w.WriteString("dotnet", Environment.Version.ToString)
            w.WriteString("os", Environment.OSVersion.VersionString)
            w.WriteBoolean("x64", Environment.Is64BitProcess)
            w.WriteString("language", Lang.Code)
            w.WriteEndObject()
            w.WriteStartObject("user")
            w.WriteString("description", (If(o.Description, "")).Trim)
            w.WriteString("email", (If(o.Email, "")).Trim)
            w.WriteEndObject()
            If project IsNot Nothing Then
               w.WriteStartObject("project")
               w.WriteString("name", anon.Name(project.ProjectName, "project"))
               w.WriteString("kind", Path.GetExtension(If(project.SourcePath, "")).ToLowerInvariant)
               w.WriteNumber("pages", project.Pages.Count)
               w.WriteNumber("forms", project.Forms.Count)
               w.WriteNumber("devices", project.Devices.Count)
               w.WriteString("language", If(project.SourceLanguage, ""))
               w.WriteString("eplanVersion", If(project.EplanVersion, ""))
               w.WriteString("eplanBuild", If(project.EplanBuild, ""))
               w.WriteEndObject()
            End If
            If project IsNot Nothing AndAlso sheet IsNot Nothing Then
               WritePage(w, o, project, sheet, renderOptions, anon)
            End If
            If o.IncludeLog Then
               ' The log goes through the same replacements as the failure texts.
               w.WriteString("log", anon.Clean(LogOfThisSession))
            End If
            w.WriteEndObject()
         End Using
         ' The writer is disposed, which flushes it, before the stream is read. Reading inside its
         ' Using block could return incomplete JSON.
         Return Encoding.UTF8.GetString(ms.ToArray)
      End Using
   End Function

   Private Shared Sub WritePage(w As Utf8JsonWriter, o As BugReportOptions, project As EplanProject,
                                sheet As Sheet, renderOptions As RenderOptions, anon As Anonymiser)
      'render the page with the user's options, so the report shows what
      'could not be drawn
      Dim renderer As New PageRenderer(project)
      ' With no options given, the renderer keeps its own defaults.
      CopyOptions(renderOptions, renderer.Options)
      ' Rendering has to run before Unhandled and Failures are read, since they describe this
      ' render.
      renderer.Render(sheet, New Extents)

      w.WriteStartObject("page")
      w.WriteString("name", anon.Name(sheet.ToString, "page"))
      w.WriteString("kind", sheet.Kind.ToString)
      w.WriteNumber("type", sheet.PageType)
      w.WriteNumber("id", If(sheet.Record Is Nothing, 0, sheet.Record.Id))
      w.WriteStartObject("notDrawn")
      For Each kvp As KeyValuePair(Of Integer, Integer) In renderer.Unhandled
         ' JSON property names must be strings. The invariant culture keeps the keys as plain
         ' ASCII digits.
         w.WriteNumber(kvp.Key.ToString(CultureInfo.InvariantCulture), kvp.Value)
      Next
      w.WriteEndObject()
      w.WriteStartArray("failures")
      For Each f As String In renderer.Failures
         w.WriteStringValue(anon.Clean(f))
      Next
      w.WriteEndArray()

      'the object lists and their properties
      If o.IncludePageData Then
         Dim count As Integer = 0
         For Each list As (String, List(Of EdbRecord)) In {
               ("graphics", project.InstancesOf(sheet)),
               ("functions", project.FunctionsOf(sheet)),
               ("connections", project.ConnectionsOf(sheet)),
               ("reportTexts", project.ReportTextsOf(sheet))}
            w.WriteStartArray(list.Item1)
            For Each r As EdbRecord In list.Item2
               ' The counter is shared by all four lists. Once MaxObjects records are written, the
               ' remaining arrays are still written but stay empty, so the report always has all
               ' four keys.
               If count >= MaxObjects Then Exit For
               WriteRecord(w, r)
               count = count + 1
            Next
            w.WriteEndArray()
         Next
      End If

      If o.IncludePicture Then
         ' A failed picture is recorded as pictureError instead of aborting the whole report.
         Try
            Using bmp = Output.RenderBitmap(renderer, sheet, 100)
               Using ms As New MemoryStream
                  bmp.Save(ms, Imaging.ImageFormat.Png)
                  w.WriteString("picture", Convert.ToBase64String(ms.ToArray))
               End Using
            End Using
         Catch ex As Exception
            ' Only the exception type and message are included, not the stack trace.
            w.WriteString("pictureError", ex.GetType.Name & ": " & ex.Message)
         End Try
      End If
      w.WriteEndObject()
   End Sub

   Private Shared Sub CopyOptions(src As RenderOptions, dst As RenderOptions)
      If src Is Nothing Then Return
      dst.ShowPlaceholders = src.ShowPlaceholders
      dst.UseLayerColors = src.UseLayerColors
      dst.DrawPlotFrame = src.DrawPlotFrame
      dst.DrawConnections = src.DrawConnections
      dst.ConnectedTextPlacement = src.ConnectedTextPlacement
      dst.PotentialTypeLayers = src.PotentialTypeLayers
   End Sub

   '''<summary>One EDB record with all its property values; texts are masked.</summary>
   Private Shared Sub WriteRecord(w As Utf8JsonWriter, r As EdbRecord)
      w.WriteStartObject()
      w.WriteString("table", If(r.Table?.Name, ""))
      w.WriteString("ref", r.Ref.ToString)
      w.WriteNumber("type", r.TypeId)
      w.WriteStartArray("props")
      For Each p As EdbProp In r.Props
         w.WriteStartArray()
         w.WriteNumberValue(p.Pid)
         w.WriteNumberValue(p.Index)
         w.WriteNumberValue(p.SubIndex)
         w.WriteNumberValue(p.TypeCode)
         WriteValue(w, p.Value)
         w.WriteEndArray()
      Next
      w.WriteEndArray()
      w.WriteEndObject()
   End Sub

   Private Shared Sub WriteValue(w As Utf8JsonWriter, v As Object)
      Select Case True
         Case v Is Nothing : w.WriteNullValue()
         Case TypeOf v Is String : w.WriteStringValue(MaskText(CType(v, String)))
         Case TypeOf v Is Boolean : w.WriteBooleanValue(CType(v, Boolean))
         Case TypeOf v Is Double
            Dim d As Double = CType(v, Double)
            ' JSON has no NaN or Infinity, and the writer rejects them, so such values are written
            ' as text.
            If Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) Then w.WriteNumberValue(Math.Round(d, 6)) Else w.WriteStringValue(d.ToString(CultureInfo.InvariantCulture))
         Case TypeOf v Is Single
            Dim sv As Single = CSng(v)
            If Not Single.IsNaN(sv) AndAlso Not Single.IsInfinity(sv) Then w.WriteNumberValue(Math.Round(sv, 6)) Else w.WriteStringValue(sv.ToString(CultureInfo.InvariantCulture))
         Case TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse
              TypeOf v Is Byte OrElse TypeOf v Is UShort OrElse TypeOf v Is UInteger
            ' Every listed integer type fits in a Long, including UInteger.
            w.WriteNumberValue(Convert.ToInt64(v, CultureInfo.InvariantCulture))
         Case TypeOf v Is PointD
            Dim p As PointD = CType(v, PointD)
            w.WriteStartArray()
            w.WriteNumberValue(Math.Round(p.X, 6))
            w.WriteNumberValue(Math.Round(p.Y, 6))
            w.WriteEndArray()
         Case TypeOf v Is Double()
            w.WriteStartArray()
            For Each d As Double In CType(v, Double())
               ' Non-finite items become null so the positions of the other items stay unchanged.
               If Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) Then w.WriteNumberValue(Math.Round(d, 6)) Else w.WriteNullValue()
            Next
            w.WriteEndArray()
         Case TypeOf v Is EdbRef : w.WriteStringValue("ref " & ((CType(v, EdbRef)).ToString))
         ' Only the length of binary data goes out, never the bytes themselves.
         Case TypeOf v Is Byte() : w.WriteStringValue("bytes " & ((CType(v, Byte())).Length.ToString(CultureInfo.InvariantCulture)))
         ' Unknown types are reported only by their type name, so no value of theirs reaches the
         ' report.
         Case Else : w.WriteStringValue(v.GetType.Name)
      End Select
   End Sub

   ''' <summary>Masks every letter and digit in a text (a name, a reference
   ''' designation, a value label, ...) so the report shows its
   ''' <i>pattern</i> without the value itself: letters become "X"/"x", digits
   ''' become "9" and any other character is kept as it is (-A12 becomes -X99).
   '''
   ''' A multi-language text ("ls_LS@text;ls_LS@text;") is cut into
   ''' ";"-separated entries; the language of each "language@text" is kept and
   ''' only its text is masked, so the report still shows which language has
   ''' which text.</summary>
   Public Shared Function MaskText(s As String) As String
      If String.IsNullOrEmpty(s) Then Return s
      ' This only applies when the whole text is "ll_CC@text;" entries, each ending in ";".
      ' Anything else is masked as a single text.
      If Regex.IsMatch(s, "^([a-z?]{2}_[A-Z?]{2}@[^;]*;)+$") Then
         Dim sb As New StringBuilder
         For Each entry As String In s.Split(";"c)
            ' Splitting on the final ";" leaves one empty entry at the end.
            If entry.Length = 0 Then Continue For
            Dim at As Integer = entry.IndexOf("@"c)
            ' The pattern guarantees that every non-empty entry has an "@", so at is never -1
            ' here.
            sb.Append(entry, 0, at + 1).Append(MaskChars(entry.Substring(at + 1))).Append(";"c)
         Next
         Return sb.ToString
      End If
      Return MaskChars(s)
   End Function

   Private Shared Function MaskChars(s As String) As String
      Dim chars As Char() = s.ToCharArray
      For i As Integer = 0 To chars.Length - 1
         If Char.IsDigit(chars(i)) Then
            chars(i) = "9"c
         ElseIf Char.IsLetter(chars(i)) Then
            chars(i) = If(Char.IsUpper(chars(i)), "X"c, "x"c)
         End If
      Next
      Return New String(chars)
   End Function

   '''<summary>The log from the last program start on, at most the last
   '''<see cref="MaxLogLines"/> lines.</summary>
   Private Shared Function LogOfThisSession() As String
      Try
         Dim logPath As String = AppLog.LogFile
         ' If there is no log file, the log entry is empty.
         If Not File.Exists(logPath) Then Return ""
         Dim lines As String() = Encoding.UTF8.GetString(Edb.SharedFile.ReadAllBytes(logPath)) _
            .Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
         Dim first As Integer = 0
         ' Searching from the end finds the start marker of the current session, not of an earlier
         ' one in the same file.
         For i As Integer = lines.Length - 1 To 0 Step -1
            If lines(i).Contains("GalriLia start") Then
               first = i
               Exit For
            End If
         Next
         first = Math.Max(first, lines.Length - MaxLogLines)
         Return String.Join(vbLf, lines.Skip(first))
      Catch ex As Exception
         ' An unreadable log becomes a note in the report rather than an error.
         Return "(log not readable: " & ex.Message & ")"
      End Try
   End Function

   ''' <summary>Sends the report to <paramref name="url"/>.  The text is how <see cref="Build"/>
   ''' made it (= anonymized).</summary>
   ''' <returns>The id that the server gave the report.</returns>
   ''' <param name="url">The URL of the server.</param>
   ''' <param name="json">The report.</param>
   Public Shared Async Function SendAsync(json As String, url As String) As Task(Of String)
      ' Any URL that is not https is refused before any data is prepared.
      If String.IsNullOrEmpty(url) OrElse Not url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
         Throw New InvalidOperationException("Reports are only sent over https: " & url)
      End If
      Dim zipped As Byte()
      Using ms As New MemoryStream
         ' leaveOpen keeps ms usable. The gzip stream must be closed before ms.ToArray so the gzip
         ' trailer is written.
         Using gz As New Compression.GZipStream(ms, Compression.CompressionLevel.Optimal, True)
            Dim raw As Byte() = Encoding.UTF8.GetBytes(json)
            gz.Write(raw, 0, raw.Length)
         End Using
         zipped = ms.ToArray
      End Using
      'The HMAC is not a secure signature; it only lets the server tell
      'reports of this program from others.
      Dim mac As String
      Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(SignatureKey))
         ' The HMAC covers the compressed bytes exactly as sent, as 64 lower-case hex digits, so
         ' the server can check it before unpacking.
         mac = BitConverter.ToString(hmac.ComputeHash(zipped)).Replace("-", "").ToLowerInvariant
      End Using
      Dim ver As String = Application.ProductVersion
      ' If the URL already has a query, the parameters are appended with "&".
      Dim address As String = url & If(url.Contains("?"c), "&", "?") & "p=" & Uri.EscapeDataString(ProgramNumber) &
                              "&v=" & Uri.EscapeDataString(ver)
      Using req As New HttpRequestMessage(HttpMethod.Post, address)
         Dim mp As New MultipartFormDataContent
         mp.Add(New StringContent(ProgramNumber), "p")
         mp.Add(New StringContent(ver), "v")
         mp.Add(New StringContent(mac), "sig")
         Dim part As New ByteArrayContent(zipped)
         part.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/gzip")
         mp.Add(part, "report")
         req.Content = mp
         req.Headers.Add("X-ZW1-Signature", mac)
         req.Headers.UserAgent.ParseAdd("GalriLia/" & Application.ProductVersion)
         Using resp = Await Http.SendAsync(req).ConfigureAwait(False)
            Dim body As String = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
            Dim id As String = Nothing, err As String = Nothing
            ' A body that is not JSON leaves id empty, so the check below turns it into an error
            ' carrying the HTTP status.
            Try
               Using doc = JsonDocument.Parse(body)
                  Dim e As JsonElement
                  If doc.RootElement.TryGetProperty("id", e) Then id = e.GetString()
                  If doc.RootElement.TryGetProperty("error", e) Then err = e.GetString()
               End Using
            Catch
            End Try
            ' A success status without an id is also a failure. The server's own error text is
            ' preferred over the status line.
            If Not resp.IsSuccessStatusCode OrElse String.IsNullOrEmpty(id) Then
               Throw New HttpRequestException(If(err, CInt(resp.StatusCode).ToString(CultureInfo.InvariantCulture) &
                                                     " " & resp.ReasonPhrase))
            End If
            Return id
         End Using
      End Using
   End Function
End Class

'''<summary>Hides the original names in text going out: names become a short
''' hash, the project, program and profile folders and the user, machine and
''' domain names are replaced by labels, user folders, server shares and
''' mails are masked.</summary>
Friend NotInheritable Class Anonymiser
   Private ReadOnly _replace As New List(Of KeyValuePair(Of String, String))
   Private ReadOnly _keepNames As Boolean
   Private ReadOnly _project As EplanProject

   Public Sub New(project As EplanProject, keepNames As Boolean)
      _project = project
      _keepNames = keepNames
      Dim add = Sub(value As String, label As String)
                   If Not String.IsNullOrWhiteSpace(value) AndAlso value.Length >= 3 Then
                      ' The trailing backslash is dropped so a folder matches with or without it.
                      ' Values under 3 characters are skipped so a very short name does not
                      ' replace that text everywhere in the log.
                      _replace.Add(New KeyValuePair(Of String, String)(value.TrimEnd("\"c), label))
                   End If
                End Sub
      If project IsNot Nothing Then
         add(project.EdbFolder, "<project folder>")
         If Not String.IsNullOrEmpty(project.SourcePath) Then
            add(Path.GetDirectoryName(project.SourcePath), "<project location>")
            If Not keepNames Then add(Path.GetFileNameWithoutExtension(project.SourcePath), "<project file>")
         End If
         If Not keepNames Then add(project.ProjectName, "<project>")
      End If
      add(Application.StartupPath, "<program folder>")
      add(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "<user profile>")
      add(Environment.UserName, "<user>")
      add(Environment.MachineName, "<computer>")
      add(Environment.UserDomainName, "<domain>")
      'longest first
      _replace.Sort(Function(a, b) b.Key.Length.CompareTo(a.Key.Length))
   End Sub

   Public Function Name(value As String, kind As String) As String
      ' Nothing and empty names become "", even when names are kept.
      If String.IsNullOrEmpty(value) Then Return ""
      If _keepNames Then Return value
      Using sha As SHA256 = SHA256.Create()
         Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(value))
         ' The first 4 bytes of the hash give 8 hex digits, as in "page-1a2b3c4d". The same name
         ' always gives the same label, so identical names can still be matched up inside a
         ' report.
         Return kind & "-" & BitConverter.ToString(hash, 0, 4).Replace("-", "").ToLowerInvariant
      End Using
   End Function

   Public Function Clean(text As String) As String
      If String.IsNullOrEmpty(text) Then Return text
      Dim result As String = text
      For Each kvp As KeyValuePair(Of String, String) In _replace
         ' The value is escaped so it matches literally, and "$" is doubled because it is special
         ' in a replacement. Case is ignored because Windows paths are case-insensitive.
         result = Regex.Replace(result, Regex.Escape(kvp.Key), kvp.Value.Replace("$", "$$"),
                                RegexOptions.IgnoreCase)
      Next
      'user folders, server paths and mails
      result = Regex.Replace(result, "(?i)\b([a-z]):\\Users\\[^\\\s""']+", "$1:\Users\<user>")
      ' In a UNC path only the server and share names are replaced; the rest of the path is kept.
      result = Regex.Replace(result, "\\\\[^\\\s""']+\\[^\\\s""']+", "\\<server>\<share>")
      result = Regex.Replace(result, "[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}", "<e-mail>")
      Return result
   End Function
End Class
End Namespace
