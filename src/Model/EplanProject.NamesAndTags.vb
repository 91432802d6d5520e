' Reads project settings from the Settings sub-database into the model's language,
' cross-reference, display and symbol-library properties, and derives display strings from EDB
' records: page names, structure paths, point designations and device tags. The structure helpers
' share the `_locations` lookup. `StructureOf`, `LevelName` and `PartDescriptionsOf` each walk
' parent references (pid 60084) upward until they reach a record whose kind is a multiple of 100.
' `NaturalCompare` and `ComparePages` supply the ordering used for sheets: structure sort values
' first, then page name, then record id.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports GalriLia.Edb

Namespace Model

''' <summary>
''' In-memory model of one Eplan project: the project settings and the project page list.
''' Interprets the EDB property data (pages, sheets, symbols, texts, functions, lines).
''' </summary>
Partial Public Class EplanProject
    Implements IDisposable

    ''' <summary>
    ''' Looks first in the `_projectInfoValues` cache keyed by (pid, 0) and falls back to the
    ''' project record only on a cache miss. The result is trimmed, and whitespace-only or absent
    ''' values both come back as Nothing, so callers need only a single Nothing check.
    ''' </summary>
    Private Function ProjectInfoValue(pid As Integer) As String
        Dim value As String = Nothing
        If Not _projectInfoValues.TryGetValue((pid, 0), value) AndAlso ProjectRecord IsNot Nothing Then
            value = ProjectRecord.GetUser(pid, 0)
        End If
        If value Is Nothing Then Return Nothing
        value = value.Trim()
        Return If(value.Length = 0, Nothing, value)
    End Function

    ''' <summary>
    ''' Maps negative pids in the signed 16-bit range onto their unsigned equivalent, e.g. -1
    ''' becomes 65535 and -32768 becomes 32768. Other values pass through unchanged.
    ''' </summary>
    Public Shared Function NormalizePid(pid As Integer) As Integer
        If pid < 0 AndAlso pid >= -32768 Then
            Return pid + 65536
        End If
        Return pid
    End Function

    ''' <summary>
    ''' The settings records may come in any order. The language branches therefore keep the rule
    ''' that DISPLAYED_LANGUAGES always overrides DisplayLanguage, while SOURCE_LANGUAGE only fills
    ''' it when it is still empty. The two terminal compatibility values are collected during the
    ''' loop and combined after it.
    ''' </summary>
    Private Sub ReadSettings()
        Dim settingsDb As EdbDatabase = SubDatabases.FirstOrDefault(Function(d) d.Name.Equals("Settings.xdb", StringComparison.OrdinalIgnoreCase))
        Dim symbolLibNames As New List(Of String)
        Dim useTargetOri As String = Nothing
        Dim useTargetOriUpdated As String = Nothing
        If settingsDb IsNot Nothing Then
            For Each rec As EdbRecord In settingsDb.Records("Setting")
                Dim settingName As String = rec.GetString(65503)
                If settingName Is Nothing Then Continue For
                If settingName = "TrDMProject.EmbeddedMasterDataLibraries.SymbolLibs" Then
                    For Each prop As EdbProp In rec.AllProps
                        ' Every matching byte-array property replaces the list, so the last one
                        ' encountered wins.
                        If prop.Pid < 60000 AndAlso TypeOf prop.Value Is Byte() Then
                            symbolLibNames = StringList(DirectCast(prop.Value, Byte()))
                        End If
                    Next
                    ' Fallback to the distinct pid 65522 values; a single value is discarded so
                    ' that the folder-order fallback below takes over instead.
                    If symbolLibNames.Count = 0 Then
                        symbolLibNames = rec.AllProps.Where(Function(p) p.Pid = 65522 AndAlso p.Value IsNot Nothing).Select(Function(p) p.Value.ToString()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                        If symbolLibNames.Count < 2 Then
                            symbolLibNames.Clear()
                        End If
                    End If
                ElseIf settingName = "TRANSLATEGUI.TRANSLATE_LANGUAGES" Then
                    TranslateLanguages.Clear()
                    ' Only well-formed codes such as "en_US" are kept, compared case-insensitively
                    ' so duplicates like "en_us" are dropped. A missing value yields an empty
                    ' list.
                    For Each code As String In If(rec.GetString(65522), "").Split(";"c).Select(Function(x) x.Trim())
                        If IsLanguageCode(code) AndAlso Not TranslateLanguages.Contains(code, StringComparer.OrdinalIgnoreCase) Then
                            TranslateLanguages.Add(code)
                        End If
                    Next
                ElseIf settingName = "TrDMProject.Frame" Then
                    DefaultFrameName = rec.GetString(65522)
                ElseIf settingName = "TRANSLATEGUI.VAR_LANGUAGE" Then
                    Dim varLang As String = If(rec.GetString(65522), "").Split(";"c)(0).Trim()
                    If IsLanguageCode(varLang) Then
                        VariableLanguage = varLang
                    End If
                ElseIf settingName = "TRANSLATEGUI.DISPLAYED_LANGUAGES" OrElse settingName = "TRANSLATEGUI.SOURCE_LANGUAGE" Then
                    If settingName = "TRANSLATEGUI.SOURCE_LANGUAGE" Then
                        Dim srcLang As String = If(rec.GetString(65522), "").Split(";"c)(0).Trim()
                        If IsLanguageCode(srcLang) Then
                            SourceLanguage = srcLang
                        End If
                    End If
                    ' First valid code in the semicolon list, e.g. "xx; de_DE;en_US" gives
                    ' "de_DE".
                    Dim firstLang As String = If(rec.GetString(65522), "").Split(";"c).Select(Function(x) x.Trim()).FirstOrDefault(Function(x) IsLanguageCode(x))
                    If Not String.IsNullOrEmpty(firstLang) AndAlso (settingName.EndsWith("DISPLAYED_LANGUAGES") OrElse String.IsNullOrEmpty(DisplayLanguage)) Then
                        DisplayLanguage = firstLang
                    End If
                ElseIf settingName = "EsCrossReference.Format.SeparatorBetweenPathAndPos" Then
                    XrefRowSeparator = If(rec.GetString(65522), "")
                ElseIf settingName = "EsCrossReference.Format.SwapRowAndColumn" Then
                    XrefSwapRowAndColumn = rec.GetString(65522) = "1"
                ElseIf settingName = "EsCrossReference.ContactImage.TableHeadingNO" Then
                    ContactTableHeadingNO = If(rec.GetString(65522), "")
                ElseIf settingName = "EsCrossReference.ContactImage.TableHeadingNC" Then
                    ContactTableHeadingNC = If(rec.GetString(65522), "")
                ElseIf settingName = "EsCrossReference.ContactImage.TableWidth" OrElse settingName = "EsCrossReference.ContactImage.TableHeight" Then
                    Dim size As Double
                    ' Commas are turned into dots before an invariant-culture parse, so "12,5"
                    ' reads as 12.5. Zero, negative or unparsable sizes leave the current value
                    ' untouched.
                    If Double.TryParse(If(rec.GetString(65522), "").Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, size) AndAlso size > 0 Then
                        If settingName.EndsWith("Width") Then
                            ContactTableWidth = size
                        Else
                            ContactTableHeight = size
                        End If
                    End If
                ElseIf settingName = "EsCrossReference.Function.ShowJustOneCrossReferencePerPlacementType" Then
                    XrefJustOne = rec.GetString(65522) <> "0"
                ElseIf settingName = "EsCrossReference.Format.SeparatorForPage" Then
                    XrefPageSeparator = If(rec.GetString(65522), "")
                ElseIf settingName = "EsCrossReference.ContactImage.MotorSwitchDisplayBitMask" Then
                    Dim mask As Integer
                    If Integer.TryParse(rec.GetString(65522), mask) Then
                        ContactImageComponentMask = mask
                    End If
                ElseIf settingName = "EsCrossReference.Function.SuppressSamePageInCrossReference" Then
                    XrefSuppressSamePage = rec.GetString(65522) = "1"
                ElseIf settingName = "EsCrossReference.Plc.ShowPairCrossreferenceOnPlcOverview" Then
                    XrefPlcPairOnOverview = rec.GetString(65522) = "1"
                ElseIf settingName = "GedViewer.NotchOnLocationBox" Then
                    LocationBoxNotch = rec.GetString(65522) <> "0"
                ElseIf settingName = "TrDMProject.Wiring" Then
                    TNodeDotsByRepresentation = rec.GetString(65522) <> "3"
                ElseIf settingName = "EsDMServices.PathtextUsePathArea" Then
                    PathTextUsesArea = rec.GetString(65522) = "1"
                ElseIf settingName = "EsConnection.ACLDisplay" Then
                    ConnectionLinesShowProperties = rec.GetString(65522) <> "0"
                ElseIf settingName = "XEsSettingsGui.Compatibility.Terminal.UseTargetOriInfos" Then
                    useTargetOri = rec.GetString(65522)
                ElseIf settingName = "XEsSettingsGui.Compatibility.Terminal.UseTargetOriInfosUpdated" Then
                    useTargetOriUpdated = rec.GetString(65522)
                ElseIf settingName.StartsWith("XEsSettingsGui.DateTimeFormat.", StringComparison.Ordinal) Then
                    ' Substring(30) strips the 30-character "XEsSettingsGui.DateTimeFormat."
                    ' prefix, so the remainder of the setting name becomes the dictionary key.
                    DateTimeSettings(settingName.Substring(30)) = If(rec.GetString(65522), "")
                End If
            Next
            If useTargetOri IsNot Nothing Then
                ' Needs both values, which is why it is evaluated after the loop: placement is on
                ' unless the first is "1" or the second is "0".
                ConnectedTextPlacement = useTargetOri <> "1" AndAlso useTargetOriUpdated <> "0"
            End If
            ' The table is released once all settings have been copied into properties.
            settingsDb.Table("Setting")?.Release()
        End If
        ' Without a usable list from settings, every .sdb sub-database is used in the order
        ' SubDatabases holds them.
        If symbolLibNames.Count = 0 Then
            symbolLibNames = SubDatabases.Where(Function(d) d.Name.EndsWith(".sdb", StringComparison.OrdinalIgnoreCase)).Select(Function(d) Path.GetFileNameWithoutExtension(d.Name)).ToList()
            AppLog.Write("Symbol library list not found in settings, using folder order")
        End If
        For Each libName As String In symbolLibNames
            ' One entry per name keeps list indices aligned with the settings order. An empty
            ' name, or a name with no sub-database whose file name (without extension) matches
            ' case-insensitively, adds Nothing at that index.
            SymbolLibraries.Add(If(libName.Length = 0, Nothing, SubDatabases.FirstOrDefault(Function(d) String.Equals(Path.GetFileNameWithoutExtension(d.Name), libName, StringComparison.OrdinalIgnoreCase))))
        Next
        AppLog.Write("Display language: {0}", If(DisplayLanguage, "(not set)"))
        If Not String.IsNullOrEmpty(DisplayLanguage) Then
            Language = DisplayLanguage
        End If
        ' Each library is logged as "index=name", with "-" for empty names and " (missing)" when
        ' no sub-database was found for the name.
        AppLog.Write("Symbol libraries: {0}; default plot frame: {1}", String.Join(", ", symbolLibNames.Select(Function(n, i) CStr(i) & "=" & If(n.Length = 0, "-", n) & If(n.Length > 0 AndAlso SymbolLibraries(i) Is Nothing, " (missing)", ""))), If(DefaultFrameName, "(none)"))
    End Sub

    ''' <summary>
    ''' Accepts exactly five characters of the form letter, letter, underscore, letter, letter.
    ''' </summary>
    Private Shared Function IsLanguageCode(s As String) As Boolean
        Return s IsNot Nothing AndAlso s.Length = 5 AndAlso s(2) = "_"c AndAlso Char.IsLetter(s(0)) AndAlso Char.IsLetter(s(1)) AndAlso Char.IsLetter(s(3)) AndAlso Char.IsLetter(s(4))
    End Function

    ''' <summary>
    ''' Index is zero-based into the designation list. The first property with pid 896 and type code
    ''' 1185 decides the outcome alone, even when the index is out of range or the entry is empty.
    ''' The pid 60185 list is consulted only when no such property exists.
    ''' </summary>
    Public Shared Function PointDesignation(f As EdbRecord, index As Integer) As String
        If f Is Nothing OrElse index < 0 Then Return Nothing
        For Each prop As EdbProp In f.Props
            If prop.Pid = 896 AndAlso prop.TypeCode = 1185 AndAlso TypeOf prop.Value Is Byte() Then
                Dim designations As List(Of String) = StringList(DirectCast(prop.Value, Byte()))
                If index < designations.Count AndAlso designations(index).Length > 0 Then
                    Return designations(index)
                End If
                Return Nothing
            End If
        Next
        Dim fallback As List(Of String) = f.GetStrings(60185)
        If index < fallback.Count AndAlso Not String.IsNullOrEmpty(fallback(index)) Then
            Return fallback(index)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The user value for pid 20406 takes precedence; empty strings from either source are
    ''' normalized to Nothing.
    ''' </summary>
    Public Function PointGroup(f As EdbRecord) As String
        If f Is Nothing Then Return Nothing
        Dim group As String = f.GetUser(20406, 0)
        If Not String.IsNullOrEmpty(group) Then Return group
        Dim fallback As String = f.GetString(60194)
        Return If(String.IsNullOrEmpty(fallback), Nothing, fallback)
    End Function

    ''' <summary>
    ''' Layout: a four-byte count read by BitConverter.ToInt32, then NUL-terminated UTF-8 strings.
    ''' For example, count 2 followed by "ab\0c\0" yields ["ab", "c"]. Reading stops at the count or
    ''' at the end of the buffer, and a final string without a terminator runs to the end. Buffers
    ''' shorter than four bytes give an empty list.
    ''' </summary>
    Friend Shared Function StringList(b As Byte()) As List(Of String)
        Dim result As New List(Of String)
        If b.Length < 4 Then Return result
        Dim count As Integer = BitConverter.ToInt32(b, 0)
        Dim pos As Integer = 4
        While result.Count < count AndAlso pos <= b.Length
            Dim zeroPos As Integer = Array.IndexOf(b, CByte(0), pos)
            If zeroPos < 0 Then
                zeroPos = b.Length
            End If
            result.Add(Encoding.UTF8.GetString(b, pos, zeroPos - pos))
            pos = zeroPos + 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' A name found via pid 11000 is returned at once without a sub-name suffix. Names from the
    ''' other sources get "." plus the sub-name when one exists, e.g. "10" and "a" give "10.a".
    ''' </summary>
    Private Function PageName(r As EdbRecord) As String
        Dim name As String = r.GetString(61101)
        If String.IsNullOrEmpty(name) Then
            name = r.GetUser(11012, 0)
        End If
        If String.IsNullOrEmpty(name) Then
            name = r.GetUser(11000, 0)
            If Not String.IsNullOrEmpty(name) Then Return name
        End If
        If String.IsNullOrEmpty(name) Then
            Return "Page " & CStr(r.Id)
        End If
        Dim subName As String = r.GetString(61102)
        If String.IsNullOrEmpty(subName) Then
            subName = r.GetUser(11013, 0)
        End If
        If Not String.IsNullOrEmpty(subName) Then
            name = name & "." & subName
        End If
        Return name
    End Function

    ''' <summary>
    ''' Joins the full names of the ordered structure parts with spaces.
    ''' </summary>
    Private Function LayoutPathOf(r As EdbPropertySet) As String
        Dim parts As List(Of StructurePart) = StructureOf(r)
        If parts.Count = 0 Then Return "(no structure)"
        Return String.Join(" ", parts.Select(Function(p) p.FullName))
    End Function

    ''' <summary>
    ''' Checks the five reference pids in array order. A location's kind is rounded down to its
    ''' hundred, so 1305 counts as 1300. Only the first location per rounded kind is kept, and later
    ''' references of the same kind are ignored.
    ''' </summary>
    Public Function StructureOf(r As EdbPropertySet) As List(Of StructurePart)
        Dim parts As New List(Of StructurePart)
        Dim refPids As Integer() = {60980, 60982, 60988, 60984, 60986}
        For Each pid As Integer In refPids
            Dim locRef As EdbRef? = r.GetRef(pid)
            If locRef.HasValue AndAlso Not locRef.Value.IsNull Then
                Dim loc As EdbRecord = Nothing
                If _locations.TryGetValue(locRef.Value.Id, loc) Then
                    Dim label As String = LevelName(loc, 0)
                    If Not String.IsNullOrEmpty(label) Then
                        Dim kind As Integer = loc.GetInt(60081, 0)
                        If Not parts.Any(Function(p) p.Kind = kind - kind Mod 100) Then
                            parts.Add(New StructurePart With {
                                .Kind = kind - kind Mod 100,
                                .Name = label,
                                .SortValue = loc.GetDouble(60083, 0),
                                .Record = loc,
                                .Description = FirstLine(Text(loc.GetUser(1002, 0))),
                                .PartDescriptions = PartDescriptionsOf(loc)})
                        End If
                    End If
                End If
            End If
        Next
        ' Orders the parts by LevelOrder rather than by numeric kind, so 1300 comes before 1200.
        parts.Sort(Function(a, b) LevelOrder(a.Kind).CompareTo(LevelOrder(b.Kind)))
        Return parts
    End Function

    ''' <summary>
    ''' Returns descriptions ordered from the top-level ancestor down to `loc`, since each parent is
    ''' inserted at the front. The walk is capped at ten parent steps and stops at a kind that is a
    ''' multiple of 100 or at an unresolvable parent.
    ''' </summary>
    Private Function PartDescriptionsOf(loc As EdbRecord) As List(Of String)
        Dim descriptions As New List(Of String)
        Dim current As EdbRecord = loc
        Dim depth As Integer = 0
        Do While current IsNot Nothing AndAlso depth < 10
            descriptions.Insert(0, FirstLine(Text(current.GetUser(1002, 0))))
            If current.GetInt(60081, 0) Mod 100 = 0 Then Exit Do
            Dim parentRef As EdbRef? = current.GetRef(60084)
            Dim parent As EdbRecord = Nothing
            If Not parentRef.HasValue Then Exit Do
            If parentRef.Value.IsNull OrElse Not _locations.TryGetValue(parentRef.Value.Id, parent) Then Exit Do
            current = parent
            depth += 1
        Loop
        Return descriptions
    End Function

    ''' <summary>
    ''' Builds a dotted path from the nearest ancestor whose kind is a multiple of 100, e.g. parent
    ''' "A" and child "B" give "A.B". An empty parent name leaves just the child's own name, and
    ''' `depth` bounds the recursion.
    ''' </summary>
    Private Function LevelName(loc As EdbRecord, depth As Integer) As String
        Dim name As String = If(loc.GetString(60082), "")
        If name.Length = 0 OrElse depth > 10 OrElse loc.GetInt(60081, 0) Mod 100 = 0 Then
            Return name
        End If
        Dim parentRef As EdbRef? = loc.GetRef(60084)
        Dim parent As EdbRecord = Nothing
        If parentRef.HasValue AndAlso Not parentRef.Value.IsNull AndAlso _locations.TryGetValue(parentRef.Value.Id, parent) Then
            Dim parentName As String = LevelName(parent, depth + 1)
            If parentName.Length > 0 Then
                Return parentName & "." & name
            End If
        End If
        Return name
    End Function

    ''' <summary>
    ''' Rank used when sorting structure levels. Any kind outside the five listed values shares the
    ''' last rank, 5.
    ''' </summary>
    Public Shared Function LevelOrder(kind As Integer) As Integer
        Select Case kind
            Case 1000
                Return 0
            Case 1100
                Return 1
            Case 1300
                Return 2
            Case 1200
                Return 3
            Case 1500
                Return 4
            Case Else
                Return 5
        End Select
    End Function

    ''' <summary>
    ''' Compares digit runs by numeric value: leading zeros are trimmed, then the shorter run is
    ''' smaller, so "A2" sorts before "A10" and "007" equals "7". A digit sorts before a non-digit.
    ''' Other characters compare case-insensitively. If one string is a prefix of the other, the one
    ''' with fewer remaining characters sorts first.
    ''' </summary>
    Public Shared Function NaturalCompare(x As String, y As String) As Integer
        Dim i As Integer = 0
        Dim j As Integer = 0
        While i < x.Length AndAlso j < y.Length
            Dim xDigit As Boolean = Char.IsDigit(x(i))
            Dim yDigit As Boolean = Char.IsDigit(y(j))
            If xDigit AndAlso yDigit Then
                Dim xStart As Integer = i
                Dim yStart As Integer = j
                While i < x.Length AndAlso Char.IsDigit(x(i))
                    i += 1
                End While
                While j < y.Length AndAlso Char.IsDigit(y(j))
                    j += 1
                End While
                Dim xNum As String = x.Substring(xStart, i - xStart).TrimStart("0"c)
                Dim yNum As String = y.Substring(yStart, j - yStart).TrimStart("0"c)
                If xNum.Length <> yNum.Length Then
                    Return xNum.Length.CompareTo(yNum.Length)
                End If
                Dim numCmp As Integer = String.CompareOrdinal(xNum, yNum)
                If numCmp <> 0 Then Return numCmp
                Continue While
            End If
            If xDigit <> yDigit Then
                Return If(xDigit, -1, 1)
            End If
            Dim charCmp As Integer = Char.ToUpperInvariant(x(i)).CompareTo(Char.ToUpperInvariant(y(j)))
            If charCmp <> 0 Then Return charCmp
            i += 1
            j += 1
        End While
        Return (x.Length - i).CompareTo(y.Length - j)
    End Function

    ''' <summary>
    ''' A sheet missing a level gets Double.MinValue for it and so sorts ahead of sheets that have
    ''' it. The record id is the final tie-breaker, so two distinct records compare as equal only
    ''' when their ids match.
    ''' </summary>
    Private Shared Function ComparePages(a As Sheet, b As Sheet) As Integer
        Dim kinds As Integer() = {1000, 1100, 1300, 1200, 1500}
        For Each kind As Integer In kinds
            Dim aValue As Double = a.Levels.Where(Function(l) l.Kind = kind).Select(Function(l) l.SortValue).DefaultIfEmpty(Double.MinValue).First()
            Dim bValue As Double = b.Levels.Where(Function(l) l.Kind = kind).Select(Function(l) l.SortValue).DefaultIfEmpty(Double.MinValue).First()
            Dim cmp As Integer = aValue.CompareTo(bValue)
            If cmp <> 0 Then Return cmp
        Next
        Dim nameCmp As Integer = NaturalCompare(If(a.Name, ""), If(b.Name, ""))
        If nameCmp <> 0 Then Return nameCmp
        Return a.Record.Id.CompareTo(b.Record.Id)
    End Function

    ''' <summary>
    ''' Yields e.g. "-K1.s-A" from host tag "K1", host suffix "s" and sub tag "A". Returns Nothing
    ''' when either tag is blank, or when the pid 60972/60973 strings match user values 20013/20014
    ''' case-insensitively.
    ''' </summary>
    Public Shared Function SubDeviceTag(d As EdbPropertySet) As String
        If d Is Nothing Then Return Nothing
        ' VB string concatenation treats Nothing as empty, so missing parts simply drop out of the
        ' tag.
        Dim subTag As String = (d.GetUser(20016, 0) & d.GetUser(20017, 0) & d.GetUser(20018, 0)).Trim()
        If subTag.Length = 0 Then Return Nothing
        Dim hostTag As String = (d.GetString(60971) & d.GetString(60972) & d.GetString(60973)).Trim()
        If hostTag.Length = 0 Then Return Nothing
        If String.Equals(If(d.GetString(60972), ""), If(d.GetUser(20013, 0), ""), StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(If(d.GetString(60973), ""), If(d.GetUser(20014, 0), ""), StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Dim hostSuffix As String = d.GetString(60974)
        If String.IsNullOrEmpty(hostSuffix) Then
            hostSuffix = d.GetUser(20015, 0)
        End If
        Dim subSuffix As String = d.GetUser(20019, 0)
        Return "-" & hostTag & If(String.IsNullOrEmpty(hostSuffix), "", "." & hostSuffix) & "-" & subTag & If(String.IsNullOrEmpty(subSuffix), "", "." & subSuffix)
    End Function

    ''' <summary>
    ''' Delegates to the two-argument overload with Nothing as the second argument.
    ''' </summary>
    Public Shared Function DeviceTag(f As EdbPropertySet) As String
        Return DeviceTag(f, Nothing)
    End Function

End Class

End Namespace
