''' <summary>
''' Mehrsprachigkeit mit englischem Quelltext als Rückfall.
''' <c>GetText("key", "English text", args)</c> liefert die Übersetzung der aktiven
''' Sprache; fehlt sie oder ist die Sprache Englisch, kommt der englische Text.
''' <c>{0}</c>-Platzhalter werden mit den Argumenten gefüllt.
''' <para>
''' Sprachdateien liegen als <c>&lt;Code&gt;.json</c> im Ordner
''' <c>Languages</c> neben dem Programm. <see cref="WriteKeys"/> schreibt alle
''' benutzten Schlüssel nach <c>en.json</c> und bei fremder Sprache die
''' fehlenden nach <c>&lt;Code&gt;.missing.json</c>.
''' </para>
''' <para>
''' <see cref="Apply"/> übersetzt die Texte von Steuerelementen, Spalten und
''' Menüeinträgen eines Fensters über Schlüssel
''' <c>&lt;Fenstertyp&gt;.&lt;Name&gt;</c>; <see cref="Exclude"/> nimmt
''' Objekte davon aus.
''' </para>
''' </summary>
Public NotInheritable Class Lang

    ''' <summary>Aktiver Code; <c>en</c> liefert den Quelltext.</summary>
    Public Shared Property Code As String = "en"

    ''' <summary>Feuert nach <see cref="Load"/> — offene Fenster setzen
    ''' ihre Texte neu.</summary>
    Public Shared Event Changed As EventHandler

    ''' <summary>Der Ordner <c>Languages</c> neben dem Programm.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(Application.StartupPath, "Languages")
        End Get
    End Property

    ' Geladenes Wörterbuch und benutzte Schlüssel, gemeinsam gesperrt.
    Private Shared _texts As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private Shared ReadOnly _used As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
    Private Shared ReadOnly _original As New Runtime.CompilerServices.ConditionalWeakTable(Of Object, String)
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

#Region "T — der Nachschlag"

    ''' <summary>Gibt die Übersetzung zum Schlüssel zurück, sonst den
    ''' englischen Quelltext, formatiert mit <paramref name="args"/>.
    ''' Der Schlüssel wird mit dem englischen Text vermerkt, damit
    ''' <see cref="WriteKeys"/> ihn ausgeben kann.</summary>
    ''' <param name="key">Ein stabiler Schlüssel je Text.</param>
    ''' <param name="english">Der englische Text — Vorlage für die
    ''' Übersetzung und Rückfall zugleich.</param>
    ''' <param name="args">Platzhalter <c>{0}</c> ff. in <paramref name="english"/>.</param>
    Public Shared Function GetText(ByVal key As String, ByVal english As String, ByVal ParamArray args() As Object) As String
        ' "\n" im Text steht für einen Zeilenumbruch.
        If english IsNot Nothing AndAlso english.Contains("\n") Then english = english.Replace("\n", ControlChars.Lf)
        Dim translated As String = Nothing
        SyncLock _lock
            ' The last English text passed for a key wins, and WriteKeys writes exactly this
            ' value.
            _used(key) = english
            ' An empty translation counts as missing, so a stub entry shows English instead of a
            ' blank text.
            If Not _texts.TryGetValue(key, translated) OrElse String.IsNullOrEmpty(translated) Then
                translated = english
            End If
        End SyncLock
        ' Without arguments the text is not formatted, so literal braces stay as they are.
        If args Is Nothing OrElse args.Length = 0 Then Return translated
        Try
            Return String.Format(translated, args)
        Catch ex As FormatException
            AppLog.Write("Language {0}: text {1} has wrong placeholders", Code, key)
            ' Bad placeholders in a translation fall back to the English text. If that one is also
            ' wrong, the FormatException reaches the caller.
            Return String.Format(english, args)
        End Try
    End Function

#End Region

#Region "Sprachen finden und laden"

    ''' <summary>Alle Sprachdateien im Ordner <c>Languages</c>; das
    ''' eingebaute <c>en</c> ist immer dabei.</summary>
    ''' <returns>(Code, Name) Liste, Namen aus dem Eintrag
    ''' <c>_language</c> der Datei.</returns>
    Public Shared Function Available() As List(Of (Code As String, Name As String))
        Dim list As New List(Of (Code As String, Name As String)) From {
            ("en", "English")
        }
        Try
            If IO.Directory.Exists(Folder) Then
                For Each file In IO.Directory.GetFiles(Folder, "*.json").OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                    Dim fileCode = IO.Path.GetFileNameWithoutExtension(file)
                    ' Names with a dot, such as the generated missing-key files, are skipped. So
                    ' is en.json, which holds the source texts. English is already first in the
                    ' list.
                    If fileCode.Contains("."c) OrElse fileCode.Equals("en", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim name = fileCode
                    Dim table = ReadFile(file)
                    Dim n As String = Nothing
                    ' An unreadable file, or one without _language, is still listed under its file
                    ' code.
                    If table IsNot Nothing AndAlso table.TryGetValue("_language", n) AndAlso Not String.IsNullOrEmpty(n) Then name = n
                    list.Add((fileCode, name))
                Next
            End If
        Catch ex As Exception
            AppLog.Write("Languages folder {0} not readable: {1}", Folder, ex.Message)
        End Try
        Return list
    End Function

    ''' <summary>Lädt das Wörterbuch für <paramref name="languageCode"/>
    ''' und löst <see cref="Changed"/> aus. Für <c>en</c> wird kein
    ''' Wörterbuch geladen, es gilt der Quelltext.</summary>
    Public Shared Sub Load(ByVal languageCode As String)
        Dim activeCode = If(String.IsNullOrWhiteSpace(languageCode), "en", languageCode.Trim())
        Dim table As Dictionary(Of String, String) = Nothing
        If Not activeCode.Equals("en", StringComparison.OrdinalIgnoreCase) Then
            Dim path = IO.Path.Combine(Folder, activeCode & ".json")
            If IO.File.Exists(path) Then table = ReadFile(path)
            If table Is Nothing Then
                AppLog.Write("Language {0}: {1} missing or not readable, English used", activeCode, path)
                ' A missing or unreadable file switches to English, so Load never leaves Code
                ' naming a language without a loaded table.
                activeCode = "en"
            End If
        End If
        SyncLock _lock
            _texts = If(table, New Dictionary(Of String, String)(StringComparer.Ordinal))
            Code = activeCode
        End SyncLock
        AppLog.Write("Program language: {0} ({1} texts)", activeCode, _texts.Count)
        ' Raised with no sender on the calling thread, also after a fallback to English.
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

#End Region

#Region "Dateien lesen"

    ''' <summary>Liest eine Sprachdatei; bei Fehlern <c>Nothing</c>.</summary>
    Private Shared Function ReadFile(ByVal f As String) As Dictionary(Of String, String)
        Try
            ' The file must be one flat JSON object of strings. Anything else throws, and the file
            ' counts as unreadable.
            Dim table = Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, String))(IO.File.ReadAllText(f))
            If table Is Nothing Then Return Nothing
            Dim cleaned As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each kv In table
                If kv.Value IsNot Nothing Then cleaned(kv.Key) = kv.Value
            Next
            Return cleaned
        Catch ex As Exception
            AppLog.Write("Language file {0} not readable: {1}", f, ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Apply"

    ''' <summary>Übersetzt die Texte eines Fensters über Schlüssel statt
    ''' einzelner <c>Me.Text = "..."</c>-Zeilen. <list type="bullet">
    ''' <item><c>Control.Text</c> und <c>ToolStripItem.Text</c> mit
    ''' Schlüssel <c>Fenstertyp.Name</c>.</item>
    ''' <item>Spaltenüberschriften von ListView-Steuerelementen.</item>
    ''' <item>Einträge von ToolStrips, Kontextmenüs und Untermenüs.</item>
    ''' </list></summary>
    ''' <param name="root">Wurzelfenster. Erstaufruf im Konstruktor,
    ''' erneuter Aufruf bei <see cref="Changed"/>.</param>
    Public Shared Sub Apply(ByVal root As Control)
        If root Is Nothing Then Exit Sub
        ApplyControl(root, root.GetType().Name, root, True)
    End Sub

    ''' <summary>Nimmt Fenster, Steuerelemente und Menüeinträge von
    ''' <see cref="Apply"/> aus. Hält nur einen schwachen Bezug.</summary>
    ''' <param name="objs">Auszunehmende Objekte.</param>
    Public Shared Sub Exclude(ByVal ParamArray objs() As Object)
        For Each o In objs
            If o IsNot Nothing Then _excluded.Remove(o) : _excluded.Add(o, Nothing)
        Next
    End Sub

    Private Shared ReadOnly _excluded As New Runtime.CompilerServices.ConditionalWeakTable(Of Object, Object)

    Private Shared Function IsExcluded(ByVal o As Object) As Boolean
        Dim probe As Object = Nothing
        Return o IsNot Nothing AndAlso _excluded.TryGetValue(o, probe)
    End Function

    Private Shared Sub ApplyControl(ByVal c As Control, ByVal prefix As String, ByVal owner As Control, ByVal isRoot As Boolean)
        ' An excluded control skips its whole subtree, including children, columns and menus.
        If IsExcluded(c) Then Exit Sub
        ' A nested form or user control starts its own key prefix, so its texts keep the same keys
        ' wherever it is placed.
        If Not isRoot AndAlso (TypeOf c Is Form OrElse TypeOf c Is UserControl) Then
            prefix = c.GetType().Name
            owner = c
        End If
        If HasOwnText(c) Then c.Text = Translate(c, prefix & "." & c.Name, c.Text)
        Dim lv = TryCast(c, ListView)
        If lv IsNot Nothing Then
            For Each col As ColumnHeader In lv.Columns
                ' Designer columns often have no Name, so the owner's field holding the column
                ' supplies it. Columns with neither are left as they are.
                Dim name = If(String.IsNullOrEmpty(col.Name), FieldName(owner, col), col.Name)
                If Not String.IsNullOrEmpty(name) AndAlso Not String.IsNullOrEmpty(col.Text) Then
                    col.Text = Translate(col, prefix & "." & name, col.Text)
                End If
            Next
        End If
        Dim ts = TryCast(c, ToolStrip)
        ' Menu items at every depth use the window prefix plus their own name, so item names must
        ' be unique per window.
        If ts IsNot Nothing Then ApplyItems(ts.Items, prefix)
        If c.ContextMenuStrip IsNot Nothing Then ApplyItems(DirectCast(c.ContextMenuStrip, ToolStrip).Items, prefix)
        For Each child As Control In c.Controls
            ApplyControl(child, prefix, owner, False)
        Next
    End Sub

    Private Shared Function FieldName(ByVal owner As Control, ByVal o As Object) As String
        If owner Is Nothing OrElse o Is Nothing Then Return Nothing
        Dim map As Dictionary(Of Object, String) = Nothing
        If Not _fieldNames.TryGetValue(owner, map) Then
            map = New Dictionary(Of Object, String)(New ReferenceComparer())
            Dim typ As Type = owner.GetType()
            ' Walks from the concrete type up to, but not into, Form or UserControl, so only
            ' fields declared in between are mapped.
            Do While typ IsNot Nothing AndAlso typ IsNot GetType(Form) AndAlso typ IsNot GetType(UserControl)
                For Each fi In typ.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    If fi.FieldType.IsValueType OrElse fi.FieldType Is GetType(String) Then Continue For
                    Dim val As Object = Nothing
                    Try
                        val = fi.GetValue(owner)
                    Catch
                    End Try
                    ' When several fields hold the same object, the first one found wins, and
                    ' derived types are searched first.
                    If val Is Nothing OrElse map.ContainsKey(val) Then Continue For
                    Dim nm = fi.Name
                    ' A field named "_x" with a property "x" on the same type is keyed by the
                    ' property name.
                    If nm.StartsWith("_") AndAlso typ.GetProperty(nm.Substring(1),
                            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly) IsNot Nothing Then
                        nm = nm.Substring(1)
                    End If
                    map(val) = nm
                Next
                typ = typ.BaseType
            Loop
            ' The map is built once per owner and kept as long as the owner lives. Fields assigned
            ' later are not found.
            _fieldNames.Remove(owner) : _fieldNames.Add(owner, map)
        End If
        Dim res As String = Nothing
        map.TryGetValue(o, res)
        Return res
    End Function

    Private Shared ReadOnly _fieldNames As New Runtime.CompilerServices.ConditionalWeakTable(Of Object, Dictionary(Of Object, String))

    Private Shared Sub ApplyItems(ByVal items As ToolStripItemCollection, ByVal prefix As String)
        For Each item As ToolStripItem In items
            If IsExcluded(item) Then Continue For
            ' Separators and items without a name or text keep their text, but their sub-items are
            ' still visited.
            If Not String.IsNullOrEmpty(item.Name) AndAlso Not String.IsNullOrEmpty(item.Text) AndAlso TypeOf item IsNot ToolStripSeparator Then
                item.Text = Translate(item, prefix & "." & item.Name, item.Text)
            End If
            Dim dd = TryCast(item, ToolStripDropDownItem)
            If dd IsNot Nothing AndAlso dd.HasDropDownItems Then ApplyItems(dd.DropDownItems, prefix)
        Next
    End Sub

    ''' <summary>Ob das Steuerelement einen eigenen beschriftenden
    ''' <c>Text</c> hat. Bei Eingabefeldern, Listen, Bäumen, Tabellen und
    ''' Formularen ist der Text keine Beschriftung.</summary>
    Private Shared Function HasOwnText(ByVal c As Control) As Boolean
        ' Unnamed or empty controls stay untouched. A form's own Text, the window title, is never
        ' set here.
        If String.IsNullOrEmpty(c.Name) OrElse String.IsNullOrEmpty(c.Text) Then Return False
        Select Case True
            Case TypeOf c Is TextBoxBase, TypeOf c Is ComboBox, TypeOf c Is ListControl, TypeOf c Is TreeView,
                 TypeOf c Is ListView, TypeOf c Is DataGridView, TypeOf c Is UpDownBase, TypeOf c Is Form
                Return False
        End Select
        Return True
    End Function

    Private Shared Function Translate(ByVal o As Object, ByVal key As String, ByVal current As String) As String
        Dim original As String = Nothing
        ' The first text seen per object is kept as the source. After a language change the
        ' control already shows translated text, so reusing it would translate a translation. Weak
        ' keys let disposed objects go.
        If Not _original.TryGetValue(o, original) Then
            original = current
            _original.Remove(o) : _original.Add(o, original)
        End If
        Return GetText(key, original)
    End Function

#End Region

#Region "Schreiben"

    ''' <summary>Schreibt alle benutzten Texte nach <c>en.json</c> und, bei
    ''' fremder Sprache, alle nicht übersetzten als
    ''' <c>&lt;Code&gt;.missing.json</c>.</summary>
    ''' <returns>Geschriebene Dateien.</returns>
    Public Shared Function WriteKeys() As List(Of String)
        Dim written As New List(Of String)
        IO.Directory.CreateDirectory(Folder)
        Dim used As SortedDictionary(Of String, String)
        Dim texts As Dictionary(Of String, String)
        SyncLock _lock
            ' Copies are taken under the lock so the file writes run without holding it.
            used = New SortedDictionary(Of String, String)(_used, StringComparer.Ordinal)
            texts = New Dictionary(Of String, String)(_texts, StringComparer.Ordinal)
        End SyncLock
        Dim json As New Text.Json.JsonSerializerOptions With {
            .WriteIndented = True, .Encoder = Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
        Dim enPath = IO.Path.Combine(Folder, "en.json")
        Dim en As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        ' Keys from an earlier en.json are kept even when this run did not use them. Texts used
        ' now overwrite them.
        Dim existing = If(IO.File.Exists(enPath), ReadFile(enPath), Nothing)
        If existing IsNot Nothing Then
            For Each kv In existing
                en(kv.Key) = kv.Value
            Next
        End If
        For Each kv In used
            en(kv.Key) = kv.Value
        Next
        en("_language") = "English"
        IO.File.WriteAllText(enPath, Text.Json.JsonSerializer.Serialize(en, json))
        written.Add(enPath)
        If Not Code.Equals("en", StringComparison.OrdinalIgnoreCase) Then
            Dim missing As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
            For Each kv In en
                ' An entry with an empty translation counts as missing here, since T shows
                ' English for it.
                If kv.Key <> "_language" AndAlso (Not texts.ContainsKey(kv.Key) OrElse String.IsNullOrEmpty(texts(kv.Key))) Then missing(kv.Key) = kv.Value
            Next
            Dim missingPath = IO.Path.Combine(Folder, Code & ".missing.json")
            IO.File.WriteAllText(missingPath, Text.Json.JsonSerializer.Serialize(missing, json))
            written.Add(missingPath)
        End If
        Return written
    End Function

#End Region

    ''' <summary>Vergleicht Objekte nach Identität (net48 hat keinen ReferenceEqualityComparer).</summary>
    Private NotInheritable Class ReferenceComparer
        Implements IEqualityComparer(Of Object)
        Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function
        Public Shadows Function GetHashCode(o As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(o)
        End Function
    End Class

End Class
