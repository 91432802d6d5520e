' Builds a tree of group and leaf nodes that describes one article record for display. Build first
' creates the eight top-level groups in a fixed order. It then fills them from the fixed field
' table, the identification number, the document and hyperlink fields, the accessory and
' function-template sub-objects, and finally every remaining non-numeric user property. A shared
' set of handled pids keeps that last catch-all pass from repeating fields already placed. Prune
' then removes every group left without leaves.
Imports System.Globalization
Imports GalriLia.Edb

Namespace Model

''' <summary>
''' A node is a group exactly when Value is Nothing, so every leaf must get a non-Nothing Value or
''' Prune will treat it as an empty group and drop it.
''' </summary>
Public Class DetailNode
    Public Property Key As String
    'Het label van het blad
    Public Property Caption As String
    Public Property Value As String
    Public ReadOnly Property Children As New List(Of DetailNode)
    ''' <summary>
    ''' Only groups use this: the resolver turns it off for Other, Templates and Documents, and
    ''' leaves keep the default.
    ''' </summary>
    Public Property ExpandedByDefault As Boolean = True
    Public ReadOnly Property IsGroup As Boolean
        Get
            Return Value Is Nothing
        End Get
    End Property
End Class

''' <summary>Bouwt de lijst van detailgroepen voor één artikel. De lijst is een vaste
''' opsomming van gekende eigenschappen per zone (Algemeen, Gegevens, Technisch,
''' Documenten, Prijzen, Toebehoren, Functiesjablonen, Overige). Alleen velden die
''' waarde hebben, komen in beeld.</summary>
Public Module ArticleDetails

    ''' <summary>
    ''' Chooses how FormatValue turns a raw property string into display text and whether an empty
    ''' value is hidden.
    ''' </summary>
    Private Enum Fmt
        Text
        Mm       ' afmetingen
        Kg
        Mm2
        Count
        Surface
    End Enum

    ''' <summary>Eén te tonen eigenschap: pid, naam (NL/EN) en weergave-eenheid.</summary>
    Private Structure Item
        ''' <summary>
        ''' Must be a key of GroupNames, otherwise the resolver's dictionary lookup throws when the
        ''' group is first requested.
        ''' </summary>
        Public Group As String
        Public Pid As Integer
        Public DutchName As String
        Public EnglishName As String
        Public Format As Fmt
        Public Sub New(groupKey As String, pidValue As Integer, nl As String, en As String,
                       Optional displayFormat As Fmt = Fmt.Text)
            Me.Group = groupKey : Me.Pid = pidValue : Me.DutchName = nl : Me.EnglishName = en : Me.Format = displayFormat
        End Sub
    End Structure

    ''' <summary>Groepsleutel met de Nederlandse en Engelse naam van de groep.</summary>
    Private ReadOnly GroupNames As New Dictionary(Of String, (String, String)) From {
        {"General", ("Algemeen", "General")},
        {"General/Mounting", ("Montagegegevens", "Mounting data")},
        {"General/Mounting/Dimensions", ("Afmetingen", "Dimensions")},
        {"Data", ("Gegevens", "Data")},
        {"Technical", ("Technische gegevens", "Technical data")},
        {"Documents", ("Documenten", "Documents")},
        {"Prices", ("Prijzen", "Prices")},
        {"Accessories", ("Toebehoren", "Accessories")},
        {"Templates", ("Functiesjablonen", "Function templates")},
        {"Other", ("Overige", "Other")}
    }

    ''' <summary>Vaste velden in de volgorde van weergave.</summary>
    Private ReadOnly Items As Item() = {
        New Item("General", 22001, "Artikelnummer", "Part number"),
        New Item("General", 22002, "Typenummer", "Type number"),
        New Item("General", 22003, "Bestelnummer", "Order number"),
        New Item("General", 22024, "Variant", "Variant"),
        New Item("General", 22004, "Artikel: Omschrijving 1", "Part: Designation 1"),
        New Item("General", 22005, "Artikel: Omschrijving 2", "Part: Designation 2"),
        New Item("General", 22006, "Artikel: Omschrijving 3", "Part: Designation 3"),
        New Item("General", 22009, "Beschrijving", "Note"),
        New Item("General", 22007, "Fabrikant", "Manufacturer"),
        New Item("General", 22008, "Leverancier", "Supplier"),
        New Item("General/Mounting/Dimensions", 22013, "Breedte", "Width", Fmt.Mm),
        New Item("General/Mounting/Dimensions", 22012, "Hoogte", "Height", Fmt.Mm),
        New Item("General/Mounting/Dimensions", 22014, "Diepte", "Depth", Fmt.Mm),
        New Item("General", 22010, "Grafische macro", "Graphical macro"),
        New Item("General", 22045, "Afbeeldingsbestand", "Image file"),
        New Item("General", 22046, "Gewicht", "Weight", Fmt.Kg),
        New Item("General", 22047, "Benodigde ruimte", "Space requirement", Fmt.Mm2),
        New Item("General", 22022, "Montageoppervlak", "Mounting surface", Fmt.Surface),
        New Item("General", 22215, "Middenverschil", "Center offset", Fmt.Mm),
        New Item("General", 22211, "Clip-on-hoogte", "Clip-on height", Fmt.Mm),
        New Item("General", 22268, "Inbouwdiepte", "Installation depth", Fmt.Mm),
        New Item("Data", 22145, "Schemamacro", "Schematic macro"),
        New Item("Data", 22941, "Aansluitbeeld", "Connection image"),
        New Item("Technical", 22033, "Spanning", "Voltage"),
        New Item("Technical", 22070, "Spanningstype", "Voltage type"),
        New Item("Technical", 22071, "Stroom", "Current"),
        New Item("Technical", 22072, "Schakelvermogen", "Switching capacity"),
        New Item("Technical", 22074, "Max. verliesvermogen", "Max. power dissipation"),
        New Item("Technical", 22017, "Technische waarden", "Technical characteristics"),
        New Item("Prices", 22422, "Aantal/verpakking", "Quantity/packaging", Fmt.Count)
    }

    ''' <summary>Pid's die niet bij Overige worden getoond.</summary>
    Private ReadOnly Hidden As New HashSet(Of Integer) From {
        22000, 22023, 22060, 22208, 22209, 22901, 22902, 22980, 22981, 22982, 22983,
        22985, 22986
    }

    ''' <summary>Pid's waarvan een niet-lege waarde één document of hyperlink aangeeft.</summary>
    Private ReadOnly DocumentPids As Integer() =
        {22149, 22150, 22151, 22235, 22236, 22237, 22238, 22239}

    ''' <summary>Bouwt de groepenstructuur.</summary>
    Public Function Build(project As EplanProject, article As EdbRecord) As List(Of DetailNode)
        ' Used only to format the measurement values, so decimals follow the project's culture
        ' rather than the UI culture.
        Dim culture = project.ProjectCulture()
        ' Group keys are matched exactly and case-sensitively.
        Dim GroupsByKey As New Dictionary(Of String, DetailNode)(StringComparer.Ordinal)
        Dim RootNodes As New List(Of DetailNode)

        ' Zoekt een groep op of maakt ze aan, samen met haar bovenliggende groepen.
        Dim GroupResolver As Func(Of String, DetailNode) = Nothing
        ' Declared as Nothing first and assigned afterwards so the lambda can call itself for the
        ' parent key. Example: "General/Mounting/Dimensions" has its last slash at index 16, so it
        ' resolves "General/Mounting", which in turn attaches to the existing root "General".
        GroupResolver = Function(key As String) As DetailNode
                            Dim g As DetailNode = Nothing
                            If GroupsByKey.TryGetValue(key, g) Then Return g

                            ' Only the English name (Item2) is used, as the fallback caption; the
                            ' text key swaps slashes for dots, e.g.
                            ' "Article.Group.General.Mounting.Dimensions".
                            Dim mapping = GroupNames(key)
                            Dim n As New DetailNode With {
                                .Key = key,
                                .Caption = Lang.GetText("Article.Group." & key.Replace("/"c, "."c), mapping.Item2),
                                .ExpandedByDefault = Not key = "Other" AndAlso
                                                     Not key = "Templates" AndAlso
                                                     Not key = "Documents"}
                            g = n
                            ' Registered before its parent is resolved; this is harmless because
                            ' the parent always has a different, shorter key.
                            GroupsByKey(key) = g

                            Dim slash = key.LastIndexOf("/"c)
                            ' A subgroup is appended after whatever leaves its parent already
                            ' holds. Mounting is first requested by Width, so it sits after
                            ' Supplier and before Graphical macro.
                            If slash < 0 Then RootNodes.Add(g) Else GroupResolver(key.Substring(0, slash)).Children.Add(g)
                            Return g
                        End Function

        ' Creating the top-level groups up front fixes their order regardless of which ones get
        ' content; Prune removes the empty ones later.
        For Each groupKey In {"General", "Data", "Technical", "Documents", "Prices", "Accessories", "Templates", "Other"}
            GroupResolver(groupKey)
        Next

        Dim handled As New HashSet(Of Integer)

        ' --- vaste velden, per groep ---
        For Each it In Items
            ' Marked as handled even when no value is shown, so the Other pass never lists a table
            ' field.
            handled.Add(it.Pid)
            Dim raw = article.GetUser(it.Pid, 0)
            ' FormatValue returns Nothing to hide a field. Mm, Kg, Mm2 and Surface values are
            ' never Nothing, so width, weight and similar rows always appear, even as "0.00 mm" or
            ' "Not defined".
            Dim value = FormatValue(project, raw, it.Format, culture)
            If value Is Nothing Then Continue For
            GroupResolver(it.Group).Children.Add(New DetailNode With {
                .Caption = Lang.GetText("Article.P" & it.Pid.ToString(CultureInfo.InvariantCulture), it.EnglishName),
                .Value = value})
        Next

        ' --- Identificatienummer: alleen bij een niet-lege waarde die niet 0 is. De
        '     waarde van pid 22209 dient als label. ---
        Dim idNumber = article.GetUser(22208, 0)
        ' The raw value is shown without project.Text, and "0" counts as absent. Pids 22208 and
        ' 22209 are not marked handled; the Hidden set keeps them out of Other.
        If Not String.IsNullOrEmpty(idNumber) AndAlso idNumber <> "0" Then
            ' The label comes from the record itself when present, otherwise from the translated
            ' default.
            Dim idLabel = article.GetUser(22209, 0)
            GroupResolver("General").Children.Add(New DetailNode With {
                .Caption = If(String.IsNullOrEmpty(idLabel),
                              Lang.GetText("Article.IdNumber", "Identification number"), idLabel),
                .Value = idNumber})
        End If

        ' --- Documenten: genummerde velden Document 1 t/m n (Hyperlink 1 t/m n) ---
        Dim nDocs = 0, nLinks = 0
        ' Documents and hyperlinks are numbered separately. Example: values "a.pdf", one starting
        ' with "http", then "b.pdf" give Document 1, Hyperlink 1 and Document 2.
        For Each documentPid In DocumentPids
            handled.Add(documentPid)
            Dim link = project.Text(article.GetUser(documentPid, 0))
            If String.IsNullOrWhiteSpace(link) Then Continue For
            link = link.Trim()
            Dim caption As String
            ' The check is case-insensitive, so any value beginning with "http" or "HTTPS" counts
            ' as a hyperlink.
            If link.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                nLinks += 1 : caption = Lang.GetText("Article.Hyperlink", "Hyperlink {0}", nLinks)
            Else
                nDocs += 1 : caption = Lang.GetText("Article.Document", "Document {0}", nDocs)
            End If
            GroupResolver("Documents").Children.Add(New DetailNode With {
                .Caption = caption, .Value = link})
        Next

        ' --- Toebehoren: subobjecten van soort 215. ---
        For Each [sub] In article.SubObjects.Where(Function(x) x.Kind = 215)
            ' Accessory entries without a part number are skipped.
            Dim partNumber = [sub].GetUser(21009, 0)
            If String.IsNullOrEmpty(partNumber) Then Continue For
            Dim qty = [sub].GetUser(21010, 0)
            ' The accessory's designation comes from the article found by that part number.
            ' Example: quantity "2" and designation "Relay" give "2 x  Relay"; with no designation
            ' the value is "2 x".
            Dim subText = project.Text(project.ArticleByPartNumber(partNumber)?.GetUser(22004, 0))
            GroupResolver("Accessories").Children.Add(New DetailNode With {
                .Caption = partNumber,
                .Value = If(String.IsNullOrEmpty(qty), "1", qty) & " x" &
                         If(String.IsNullOrEmpty(subText), "", "  " & subText)})
        Next

        ' --- Functiesjablonen: subobjecten van soort 99 met hun onderdelen
        '     (pid 21000[1..64]). ---
        For Each [sub] In article.SubObjects.Where(Function(x) x.Kind = 99)
            Dim parts As New List(Of String)
            ' Reads the parts at indexes 1 to 64 and stops at the first empty one, so anything
            ' after a gap is not shown. With no parts the value is "-".
            For i = 1 To 64
                Dim part = [sub].GetUser(21000, i)
                If String.IsNullOrEmpty(part) Then Exit For
                parts.Add(part)
            Next
            Dim definition = [sub].GetInt(61381, 0)
            GroupResolver("Templates").Children.Add(New DetailNode With {
                .Caption = DefinitionText(definition),
                .Value = If(parts.Count = 0, "-", String.Join(" ", parts))})
        Next

        ' --- Overige: alle nog niet verwerkte eigenschappen met een niet-numerieke waarde ---
        For Each up In article.UserProps.OrderBy(Function(x) x.Pid).ThenBy(Function(x) x.Index)
            ' Properties are visited by pid and then index, so the Other group has a stable order.
            If handled.Contains(up.Pid) OrElse Hidden.Contains(up.Pid) Then Continue For
            Dim t = project.Text(up.ValueText())
            If String.IsNullOrWhiteSpace(t) Then Continue For
            ' Pure integers are skipped, e.g. " -3 " (sign and surrounding spaces are allowed),
            ' but "1.5" or a number too large for Long is still shown.
            If Long.TryParse(t.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, Nothing) Then Continue For

            ' When no name is known, the caption falls back to a generic "Property {pid}" text.
            Dim nameText = PropertyNames.Name(up.Pid)
            If nameText Is Nothing Then
                nameText = Lang.GetText("Article.Property", "Property {0}", up.Pid.ToString(CultureInfo.InvariantCulture))
            End If
            ' Indexed entries get a suffix, e.g. a property at index 2 becomes "Name[2]"; index 0
            ' gets none.
            Dim caption = nameText & If(up.Index > 0, "[" & up.Index & "]", "")
            GroupResolver("Other").Children.Add(New DetailNode With {.Caption = caption, .Value = t.Trim})
        Next

        ' Runs only after every group has been filled.
        Prune(RootNodes)
        Return RootNodes
    End Function

    ''' <summary>Verwijdert lege groepen recursief.</summary>
    Private Sub Prune(list As List(Of DetailNode))
        ' Walks backwards so RemoveAt does not shift entries that have not been visited yet.
        For i = list.Count - 1 To 0 Step -1
            If list(i).IsGroup Then
                ' Children are pruned first, so a group whose only children were empty subgroups
                ' is removed too.
                Prune(list(i).Children)
                If list(i).Children.Count = 0 Then list.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the field should not be shown.
    ''' </summary>
    Private Function FormatValue(project As EplanProject, raw As String,
                                 format As Fmt, culture As CultureInfo) As String
        If raw Is Nothing Then raw = ""
        Select Case format
            Case Fmt.Mm, Fmt.Kg, Fmt.Mm2
                ' Komma of punt als decimaalteken.
                Dim value As Double
                ' A comma is turned into a period before the invariant parse. Example: "12,5"
                ' becomes 12.5 and shows as "12.50 mm" in the project's culture; unparseable text
                ' shows as 0.00.
                If Not Double.TryParse(raw.Replace(","c, "."c),
                                       NumberStyles.Float, CultureInfo.InvariantCulture, value) Then value = 0
                Dim unit = If(format = Fmt.Kg, " kg", If(format = Fmt.Mm, " mm", " mm²"))
                Return value.ToString("0.00", culture) & unit

            Case Fmt.Count
                ' The raw count is shown unchanged, without project.Text.
                Return If(String.IsNullOrEmpty(raw), Nothing, raw)

            Case Fmt.Surface
                ' An empty value or "0" shows as "Not defined" instead of being hidden.
                Return If(raw = "" OrElse raw = "0", Lang.GetText("Article.NotDefined", "Not defined"), raw)

            Case Else
                ' Text fields go through the project's text lookup, and an empty or whitespace
                ' result hides the row.
                Dim value = project.Text(raw)
                Return If(String.IsNullOrWhiteSpace(value), Nothing, value.Trim())
        End Select
    End Function

    ''' <summary>De tekst bij het definitieveld van een functiedefinitie: 201/202
    ''' NO/NC-contact, 301 PLC-kaart, 400 kabel; overige nummers krijgen hun
    ''' definitienummer.</summary>
    Private Function DefinitionText(def As Integer) As String
        Select Case def
            Case 201 : Return Lang.GetText("Article.Def201", "NO contact")
            Case 202 : Return Lang.GetText("Article.Def202", "NC contact")
            Case 301 : Return Lang.GetText("Article.Def301", "PLC card")
            Case 400 : Return Lang.GetText("Article.Def400", "Cable")
            ' Unknown definitions show their number, e.g. 305 gives "Function definition 305".
            Case Else : Return Lang.GetText("Article.Def", "Function definition {0}", def.ToString(CultureInfo.InvariantCulture))
        End Select
    End Function

End Module

End Namespace
