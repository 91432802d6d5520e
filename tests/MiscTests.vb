' These facts cover language files, the single-instance pipe hand-over, file association and
' project languages. Each one creates and removes its own files or folders. The only state shared
' between tests is the language Lang has loaded, which the first test puts back to "en" in its
' Finally block.
Imports System.IO
Imports System.IO.Pipes

''' <summary>Program language files, the hand-over to a running viewer, "Open with" and the project language.</summary>
Public Class MiscTests

    <Fact>
    Public Sub LanguageFileTranslatesFallsBackAndWriteKeysListsTheKeysUsed()
        ' The test language file sets a display name under "_language", gives one real translation
        ' and leaves one value blank.
        Directory.CreateDirectory(Lang.Folder)
        Dim file = Path.Combine(Lang.Folder, "xt.json")
        System.IO.File.WriteAllText(file, "{""_language"":""Testish"",""Misc.Yes"":""Ja"",""Misc.Blank"":""""}")
        ' The language file is listed first, so the Finally block deletes it together with every
        ' path WriteKeys returns.
        Dim written As New List(Of String) From {file}
        Try
            Assert.Contains(("xt", "Testish"), Lang.Available())
            Lang.Load("xt")
            Assert.Equal("Ja", Lang.GetText("Misc.Yes", "Yes"))
            ' Misc.No has no entry in xt, so the default text is used and formatted with the
            ' argument: "No {0}" with 2 gives "No 2".
            Assert.Equal("No 2", Lang.GetText("Misc.No", "No {0}", 2))
            ' A blank translation counts as missing, so the default text "Blank" is returned.
            Assert.Equal("Blank", Lang.GetText("Misc.Blank", "Blank"))
            written.AddRange(Lang.WriteKeys())
            ' Index 0 is the test language file. Indexes 1 and 2 are the first two files WriteKeys
            ' returned: one lists every key used with its default text, the other only the keys
            ' the loaded language lacks.
            Dim en = IO.File.ReadAllText(written(1)), missing = IO.File.ReadAllText(written(2))
            Assert.Contains("""Misc.Yes"": ""Yes""", en)
            Assert.Contains("""Misc.No"": ""No {0}""", missing)
            Assert.DoesNotContain("Misc.Yes", missing)
            Assert.Contains("""Misc.Blank"": ""Blank""", missing)
        Finally
            Lang.Load("en")
            written.ForEach(AddressOf IO.File.Delete)
        End Try
        ' After "en" is reloaded, the text comes back as the default again.
        Assert.Equal("Yes", Lang.GetText("Misc.Yes", "Yes"))
    End Sub

    ''' <summary>Serves one connection on the viewer's pipe with the given answer and returns what the
    ''' second start got and which path the listener was asked about.</summary>
    Private Shared Function HandOver(path As String, idle As Boolean) As (Sent As Boolean, Asked As String, Taken As String)
        Dim asked As String = Nothing
        ' One server instance with asynchronous I/O, so the task below can await a connection
        ' while this thread sends.
        Using server As New NamedPipeServerStream(SingleInstance.PipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            ' The server runs on a task; otherwise TrySendToIdle on this thread would have no
            ' listener to reach.
            Dim served = Task.Run(Async Function()
                                      Await server.WaitForConnectionAsync()
                                      ' The callback records the path it was asked about and
                                      ' answers with the test's idle flag.
                                      Return Await SingleInstance.ServeOneAsync(server, Function(p)
                                                                                            asked = p
                                                                                            Return idle
                                                                                        End Function)
                                  End Function)
            Dim sent = SingleInstance.TrySendToIdle(path)
            ' The five-second bound makes a stuck exchange fail the test instead of hanging it.
            Assert.True(served.Wait(5000))
            Return (sent, asked, served.Result)
        End Using
    End Function

    <Fact>
    Public Sub SecondStartHandsItsPathToAnIdleViewer()
        Dim dir = SampleProject.TempFolder()
        ' An idle viewer accepts the path: sending succeeds, and the served result is the same
        ' folder.
        Assert.Equal((True, dir, dir), HandOver(dir, True))
        Directory.Delete(dir)
    End Sub

    <Fact>
    Public Sub BusyViewerAnswersBusyAndTheSecondStartKeepsItsPath()
        Dim dir = SampleProject.TempFolder()
        ' A busy viewer declines: sending fails and the server yields Nothing.
        Assert.Equal((False, dir, CStr(Nothing)), HandOver(dir, False))
        Directory.Delete(dir)
    End Sub

    <Fact>
    Public Sub OpenWithRegistersAndUnregisters()
        ' Unregister runs in Finally, so a failed assertion still leaves no association behind.
        Try
            Assert.True(FileAssociation.Register())
            Assert.True(FileAssociation.IsRegistered())
        Finally
            Assert.True(FileAssociation.Unregister())
        End Try
        Assert.False(FileAssociation.IsRegistered())
    End Sub

    <Fact>
    Public Sub ProjectLanguagePicksTheTextOfThatLanguage()
        Dim dir = SampleProject.TempFolder()
        Dim db = SampleProject.Build(Path.Combine(dir, "Sample.edb"))
        Dim settings = db.SubDb("Settings.xdb")
        ' Displayed languages hold only de_DE, while the translate list holds both languages in
        ' order.
        settings.Add("Setting", 3, 1, New Props From {{65503, "TRANSLATEGUI.DISPLAYED_LANGUAGES"}, {65522, "de_DE"}})
        settings.Add("Setting", 3, 2, New Props From {{65503, "TRANSLATEGUI.TRANSLATE_LANGUAGES"}, {65522, "de_DE;en_US"}})
        ' The multilingual text is stored as "language@text;" pairs.
        db.Add("Article", 134, 302, New Props From {{62041, "PN-002"}, {22001, "PN-002"}, {22004, "de_DE@Schütz;en_US@Contactor;"}})
        db.Write()
        Using p = EplanProject.Open(dir)
            Dim text = p.ArticleByPartNumber("PN-002").GetUser(22004, 0)
            Assert.Equal({"de_DE", "en_US"}, p.ProjectLanguages())
            ' Before Language is set, Text picks the de_DE entry.
            Assert.Equal("Schütz", p.Text(text))
            p.Language = "en_US"
            Assert.Equal("Contactor", p.Text(text))
        End Using
        Directory.Delete(dir, True)
    End Sub

End Class
