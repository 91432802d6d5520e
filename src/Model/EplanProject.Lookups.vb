' Lookup helpers for a loaded project: they find plot frames, symbol library data, layers,
' function records and definition names, user property formulas, block records, 3D model view
' images and article, manufacturer and company data. Most lookups build a dictionary on their
' first call and keep it in a field for the life of the object, so later calls only read that
' field. Block and model view lookups take a lock around their caches. Article lookups match a
' part number against either property 22001 or 62041, ignoring case. Errors while reading tables
' are logged and leave an empty or partly filled cache that is not rebuilt later.
Imports System.Globalization
Imports System.IO
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Model
Partial Public Class EplanProject
    Implements IDisposable

    '--- Layers -----------------------------------------------------------------------


    '--- Block index ---------------------------------------------------------------

    'Blocks in EDB files other than the main (library) ones

    'Table User: the internal name of every user property (object 62862) mapped to its PID
    '(object 62861), and the formula text (object 35814) keyed by that PID.

    'Recursion guard for the formulas that refer to the other properties

    '--- 3D model views written out as PNG files -------------------------------------

    '<param name="L1">Part number</param>
    '<param name="L2">Manufacturer name</param>

    '<param name="L1">Company short name</param>
    '<param name="L2">Company name</param>

    Public Function FrameFor(sheet As Sheet) As Sheet
        ' Returns Nothing for a missing sheet or any sheet kind other than a page. A frame named
        ' by the page itself is looked up on every call and is not cached. Only the fallback frame
        ' is stored in _frame.
        Dim context As New FrameMatchContext()
        If sheet Is Nothing OrElse sheet.Kind <> SheetKind.Page Then Return Nothing
        context.ExpectedName = sheet.Record.GetUser(11016, 0)
        If Not String.IsNullOrEmpty(context.ExpectedName) Then
            Dim named As Sheet = Forms.FirstOrDefault(AddressOf context.MatchesSheetName)
            If named IsNot Nothing Then Return named
        End If
        ' The fallback frame is resolved once, even when nothing is found, so a missing frame is
        ' logged only once. The name from the settings is tried first, then the first form whose
        ' 60901 value is 255.
        If Not _frameResolved Then
            _frameResolved = True
            If Not String.IsNullOrEmpty(DefaultFrameName) Then
                _frame = Forms.FirstOrDefault(Function(f) String.Equals(f.Name, DefaultFrameName, StringComparison.OrdinalIgnoreCase))
                If _frame Is Nothing Then
                    AppLog.Write("Plot frame '{0}' from the settings not found among the forms", DefaultFrameName)
                End If
            End If
            If _frame Is Nothing Then
                _frame = Forms.FirstOrDefault(Function(f) f.Record.GetInt(60901, 0) = 255)
            End If
            AppLog.Write("Plot frame for pages: {0}", If(_frame Is Nothing, "(none)", _frame.Name & " " & _frame.Record.Ref.ToString()))
        End If
        Return _frame
    End Function

    Public Function IsSpecialLibrary(libIndex As Integer) As Boolean
        ' Uses the same bounds and null check as LibCache, so an out-of-range index gives False
        ' rather than an exception.
        If libIndex < 0 OrElse libIndex >= SymbolLibraries.Count OrElse SymbolLibraries(libIndex) Is Nothing Then Return False
        Return SymbolLibraries(libIndex).Name.Equals("SPECIAL.sdb", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function SymbolGraphics(libIndex As Integer, symbolNumber As Integer, variantNo As Integer) As List(Of EdbRecord)
        ' An unknown library index yields an empty list. The variant number is first turned into
        ' an id by the cache, and that id then selects the graphics.
        Dim cache As SymbolLibraryCache = LibCache(libIndex)
        If cache Is Nothing Then Return New List(Of EdbRecord)()
        Return cache.Graphics(cache.VariantId(symbolNumber, variantNo))
    End Function

    ''' <summary>
    ''' Gives an empty list, not Nothing, when the library index is invalid, so callers can loop
    ''' over the result directly.
    ''' </summary>
    Public Function SymbolVariantNumbers(libIndex As Integer, symbolNumber As Integer) As List(Of Integer)
        Dim cache As SymbolLibraryCache = LibCache(libIndex)
        If cache Is Nothing Then Return New List(Of Integer)()
        Return cache.VariantNumbers(symbolNumber)
    End Function

    Public Function SymbolVariant(libIndex As Integer, symbolNumber As Integer, variantNo As Integer) As EdbRecord
        ' Unlike the list-returning lookups, this one gives Nothing for an invalid library index.
        Dim cache As SymbolLibraryCache = LibCache(libIndex)
        If cache Is Nothing Then Return Nothing
        Return cache.VariantRecord(cache.VariantId(symbolNumber, variantNo))
    End Function

    ''' <summary>
    ''' Creates one SymbolLibraryCache per library index on first use and reuses it afterwards.
    ''' Indexes outside SymbolLibraries, or slots that are Nothing, are never added to the cache.
    ''' </summary>
    Private Function LibCache(libIndex As Integer) As SymbolLibraryCache
        If libIndex < 0 OrElse libIndex >= SymbolLibraries.Count OrElse SymbolLibraries(libIndex) Is Nothing Then Return Nothing
        Dim cache As SymbolLibraryCache = Nothing
        If Not _libCache.TryGetValue(libIndex, cache) Then
            cache = New SymbolLibraryCache(SymbolLibraries(libIndex))
            _libCache(libIndex) = cache
        End If
        Return cache
    End Function

    Public Function Layer(id As Integer) As EdbRecord
        ' Gives Nothing when the id is not in _layers, because TryGetValue leaves rec unchanged.
        Dim rec As EdbRecord = Nothing
        _layers.TryGetValue(id, rec)
        Return rec
    End Function

    Public Function Articles() As List(Of EdbRecord)
        Return Main.Records("Article")
    End Function

    ''' <summary>
    ''' Tries several sources in order and stops at the first non-empty one: the property itself,
    ''' then a shifted property number for pids 59586 to 59685, then the part number (only for pid
    ''' 20481), then the article with that part number, and, when the record has no part number, the
    ''' nth entry of ArticlesOf. Any result is passed through Text, and an empty result becomes
    ''' Nothing.
    ''' </summary>
    Public Function ArticleRefText(f As EdbRecord, pid As Integer, n As Integer) As String
        If f Is Nothing Then Return Nothing
        ' Index n is 1-based, and values below 1 are raised to 1 so that uses(n - 1) further down
        ' cannot get a negative index.
        n = Math.Max(n, 1)
        Dim value As String = f.GetUser(pid, n)
        If String.IsNullOrEmpty(value) AndAlso pid >= 59586 AndAlso pid <= 59685 Then
            ' Maps the end of the range onto a lower block that ends at 59478. For example, pid
            ' 59600 gives 59478 - (59685 - 59600) = 59478 - 85 = 59393.
            value = f.GetUser(59478 - (59685 - pid), n)
        End If
        ' When HasStaleArticles is true, the record's own part number (20100) is ignored, so
        ' lookup falls through to the ArticlesOf list.
        Dim partNumber As String = If(HasStaleArticles(f), Nothing, f.GetUser(20100, n))
        If String.IsNullOrEmpty(value) AndAlso pid = 20481 Then
            value = partNumber
        End If
        If String.IsNullOrEmpty(value) AndAlso Not String.IsNullOrEmpty(partNumber) Then
            value = ArticleValue(partNumber, pid)
        End If
        If String.IsNullOrEmpty(value) AndAlso String.IsNullOrEmpty(partNumber) Then
            Dim uses As List(Of ArticleUse) = ArticlesOf(f)
            ' Only a use at position n counts, so an n larger than the number of uses leaves the
            ' value empty.
            If n <= uses.Count Then
                value = ArticleValue(uses(n - 1).PartNumber, pid)
            End If
        End If
        Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
    End Function

    Public Function FunctionRecord(id As Integer) As EdbRecord
        ' The id index is built once from the Function table. For duplicate ids the first record
        ' wins, because later ones are skipped by ContainsKey.
        If _functionsById Is Nothing Then
            Dim byId As New Dictionary(Of Integer, EdbRecord)()
            For Each rec As EdbRecord In Main.Records("Function")
                If Not byId.ContainsKey(rec.Id) Then
                    byId(rec.Id) = rec
                End If
            Next
            _functionsById = byId
        End If
        Dim found As EdbRecord = Nothing
        _functionsById.TryGetValue(id, found)
        Return found
    End Function

    Public Function FunctionDefinitionName(category As Integer, group As Integer, definition As Integer) As String
        ' Names are loaded once from table FctDef of the sub database FctDefLib.fdb. If that
        ' database is absent or reading fails, the dictionary stays empty or partly filled and is
        ' kept as it is, so the load is not tried again.
        If _fctDefNames Is Nothing Then
            Dim names As New Dictionary(Of Long, String)()
            Try
                Dim fctDefLib As EdbDatabase = SubDatabases.FirstOrDefault(Function(x) x.Name.Equals("FctDefLib.fdb", StringComparison.OrdinalIgnoreCase))
                If fctDefLib IsNot Nothing Then
                    For Each rec As EdbRecord In fctDefLib.Records("FctDef")
                        Dim key As Long = FctDefKey(rec.GetInt(61381, 0), rec.GetInt(61382, 0), rec.GetInt(61383, 0))
                        Dim defName As String = rec.GetString(61041)
                        ' The first non-empty name for a key wins. Records with an empty name do
                        ' not take the key, so a later record with the same key can still supply
                        ' one.
                        If Not String.IsNullOrEmpty(defName) AndAlso Not names.ContainsKey(key) Then
                            names(key) = defName
                        End If
                    Next
                End If
            Catch ex As Exception
                AppLog.Write("FctDefLib: " & ex.Message)
            End Try
            _fctDefNames = names
        End If
        Dim raw As String = Nothing
        If Not _fctDefNames.TryGetValue(FctDefKey(category, group, definition), raw) Then Return Nothing
        Dim tag As String = ProgramLanguageTag()
        ' Picks the text for the program language from a multilingual string. When nothing is
        ' picked, or the pick is just the raw string unchanged, the raw text is passed through
        ' Text instead.
        Dim picked As String = MultiLang.Pick(raw, tag, False)
        If String.IsNullOrEmpty(picked) OrElse picked = raw Then
            picked = Text(raw)
        End If
        Return picked
    End Function

    Public Shared Function ProgramLanguageTag() As String
        ' A missing Lang.Code counts as "en". Examples: "en" gives "en_US", "de" gives "de_DE",
        ' and a code longer than two letters is returned lowercased as it is.
        Dim code As String = If(Lang.Code, "en").ToLowerInvariant()
        If code = "en" Then
            Return "en_US"
        ElseIf code.Length = 2 Then
            Return code & "_" & code.ToUpperInvariant()
        Else
            Return code
        End If
    End Function

    Private Shared Function FctDefKey(category As Integer, group As Integer, definition As Integer) As Long
        ' Packs the category into the upper 32 bits and the group and definition into 16 bits
        ' each. For example, 3, 2, 5 gives 12884901888 + 131072 + 5 = 12885032965. Group and
        ' definition are masked to 16 bits, so -1 becomes 65535 and larger values wrap onto the
        ' same key.
        Return (CLng(category) << 32) Or (CLng(group And 65535) << 16) Or (definition And 65535)
    End Function

    ''' <summary>
    ''' Fills _userPropIds and _userFormulas, which UserFormulaText reads. Only sub-objects that
    ''' carry 62861 count. The first entry for a name or PID wins. A formula is stored even when the
    ''' property name is empty.
    ''' </summary>
    Private Sub ReadUserPropertyDefinitions()
        Try
            For Each rec As EdbRecord In Main.Records("User")
                For Each subObject As EdbSubObject In rec.SubObjects
                    If subObject.Has(62861) Then
                        ' The PID passes through NormalizePid before it is used as a key, so
                        ' lookups by PID must use the same normalized number.
                        Dim pid As Integer = NormalizePid(subObject.GetInt(62861, 0))
                        Dim propName As String = subObject.GetString(62862)
                        If Not String.IsNullOrEmpty(propName) AndAlso Not _userPropIds.ContainsKey(propName) Then
                            _userPropIds(propName) = pid
                        End If
                        Dim formula As String = subObject.GetUser(35814, 0)
                        If Not String.IsNullOrEmpty(formula) AndAlso Not _userFormulas.ContainsKey(pid) Then
                            _userFormulas(pid) = formula
                        End If
                    End If
                Next
            Next
            AppLog.Write("User properties: {0} defined, {1} formulas", _userPropIds.Count, _userFormulas.Count)
        Catch ex As Exception
            AppLog.Write("Table User: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gives Nothing when no formula is stored for the PID. The depth counter is checked before it
    ''' is raised, so up to nine nested evaluations (depth 0 to 8) run and deeper ones give Nothing.
    ''' </summary>
    Private Function UserFormulaText(f As EdbRecord, pid As Integer) As String
        Dim formula As String = Nothing
        If Not _userFormulas.TryGetValue(pid, formula) OrElse _formulaDepth > 8 Then Return Nothing
        _formulaDepth += 1
        Try
            Return FormatDefinedText(f, formula, False)
        Finally
            _formulaDepth -= 1
        End Try
    End Function

    Public Function BlockRecord(id As Integer, db As EdbDatabase) As EdbRecord
        ' The main database and Nothing both use the lazy, per-record overload. Any other database
        ' has its whole Block table read into memory on its first request.
        If db Is Nothing OrElse db Is Main Then Return BlockRecord(id)
        SyncLock _blockLock
            Dim blocks As Dictionary(Of Integer, EdbRecord) = Nothing
            If Not _libBlocks.TryGetValue(db, blocks) Then
                blocks = New Dictionary(Of Integer, EdbRecord)()
                Try
                    Dim table As EdbTable = db.Table("Block")
                    If table IsNot Nothing Then
                        Dim index As Dictionary(Of Integer, Integer) = table.BuildIdIndex()
                        For Each entry As KeyValuePair(Of Integer, Integer) In index
                            Try
                                ' A record that fails to read is logged and left out, so a later
                                ' lookup for that id gives Nothing. The other records still load.
                                blocks(entry.Key) = table.ReadAt(entry.Value)
                            Catch readError As Exception
                                AppLog.Write("Table {0}/Block: record {1}: {2}", db.Name, entry.Key, readError.Message)
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    AppLog.Write("Table {0}/Block: {1}", db.Name, ex.Message)
                End Try
                ' The dictionary is stored even after a table-level error, so that database is not
                ' read again.
                _libBlocks(db) = blocks
            End If
            Dim block As EdbRecord = Nothing
            blocks.TryGetValue(id, block)
            Return block
        End SyncLock
    End Function

    Public Function BlockRecord(id As Integer) As EdbRecord
        SyncLock _blockLock
            ' Only the id-to-position index is built on the first call. Records are read one by
            ' one as they are asked for. If building the index fails, an empty index is kept and
            ' every lookup gives Nothing.
            If _blocks Is Nothing Then
                _blocks = New Dictionary(Of Integer, EdbRecord)()
                Try
                    Dim table As EdbTable = Main.Table("Block")
                    _blockIndex = If(table Is Nothing, New Dictionary(Of Integer, Integer)(), table.BuildIdIndex())
                Catch ex As Exception
                    AppLog.Write("Table Block: " & ex.Message)
                    _blockIndex = New Dictionary(Of Integer, Integer)()
                End Try
            End If
            Dim block As EdbRecord = Nothing
            If _blocks.TryGetValue(id, block) Then Return block
            Dim position As Integer
            If _blockIndex.TryGetValue(id, position) Then
                Try
                    block = Main.Table("Block").ReadAt(position)
                Catch ex As Exception
                    AppLog.Write("Table Block: record {0}: {1}", id, ex.Message)
                End Try
            End If
            If block IsNot Nothing Then
                ' Blocks of type 161 or 229 are returned without being cached, so they are read
                ' from the table again on every request.
                If block.TypeId = 161 OrElse block.TypeId = 229 Then Return block
            End If
            ' Ids with no record, and records that failed to read, are cached as Nothing, so they
            ' are not looked up again.
            _blocks(id) = block
            Return block
        End SyncLock
    End Function

    Public Function ModelViewImage(blockId As Integer) As String
        ' The dictionary also serves as the lock. Each block id is handled once: the file path, or
        ' Nothing when there is no picture or writing failed, is stored and returned on later
        ' calls.
        SyncLock _modelViewFiles
            Dim pngFile As String = Nothing
            If _modelViewFiles.TryGetValue(blockId, pngFile) Then Return pngFile
            pngFile = Nothing
            Try
                ' The picture is taken from property 62491 of the block as a byte array. A missing
                ' block or a value of another type gives Nothing, and PngStart then returns -1.
                Dim data As Byte() = TryCast(BlockRecord(blockId)?.GetValue(62491), Byte())
                Dim start As Integer = PngStart(data)
                If start >= 0 Then
                    If _modelViewFolder Is Nothing Then
                        ' The project's temp folder is used when it exists. Otherwise a new folder
                        ' with a unique GUID name is made under the shared work folder, and only
                        ' that kind of folder is held through SharedFile.HoldFolder.
                        _modelViewFolder = If(Not String.IsNullOrEmpty(_tempFolder) AndAlso Directory.Exists(_tempFolder),
                                              Path.Combine(_tempFolder, "ModelViews"),
                                              SharedFile.WorkFolder("Temp", "ModelViews", Guid.NewGuid().ToString("N")))
                        Directory.CreateDirectory(_modelViewFolder)
                        If _modelViewFolder.StartsWith(SharedFile.WorkFolder("Temp", "ModelViews"), StringComparison.OrdinalIgnoreCase) Then
                            _modelViewHold = SharedFile.HoldFolder(_modelViewFolder)
                        End If
                    End If
                    pngFile = Path.Combine(_modelViewFolder, blockId.ToString(CultureInfo.InvariantCulture) & ".png")
                    ' An existing file is kept when its length matches the picture bytes after the
                    ' start offset. Otherwise it is written again.
                    If Not File.Exists(pngFile) OrElse New FileInfo(pngFile).Length <> data.Length - start Then
                        Using stream As New FileStream(pngFile, FileMode.Create, FileAccess.Write)
                            stream.Write(data, start, data.Length - start)
                        End Using
                    End If
                End If
            Catch ex As Exception
                AppLog.Write("Model view picture {0}: {1}", blockId, ex.Message)
                pngFile = Nothing
            End Try
            _modelViewFiles(blockId) = pngFile
            Return pngFile
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the offset of the eight-byte sequence checked below, or -1. Only offsets 0 to 64 are
    ''' searched. An array shorter than 8 bytes gives an upper bound below 0, so the loop does not
    ''' run.
    ''' </summary>
    Private Shared Function PngStart(data As Byte()) As Integer
        If data Is Nothing Then Return -1
        For i As Integer = 0 To Math.Min(64, data.Length - 8)
            If data(i) = 137 AndAlso data(i + 1) = 80 AndAlso data(i + 2) = 78 AndAlso data(i + 3) = 71 AndAlso
               data(i + 4) = 13 AndAlso data(i + 5) = 10 AndAlso data(i + 6) = 26 AndAlso data(i + 7) = 10 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function ArticleRefs() As List(Of EdbRecord)
        Return Main.Records("ArticleRef")
    End Function

    Public Function HasArticle(pn As String) As Boolean
        Dim context As New ArticleMatchContext()
        context.PartNumber = pn
        If String.IsNullOrEmpty(context.PartNumber) Then Return False
        ' Same match as ArticleValue and ArticleByPartNumber: the part number is compared with
        ' 22001 or 62041, ignoring case.
        Return Articles().Any(AddressOf context.MatchesRecordValue)
    End Function

    Public Function ArticleValue(pn As String, pid As Integer) As String
        If String.IsNullOrEmpty(pn) Then Return Nothing
        ' Scans every article on each call. When a matching article has an empty value, the scan
        ' moves on to later articles with the same part number.
        For Each article As EdbRecord In Articles()
            If String.Equals(article.GetUser(22001, 0), pn, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(article.GetString(62041), pn, StringComparison.OrdinalIgnoreCase) Then
                Dim value As String = article.GetUser(pid, 0)
                If Not String.IsNullOrEmpty(value) Then Return value
            End If
        Next
        Return Nothing
    End Function

    Public Function ManufacturerName(pn As String) As String
        If String.IsNullOrEmpty(pn) Then Return Nothing
        ' The map is built once from report text records. Texts carrying 22908 or 22001 are
        ' grouped into table rows by owner id and Y rounded to one decimal. For example, owner 42
        ' at Y 123.46 gives key "42|123.5". When there are no pages of type 22 or 30, all text
        ' records are used.
        If _manufacturerNames Is Nothing Then
            Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim rows As New Dictionary(Of String, Dictionary(Of Integer, String))()
            Dim reportPages As List(Of Sheet) = Pages.Where(Function(pg) pg.PageType = 22 OrElse pg.PageType = 30).ToList()
            Dim reportTexts As IEnumerable(Of EdbRecord) = If(reportPages.Count > 0,
                                                             reportPages.SelectMany(Function(pg) ReportTextsOf(pg)),
                                                             _texts.AllRecords())
            For Each rec As EdbRecord In reportTexts
                Dim pid As Integer = rec.GetInt(60941, 0)
                If pid = 22908 OrElse pid = 22001 Then
                    Dim position As PointD? = rec.GetPoint(60501)
                    Dim owner As EdbRef? = rec.GetRef(PID_OWNER_PARENT)
                    If position.HasValue AndAlso owner.HasValue Then
                        Dim rowKey As String = CStr(owner.Value.Id) & "|" & Math.Round(position.Value.Y, 1).ToString(CultureInfo.InvariantCulture)
                        Dim row As Dictionary(Of Integer, String) = Nothing
                        If Not rows.TryGetValue(rowKey, row) Then
                            row = New Dictionary(Of Integer, String)()
                            rows(rowKey) = row
                        End If
                        ' Within one row, a later text for the same PID overwrites an earlier one.
                        row(pid) = Text(rec.GetString(60511))
                    End If
                End If
            Next
            For Each cells As Dictionary(Of Integer, String) In rows.Values
                Dim manufacturer As String = Nothing
                Dim partNumber As String = Nothing
                If cells.TryGetValue(22908, manufacturer) AndAlso Not String.IsNullOrEmpty(manufacturer) AndAlso
                   cells.TryGetValue(22001, partNumber) AndAlso Not String.IsNullOrEmpty(partNumber) Then
                    ' The first row for a part number wins. The manufacturer is also stored under
                    ' "*" plus the article's short name (22007), so part numbers missing from the
                    ' reports can still be resolved through their company short name.
                    If Not names.ContainsKey(partNumber) Then
                        names(partNumber) = manufacturer
                    End If
                    Dim shortName As String = ArticleValue(partNumber, 22007)
                    If Not String.IsNullOrEmpty(shortName) AndAlso Not names.ContainsKey("*" & shortName) Then
                        names("*" & shortName) = manufacturer
                    End If
                End If
            Next
            _manufacturerNames = names
        End If
        Dim found As String = Nothing
        If _manufacturerNames.TryGetValue(pn, found) Then Return found
        ' When the part number is not in the report map, its article short name is first looked up
        ' in CompanyName, and only then under the "*" key from the reports.
        Dim companyShort As String = ArticleValue(pn, 22007)
        found = CompanyName(companyShort)
        If Not String.IsNullOrEmpty(found) Then Return found
        If Not String.IsNullOrEmpty(companyShort) AndAlso _manufacturerNames.TryGetValue("*" & companyShort, found) Then Return found
        Return Nothing
    End Function

    Public Function CompanyName(shortName As String) As String
        If String.IsNullOrEmpty(shortName) Then Return Nothing
        ' Built once from articles of type 135, keyed by 22900 or else 62041 and ignoring case.
        ' Entries need both a key and a full name (22908), and the first entry for a key wins.
        If _companies Is Nothing Then
            Dim companies As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each rec As EdbRecord In Articles()
                If rec.TypeId = 135 Then
                    Dim key As String = rec.GetUser(22900, 0)
                    If String.IsNullOrEmpty(key) Then
                        key = rec.GetString(62041)
                    End If
                    Dim fullName As String = rec.GetUser(22908, 0)
                    If Not String.IsNullOrEmpty(key) AndAlso Not String.IsNullOrEmpty(fullName) AndAlso Not companies.ContainsKey(key) Then
                        companies(key) = fullName
                    End If
                End If
            Next
            _companies = companies
        End If
        Dim found As String = Nothing
        Return If(_companies.TryGetValue(shortName, found), found, Nothing)
    End Function

    Public Function ArticleByPartNumber(pn As String) As EdbRecord
        Dim context As New ArticlePartContext()
        context.ExpectedLabel = pn
        If String.IsNullOrEmpty(context.ExpectedLabel) Then Return Nothing
        ' Returns the first article in table order. Nothing or an empty part number gives Nothing
        ' without any scan.
        Return Articles().FirstOrDefault(AddressOf context.MatchesRecordLabel)
    End Function

    Public Function ArticleWithTemplates(pn As String, Optional articleVariant As String = Nothing) As EdbRecord
        Dim fallback As EdbRecord = Nothing
        ' When a variant is given, an article with that part number and an exact variant match
        ' (62042, ignoring case) is returned first. If none matches, the search continues without
        ' the variant.
        If Not String.IsNullOrEmpty(articleVariant) Then
            For Each article As EdbRecord In Articles()
                If String.Equals(article.GetUser(22001, 0), pn, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(article.GetString(62041), pn, StringComparison.OrdinalIgnoreCase) Then
                    If String.Equals(article.GetString(62042), articleVariant, StringComparison.OrdinalIgnoreCase) Then
                        Return article
                    End If
                End If
            Next
        End If
        For Each article As EdbRecord In Articles()
            If String.Equals(article.GetUser(22001, 0), pn, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(article.GetString(62041), pn, StringComparison.OrdinalIgnoreCase) Then
                ' An article with a sub-object of kind 99 is preferred. Otherwise the first
                ' article with that part number is returned, or Nothing when none matches.
                If article.SubObjects.Any(Function(so) so.Kind = 99) Then
                    Return article
                End If
                If fallback Is Nothing Then
                    fallback = article
                End If
            End If
        Next
        Return fallback
    End Function

    ''' <summary>The frame a page names (11016), matched by form name.</summary>
    Private NotInheritable Class FrameMatchContext
        ''' <summary>
        ''' Set before MatchesSheetName is passed as a delegate to FirstOrDefault.
        ''' </summary>
        Public ExpectedName As String
        Public Function MatchesSheetName(s As Sheet) As Boolean
            Return String.Equals(s.Name, ExpectedName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>An article record whose part number (22001 or 62041) is PartNumber.</summary>
    Private NotInheritable Class ArticleMatchContext
        Public PartNumber As String
        Public Function MatchesRecordValue(r As EdbRecord) As Boolean
            Return String.Equals(r.GetUser(22001, 0), PartNumber, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(r.GetString(62041), PartNumber, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>An article record whose part number (22001 or 62041) is ExpectedLabel.</summary>
    Private NotInheritable Class ArticlePartContext
        Public ExpectedLabel As String
        Public Function MatchesRecordLabel(r As EdbRecord) As Boolean
            ' Delegates to ArticleMatchContext, so both contexts match part numbers in exactly the
            ' same way.
            Return New ArticleMatchContext With {.PartNumber = ExpectedLabel}.MatchesRecordValue(r)
        End Function
    End Class

    ''' <summary>
    ''' Resolves one "[n&lt;key…]" token of a QR code's text: property key (may be negative) on the
    ''' page whose record is sheetRef.
    ''' </summary>
    Public Function Properties(key As String, sheetRef As EdbRef?) As String
        ' Pages are searched before forms. When sheetRef has no value, or no record matches, sheet
        ' is Nothing and is still passed on.
        Dim sheet As Sheet = Pages.Concat(Forms).FirstOrDefault(Function(s) sheetRef.HasValue AndAlso s.Record IsNot Nothing AndAlso s.Record.Ref = sheetRef.Value)
        ' CInt throws on a key that is not numeric. The second argument is always 0 here.
        Return ResolveProperty(CInt(key), 0, sheet)
    End Function

    ''' <summary>The function definition (61381) of a part, comparable with FunctionTemplate.Definition.</summary>
    Public Function FunctionDefinitionNumber(r As EdbPropertySet) As Integer
        ' Gives -1 when the part has no 61381 value.
        Return r.GetInt(61381, -1)
    End Function

End Class
End Namespace
