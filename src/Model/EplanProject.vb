' Holds one loaded project: its source and work folders, its languages, its main and sub
' databases, its symbol libraries, its drawing and cross-reference display settings, and its lists
' of devices, pages, forms and warnings. Most index and cache fields start empty or Nothing and
' are meant to be filled as the project is read. ProjectName is worked out on first access from
' bak info XML files, ProjectInfo.xml, the source path or the project record, and is then cached.
' AllDatabases and ProjectRecord are computed again on each access from Main and SubDatabases.
Imports System.Runtime.InteropServices
Imports System.Text
Imports GalriLia.Edb

Namespace Model
Partial Public Class EplanProject
    Implements IDisposable

    ''' <summary>
    ''' These ids are public so other code can look up the same properties by the same numbers.
    ''' </summary>
    Public Const PID_SELF As Integer = 60001
    Public Const PID_PROPBAG As Integer = 60011
    Public Const PID_OWNER_PARENT As Integer = 60401
    Public Const PID_OWNER_SHEET As Integer = 60402
    Public Const PID_LAYER As Integer = 60411

#Region "Properties"

    Public Property SourcePath As String
    Public Property EdbFolder As String
    ''' <summary>
    ''' Language has its own default, but ProjectLanguages never reads it: that method adds the
    ''' literal "nl_NL" as its fallback.
    ''' </summary>
    Public Property Language As String = "nl_NL"
    Public Property DisplayLanguage As String
    ''' <summary>
    ''' The list reference is fixed, so callers add languages to it in place, and ProjectLanguages
    ''' sees them on its next call.
    ''' </summary>
    Public ReadOnly Property TranslateLanguages As New List(Of String)

    ''' <summary>Project languages to look translations up in, distinct and with
    ''' a fallback — DisplayLanguage, SourceLanguage, then every translate
    ''' language. Without any of these the list holds "nl_NL" alone.
    ''' Precedence follows order: the first match wins.</summary>
    Public Function ProjectLanguages() As List(Of String)
        Dim list As New List(Of String)
        For Each l In {DisplayLanguage, SourceLanguage}.
                Concat(TranslateLanguages)
            ' The duplicate check ignores case. For example, DisplayLanguage "en_US",
            ' SourceLanguage "EN_us" and TranslateLanguages {"de_DE", "en_US"} give {"en_US",
            ' "de_DE"}, with the first spelling kept.
            If String.IsNullOrEmpty(l) OrElse
               list.Contains(l, StringComparer.OrdinalIgnoreCase) Then Continue For
            list.Add(l)
        Next
        ' A new list is built on every call, so a caller may change the result without touching
        ' project state.
        If list.Count = 0 Then list.Add("nl_NL")
        Return list
    End Function

    Public Property SourceLanguage As String
    Public Property VariableLanguage As String
    Public Property Main As EdbDatabase
    ''' <summary>
    ''' The list reference never changes; the databases are added to it in place.
    ''' </summary>
    Public ReadOnly Property SubDatabases As New List(Of EdbDatabase)      ' .elk1, .elk2, .elk3
    Public ReadOnly Property SymbolLibraries As New List(Of EdbDatabase)
    Public Property DefaultFrameName As String

    ' Xref format settings
    Public Property XrefRowSeparator As String = ":"
    Public Property XrefSwapRowAndColumn As Boolean
    Public Property ContactTableHeadingNO As String = "NO"
    Public Property ContactTableHeadingNC As String = "NC"
    ''' <summary>
    ''' Both sizes are in millimetres, as are the other drawing sizes given in this class.
    ''' </summary>
    Public Property ContactTableWidth As Double = 10.0      ' mm (Kontakttabelle breite)
    Public Property ContactTableHeight As Double = 10.0     ' mm (Kontakttabelle höhe)
    Public Property XrefJustOne As Boolean = True
    Public Property XrefSuppressSamePage As Boolean
    Public Property XrefPageSeparator As String = "/"
    ' Kontaktbild settings: ContactImageComponentMask holds the bit flags of the
    ' contact image display.
    Public Property ContactImageComponentMask As Integer = 800
    ''' <summary>
    ''' This tests bit &amp;H20 (32) of the mask. The default 800 is &amp;H320 = 512 + 256 + 32, so
    ''' this property is True unless the mask is changed.
    ''' </summary>
    Public ReadOnly Property ContactImageReferencesTurned As Boolean
        Get
            Return (ContactImageComponentMask And &H20) <> 0
        End Get
    End Property
    Public Property XrefPlcPairOnOverview As Boolean

    ' "Ortskastenkopf" (location designation box) is drawn with its notch.
    Public Property LocationBoxNotch As Boolean = True

    ' "Leitungen Eigenschaften anzeigen" — connection lines show their
    ' functional properties.
    Public Property ConnectionLinesShowProperties As Boolean = True

    ' "Pfadtext" — a cable path runs one line through the area instead of
    ' the default two.
    Public Property PathTextUsesArea As Boolean

    ' "Punkte an allen T-Knoten Leitungsbezogen" — T-nodes are drawn by the
    ' representation in use instead of always as dots.
    Public Property TNodeDotsByRepresentation As Boolean = True

    ' "Bezeichnung Verbindungen: Platzierung anstoßend" — connected texts
    ' are placed to connect into their wire point instead of following their
    ' own location angle.
    Public Property ConnectedTextPlacement As Boolean = True

#End Region

    Public Sub New()
    End Sub

#Region "Inventory Collections"

    ''' <summary>
    ''' These four lists are read-only references; they are filled and cleared in place and never
    ''' replaced.
    ''' </summary>
    Public ReadOnly Property Devices As New List(Of DeviceInfo)
    Public ReadOnly Property Pages As New List(Of Sheet)
    Public ReadOnly Property Forms As New List(Of Sheet)
    Public ReadOnly Property Warnings As New List(Of String)

    ''' <summary>Project record (type 14) carrying global project metadata.</summary>
    Public ReadOnly Property ProjectRecord As EdbRecord
        Get
            ' The list is looked up again on every access and nothing is cached. An empty list
            ' gives Nothing; otherwise the first record with TypeId 14 is returned, or the first
            ' record of any type if none has that id.
            Dim list = Main.Records("Project")
            If list.Count = 0 Then Return Nothing
            Return If(list.FirstOrDefault(Function(x) x.TypeId = 14), list(0))
        End Get
    End Property

    ' Indexes
    Private _instances As SheetRecordIndex = SheetRecordIndex.Empty
    Private ReadOnly _layers As New Dictionary(Of Integer, EdbRecord)
    Private ReadOnly _locations As New Dictionary(Of Integer, EdbRecord)
    Private ReadOnly _functionsBySheet As New Dictionary(Of Long, List(Of EdbRecord))
    Private _texts As SheetRecordIndex = SheetRecordIndex.Empty
    Private ReadOnly _connectionsBySheet As New Dictionary(Of Long, List(Of EdbRecord))
    ''' <summary>
    ''' Form names are matched without regard to case.
    ''' </summary>
    Private ReadOnly _formsByName As New Dictionary(Of String, Sheet)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _libCache As New Dictionary(Of Integer, SymbolLibraryCache)

#End Region

#Region "State"

    Private _tempFolder As String
    Private _projectName As String
    Private _progress As IProgress(Of LoadProgress)
    Private _lastPercent As Integer = -1
    Private _lastStage As String
    Private _deleteTempOnClose As Boolean
    Private _tempHold As IO.FileStream
    Private _modelViewHold As IO.FileStream
    Private _overlay As ProjectOverlay
    Private Const ExtractMarkerName As String = ".galrilia_unpacked"
    Private ReadOnly _projectInfoValues As New Dictionary(Of (Integer, Integer), String)
    Private ReadOnly _dateProps As New HashSet(Of Integer)
    Private ReadOnly _realProps As New HashSet(Of Integer)
    Private _sameDevice As Dictionary(Of String, List(Of EdbRecord))
    Private _pageByKey As Dictionary(Of Long, Sheet)
    Private _mates As Dictionary(Of Long, List(Of EdbRecord))
    Private _wires As Dictionary(Of (Long, Integer), List(Of (EdbRecord, Integer)))
    Private _connsAt As Dictionary(Of Long, List(Of (EdbRecord, EdbRecord, Boolean, Integer)))
    Private _normalByKey As Dictionary(Of String, EdbRecord)
    Private Const PID_SYMBOL_POSITION As Integer = 60762
    Private Const UndrawnStep As Integer = 1000
    Private _routeSource As Dictionary(Of Integer, EdbRecord)
    Private _frame As Sheet
    Private _frameResolved As Boolean
    Private _blocks As Dictionary(Of Integer, EdbRecord)
    Private _functionsById As Dictionary(Of Integer, EdbRecord)
    Private _fctDefNames As Dictionary(Of Long, String)
    Private _blockIndex As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Being ReadOnly, this lock object is the same instance for the object's whole lifetime, so
    ''' every lock on it guards the same section.
    ''' </summary>
    Private ReadOnly _blockLock As New Object
    Private ReadOnly _libBlocks As New Dictionary(Of EdbDatabase, Dictionary(Of Integer, EdbRecord))
    Private ReadOnly _userPropIds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _userFormulas As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Each thread has its own copy of this counter. A field initializer on a ThreadStatic field
    ''' would run on only one thread, so the field is left at its default of zero on every thread.
    ''' </summary>
    <ThreadStatic>
    Private Shared _formulaDepth As Integer
    Private _modelViewFolder As String
    Private ReadOnly _modelViewFiles As New Dictionary(Of Integer, String)
    Private _manufacturerNames As Dictionary(Of String, String)
    Private _companies As Dictionary(Of String, String)
    Private _articleRefsByFunction As Dictionary(Of Integer, List(Of EdbRecord))
    Private _templateSymbols As Dictionary(Of Long, String)
    Private _hoseLengths As Dictionary(Of Integer, String)
    Private _components As Dictionary(Of Integer, EdbRecord)
    Private _pipeClasses As Dictionary(Of String, EdbRecord)
    Private _carriers As Dictionary(Of Integer, EdbRecord)
    Private _media As Dictionary(Of String, EdbRecord)
    Private ReadOnly _frameColumns As New Dictionary(Of EdbRecord, List(Of Double))
    Private _compChildren As Dictionary(Of Integer, List(Of EdbRecord))
    Private _planClasses As Dictionary(Of Integer, String)
    Private _plcIoByComp As Dictionary(Of Integer, List(Of EdbRecord))
    Private ReadOnly _groupParent As New Dictionary(Of Integer, EdbRef)
    Private ReadOnly _groupSheets As New HashSet(Of Long)
    Private _usedKinds As HashSet(Of Integer)

    ''' <summary>
    ''' These are Windows locale-info constants passed to GetLocaleInfoEx. LOCALE_NOUSEROVERRIDE
    ''' asks for the locale's system default instead of the user's customized value.
    ''' </summary>
    Private Const LOCALE_SSHORTDATE As UInteger = 31UI
    Private Const LOCALE_STIMEFORMAT As UInteger = 4099UI
    Private Const LOCALE_NOUSEROVERRIDE As UInteger = &H80000000UI

    ''' <summary>
    ''' GetLocaleInfoEx writes into the buffer and returns the number of characters written,
    ''' counting the terminating null, or zero on failure.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetLocaleInfoEx", CharSet:=CharSet.Unicode)>
    Private Shared Function GetLocaleInfoEx(localeName As String, lcType As UInteger,
                                            data As StringBuilder, size As Integer) As Integer
    End Function

    Private Shared ReadOnly NonNormalRepresentations As Integer() = {2, 3, 7, 38, 254, 253}
    Private Shared ReadOnly IdentOrder As Integer() = {1000, 1100, 1300, 1200, 1500}
    ''' <summary>
    ''' These dictionaries are Shared, so their contents are common to every EplanProject instance.
    ''' </summary>
    Private Shared ReadOnly _realCultures As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _windowsPatterns As New Dictionary(Of UInteger, String)

#End Region

    Public ReadOnly Property ProjectName As String
        Get
            ' ResolveProjectName never returns Nothing, so the first result is kept. Changing
            ' SourcePath or EdbFolder after the first read does not change the name.
            If _projectName Is Nothing Then _projectName = ResolveProjectName()
            Return _projectName
        End Get
    End Property

    ''' <summary>
    ''' The project's display name: the name attribute of _BAKINFO.XML (or
    ''' A_BAKINFO.XML) in the packing or work folder, else the file base name
    ''' of the path in ProjectInfo.xml property 10009, else the base name of
    ''' an ELK/ELP/ELS/ELL/EDB source file, else the project record's user
    ''' property 10000, else the source's base name.
    ''' </summary>
    Private Function ResolveProjectName() As String
        ' Only existing folders are kept. EdbFolder comes first, so its files win over those in
        ' the temp folder.
        Dim candidates = {EdbFolder, _tempFolder}.
            Where(Function(f) Not String.IsNullOrEmpty(f) AndAlso
                      IO.Directory.Exists(f)).Distinct.ToList
        For Each d In candidates
            ' The folder loop is the outer loop, so A_BAKINFO.XML in EdbFolder is preferred over
            ' _BAKINFO.XML in the temp folder.
            For Each bakName In {"_BAKINFO.XML", "A_BAKINFO.XML"}
                Dim bakPath = IO.Path.Combine(d, bakName)
                If IO.File.Exists(bakPath) Then
                    ' A file that cannot be read or parsed is logged and skipped, and the next
                    ' candidate is tried.
                    Try
                        Dim bakName2 = GalriLia.Edb.SharedFile.LoadXml(
                                           bakPath).Root?.
                            Attribute("name")?.Value
                        ' A name that is missing or only whitespace does not count as a result.
                        If Not String.IsNullOrWhiteSpace(bakName2) Then
                            AppLog.Write(
                                "Project name '{0}' from {1}", bakName2.Trim,
                                bakName)
                            Return bakName2.Trim
                        End If
                    Catch ex As Exception
                        AppLog.Write("Project name: {0} not readable: {1}",
                                     bakName, ex.Message)
                    End Try
                End If
            Next
        Next
        ' ProjectInfo.xml is read only when no bak info file in any folder gave a name.
        For Each d In candidates
            Dim infoPath = IO.Path.Combine(d, "ProjectInfo.xml")
            If IO.File.Exists(infoPath) Then
                Try
                    Dim projPath = GalriLia.Edb.SharedFile.LoadXml(
                                       infoPath).Descendants("Property").
                        Where(Function(e) CStr(e.Attribute("id")) = "10009").
                        Select(Function(e) e.Value).FirstOrDefault
                    If Not String.IsNullOrWhiteSpace(projPath) Then
                        ' Backslashes and forward slashes are treated the same. For example,
                        ' "C:/Data/Plant A.elk" gives "Plant A".
                        Dim projName = IO.Path.GetFileNameWithoutExtension(
                                           projPath.Trim.Replace("/"c, "\"c).
                                           Split("\"c).Last)
                        If projName.Length > 0 Then
                            AppLog.Write(
                                "Project name '{0}' from ProjectInfo.xml",
                                projName)
                            Return projName
                        End If
                    End If
                Catch ex As Exception
                    AppLog.Write("Project name: ProjectInfo.xml not " &
                                 "readable: {0}", ex.Message)
                End Try
            End If
        Next
        ' Only these source extensions give a name at this step; any other source falls through to
        ' the project record.
        If Not String.IsNullOrEmpty(SourcePath) Then
            Select Case IO.Path.GetExtension(SourcePath).ToLowerInvariant
                Case ".elk", ".elp", ".els", ".ell", ".edb"
                    Return IO.Path.GetFileNameWithoutExtension(
                        SourcePath.TrimEnd("\"c, "/"c))
            End Select
        End If
        Dim rec = ProjectRecord
        ' rec is Nothing when Main holds no Project records, and t is then Nothing too.
        Dim t = rec?.GetUser(10000, 0)
        If Not String.IsNullOrEmpty(t) Then Return t
        ' This is the last fallback. A Nothing SourcePath gives "Project", while an empty
        ' SourcePath gives an empty string.
        Return IO.Path.GetFileNameWithoutExtension(If(SourcePath, "Project"))
    End Function

    Public ReadOnly Property AllDatabases As IEnumerable(Of EdbDatabase)
        Get
            ' Main always comes first. The concatenation is lazy, so it shows the contents of
            ' SubDatabases at the time it is enumerated. SymbolLibraries are not included.
            Return {Main}.Concat(SubDatabases)
        End Get
    End Property

End Class
End Namespace
