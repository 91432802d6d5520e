' Holds the state that rendering lambdas capture, as small classes whose fields are filled before
' the lambda is built and whose methods serve as the predicates and selectors handed to LINQ
' calls. Most methods read record properties by number and compare them with the fields; several
' reach the project through a PageRenderer reference to compare pages and root groups. The
' cross-reference filters chain through one ChainRenderContext that holds the anchor, candidates
' and exclusions. Connection colouring keeps arrays in ColorGroupData that are indexed in parallel
' with Segs. The copy constructors pass on references, so a copy and its source share the same
' lists, arrays, sets and caches.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer

    ' State objects of the lambdas in DrawTextObject, DrawContactImage, CrossReference and
    ' ColorSegments. A constructor taking an object of the same class copies its state.

    Private Shared Function SameRef(a As EdbRef?, b As EdbRef?) As Boolean
        ' Two absent references never match, even each other; present ones match on Key alone.
        Return a.HasValue AndAlso b.HasValue AndAlso a.Value.Key = b.Value.Key
    End Function

    Private Shared Function SameName(a As String, b As String) As Boolean
        ' Nothing counts as an empty string, so Nothing and "" are equal; the comparison ignores
        ' case ordinally, so "k1" equals "K1".
        Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NameKey(x As EdbRecord) As String
        ' The key joins the name and the 61381 value, so name "K1" with value 301 gives "K1|301".
        ' The KeySet fields below hold keys built this way.
        Return x.GetString(PID_NAME) & "|" & CStr(x.GetInt(61381, 0))
    End Function

#Region "Texts"

    ''' <summary>Height and style of a text, for measuring its lines.</summary>
    Private Class TextMeasurer
        Public FontSize As Double
        Public Style As FontStyle

        Public Function MeasureWidth(line As String) As Double
            ' Width depends only on the line, FontSize and Style, so one measurer can be reused
            ' for every line of a text.
            Return TextLayout.Measure(line, FontSize, Style)
        End Function
    End Class

#End Region

#Region "Contact images"

    Private Class ContactImageContext
        Public Renderer As PageRenderer
        Public Device As EdbRecord
    End Class

    ''' <summary>The other parts placed inside the device's size box.</summary>
    Private Class AreaFilter
        Public Context As ContactImageContext
        Public IsActive As Boolean
        ''' <summary>
        ''' Each offset is added to Center, so a box reaching left of and below the centre needs
        ''' negative left and bottom offsets.
        ''' </summary>
        Public LeftOffset, BottomOffset, RightOffset, TopOffset As Double
        Public Center As PointD
        ''' <summary>
        ''' Only consulted through MatchesSubDevice, and only while IsActive is set.
        ''' </summary>
        Public RecordPredicate As Func(Of EdbRecord, Boolean)
        Public Records As List(Of EdbRecord)

        Public Function InsideArea(r As EdbRecord) As Boolean
            Dim project = Context.Renderer._project
            ' Pages are compared by reference. Two records whose pages are both Nothing pass this
            ' test.
            If project.PageOf(r) IsNot project.PageOf(Context.Device) Then Return False
            Dim p = r.GetPointOrZero(PID_SYM_POS)
            ' All four bounds are inclusive, so a position lying exactly on an edge is inside.
            Return p.X >= Center.X + LeftOffset AndAlso p.X <= Center.X + RightOffset AndAlso
                   p.Y >= Center.Y + BottomOffset AndAlso p.Y <= Center.Y + TopOffset
        End Function

        Public Function MatchesSubDevice(r As EdbRecord) As Boolean
            ' AndAlso keeps RecordPredicate from running while the filter is inactive.
            Return IsActive AndAlso RecordPredicate(r)
        End Function

        Public Function MatchesTemplate(t As EplanProject.FunctionTemplate) As Boolean
            ' An empty Records list matches no template.
            Return Records.Any(AddressOf t.StandsFor)
        End Function
    End Class

    Private Class GraphicPidFilter
        Public Record As EdbRecord

        Public Function HasNegativeX(pid As Integer) As Boolean
            Dim p = Record.GetPoint(pid)
            ' A record without this point is never counted as negative.
            Return p.HasValue AndAlso p.Value.X < 0
        End Function
    End Class

    ''' <summary>A placed part of the device with the template's designation and definition and
    ''' a symbol of its own.</summary>
    Private Class ContactPartState
        Public Context As ContactImageContext
        Public Designation As String
        Public Definition As Integer

        Public Function MatchesSymbol(r As EdbRecord) As Boolean
            ' Only the first name string is compared. A missing 61381 value reads as −1 and so
            ' misses any non-negative Definition. HasSymbol, the costlier test, runs only after
            ' both cheaper checks pass.
            Return SameName(r.GetStrings(PID_NAME).FirstOrDefault(), Designation) AndAlso
                   r.GetInt(61381, -1) = Definition AndAlso Context.Renderer.HasSymbol(r)
        End Function
    End Class

    Private Class ContactReferenceState
        Public Template As EplanProject.FunctionTemplate
        Public Designation As String

        Public Function MatchesDefinition(r As EdbRecord) As Boolean
            ' The −1 default keeps records without a 61381 value from matching a template
            ' definition.
            Return r.GetInt(61381, -1) = Template.Definition
        End Function

        Public Function MatchesDesignationText(r As EdbRecord) As Boolean
            Return SameName(r.GetStrings(PID_NAME).FirstOrDefault(), Designation)
        End Function

        Public Function MatchesStandsFor(r As EdbRecord) As Boolean
            Return Template.StandsFor(r)
        End Function
    End Class

#End Region

#Region "Cross references"

    Private Class ChainRenderContext
        Public Renderer As PageRenderer
        Public Anchor As EdbRecord
        ''' <summary>
        ''' Records that group owners are resolved from and that the black-box test searches.
        ''' </summary>
        Public Candidates As List(Of EdbRecord)
        ''' <summary>
        ''' Records already taken elsewhere; the filters below test membership with a linear search.
        ''' </summary>
        Public Excluded As List(Of EdbRecord)

        Public Sub New(other As ChainRenderContext)
            ' New ChainRenderContext(Nothing) leaves every field Nothing, so the caller must set
            ' them before any filter runs.
            If other Is Nothing Then Return
            Renderer = other.Renderer : Anchor = other.Anchor
            Candidates = other.Candidates : Excluded = other.Excluded
        End Sub

        Private ReadOnly Property Project As EplanProject
            Get
                Return Renderer._project
            End Get
        End Property

        Public Function IsSameSubDeviceAsAnchor(x As EdbRecord) As Boolean
            Return EplanProject.SameSubDevice(x, Anchor)
        End Function

        Public Function HasDifferentGroup(x As EdbRecord) As Boolean
            ' Records that both have root group 0 count as the same group.
            Return Project.RootGroup(x) <> Project.RootGroup(Anchor)
        End Function

        ''' <summary>A stacked part stands for the first candidate of its group.</summary>
        Public Function ResolveOwner(x As EdbRecord) As EdbRecord
            Return ResolveGroupOwner(x)
        End Function

        ''' <summary>Parts of one group are represented by the group's first candidate.</summary>
        Public Function ResolveGroupOwner(x As EdbRecord) As EdbRecord
            Dim g = Project.RootGroup(x)
            ' Group 0 means ungrouped, so the record stands for itself.
            If g = 0 Then Return x
            ' The first candidate in x's group wins. With candidates A and B both in group 5, B
            ' resolves to A and A resolves to itself. A grouped record with no candidate in its
            ' group resolves to itself.
            Return If(Candidates.FirstOrDefault(Function(c) Project.RootGroup(c) = g), x)
        End Function

        Public Function IsWithinAnchorDevice(x As EdbRecord) As Boolean
            Return EplanProject.SameSubDevice(x, Anchor)
        End Function

        Public Function IsActiveKind301(x As EdbRecord) As Boolean
            ' The check needs bit 0 of 60189. A missing 60189 reads as 0 and fails, so a record
            ' with 60195 = 2 and 61381 = 301 but no 60189 is not active.
            Return x.GetInt(60195, 0) = 2 AndAlso x.GetInt(61381, 0) = 301 AndAlso (x.GetInt(60189, 0) And 1) <> 0
        End Function

        Public Function IsActiveKind301Link(x As EdbRecord) As Boolean
            ' Besides being active, the link must have 60147 other than 3 and sit on a page other
            ' than the anchor's.
            Return IsActiveKind301(x) AndAlso x.GetInt(60147, 0) <> 3 AndAlso Project.PageOf(x) IsNot Project.PageOf(Anchor)
        End Function

        Public Function IsCrossPageKind300(x As EdbRecord) As Boolean
            ' The Nothing check means a record without a page never counts, even when the anchor
            ' has one.
            Return x.GetInt(61381, 0) = 300 AndAlso Project.PageOf(x) IsNot Nothing AndAlso Project.PageOf(x) IsNot Project.PageOf(Anchor)
        End Function

        Public Function IsNotAtOwnPlace(x As EdbRecord) As Boolean
            ' Negates the renderer's AtOwnPlace, with the anchor as the reference.
            Return Not Renderer.AtOwnPlace(Anchor, x)
        End Function

        Public Function IsUnlistedKind16(x As EdbRecord) As Boolean
            Return x.GetInt(60147, 0) = 16 AndAlso Not Excluded.Contains(x)
        End Function

        Public Function IsOutsideBlackBox(x As EdbRecord) As Boolean
            ' The anchor is searched along with the candidates, but x never counts as its own
            ' container. With no candidates, only the anchor is tested.
            Return Not Candidates.Concat({Anchor}).Any(Function(b) b IsNot x AndAlso b.TypeId = 88 AndAlso Renderer.InsideBlackBox(b, x))
        End Function

        Public Function IsNotExcludedOnDevice(x As EdbRecord) As Boolean
            ' Both conditions must hold: x is not in Excluded, and x lies on the anchor's
            ' sub-device.
            Return Not Excluded.Contains(x) AndAlso EplanProject.SameSubDevice(x, Anchor)
        End Function

        Public Function IsKind400OnDevice(x As EdbRecord) As Boolean
            Return x.GetInt(61381, 0) = 400 AndAlso EplanProject.SameSubDevice(x, Anchor)
        End Function
    End Class

    Private Class UserFilter
        Public UserName As String

        Public Sub New(other As UserFilter)
            If other IsNot Nothing Then UserName = other.UserName
        End Sub

        Public Function MatchesUser(x As EdbRecord) As Boolean
            ' User text 20030 at index 0 is compared ignoring case, and a missing value equals an
            ' empty UserName.
            Return SameName(x.GetUser(20030, 0), UserName)
        End Function
    End Class

    Private Class NamedKindFilter
        Public Name As String
        Public Code As Integer

        Public Sub New(other As NamedKindFilter)
            If other IsNot Nothing Then Name = other.Name : Code = other.Code
        End Sub

        Public Function MatchesNameAndCode(x As EdbRecord) As Boolean
            ' The name must match and the 61381 value must equal Code. A record without that value
            ' matches only Code 0.
            Return SameName(x.GetString(PID_NAME), Name) AndAlso x.GetInt(61381, 0) = Code
        End Function
    End Class

    Private Class LabelGroupContext
        Public Context As ChainRenderContext
        Public Name As String
        Public Code As Integer

        Public Sub New(other As LabelGroupContext)
            If other IsNot Nothing Then Context = other.Context : Name = other.Name : Code = other.Code
        End Sub

        Public Function MatchesNamedSubDevice(x As EdbRecord) As Boolean
            ' Matches like NamedKindFilter but also requires the anchor's sub-device, which it
            ' reads from the shared context.
            Return SameName(x.GetString(PID_NAME), Name) AndAlso x.GetInt(61381, 0) = Code AndAlso
                   EplanProject.SameSubDevice(x, Context.Anchor)
        End Function
    End Class

    Private Class PagesFilter
        Public Context As ChainRenderContext
        Public Pages As List(Of Sheet)

        Public Sub New(other As PagesFilter)
            If other IsNot Nothing Then Context = other.Context : Pages = other.Pages
        End Sub

        Public Function IsOnListedPage(x As EdbRecord) As Boolean
            ' Uses the project's page lookup through the shared context, so Context must be set.
            Return Pages.Contains(Context.Renderer._project.PageOf(x))
        End Function
    End Class

    Private Class ExclusionScope
        Public Context As ChainRenderContext
        Public Code As Integer
        Public KeySet As HashSet(Of String)

        Public Sub New(other As ExclusionScope)
            If other IsNot Nothing Then Context = other.Context : Code = other.Code : KeySet = other.KeySet
        End Sub

        ''' <summary>A part without a main flag (no 60189) of this definition.</summary>
        Public Function IsUnboundWithCode(x As EdbRecord) As Boolean
            ' Both tests take "unbound" to mean 60195 = 2 with no 60189 at all. A 60189 of zero
            ' still counts as present.
            Return x.GetInt(60195, 0) = 2 AndAlso Not x.Has(60189) AndAlso x.GetInt(61381, 0) = Code
        End Function

        Public Function IsUnlistedUnbound(x As EdbRecord) As Boolean
            ' Matches unbound records of any definition whose name key is not in KeySet and which
            ' are not already excluded.
            Return x.GetInt(60195, 0) = 2 AndAlso Not x.Has(60189) AndAlso Not KeySet.Contains(NameKey(x)) AndAlso
                   Not Context.Excluded.Contains(x)
        End Function
    End Class

    Private Class EarlierPageFilter
        Public Filter As ExclusionScope
        Public MaxIndex As Integer

        Public Sub New(other As EarlierPageFilter)
            If other IsNot Nothing Then Filter = other.Filter : MaxIndex = other.MaxIndex
        End Sub

        Public Function IsOnEarlierPage(x As EdbRecord) As Boolean
            Dim project = Filter.Context.Renderer._project
            Dim p = project.PageOf(x)
            ' MaxIndex is exclusive: with MaxIndex 3, pages at indexes 0–2 pass. Records without a
            ' page are rejected before the index lookup.
            Return p IsNot Nothing AndAlso x.GetInt(61381, 0) = Filter.Code AndAlso project.Pages.IndexOf(p) < MaxIndex
        End Function
    End Class

    Private Class PageGroupContext
        Public Filter As EarlierPageFilter
        Public Code As Integer

        Public Sub New(other As PageGroupContext)
            If other IsNot Nothing Then Filter = other.Filter : Code = other.Code
        End Sub

        ''' <summary>Code 0 takes the pins of every definition other than 400, 401 and 15.</summary>
        Public Function MatchesPinOfCode(x As EdbRecord) As Boolean
            Dim c = x.GetInt(61381, 0)
            ' A non-zero Code is an exact match. With Code 0, a 61381 value of 300 passes and 401
            ' fails.
            If Code <> 0 Then Return c = Code
            Return c <> 400 AndAlso c <> 401 AndAlso c <> 15
        End Function
    End Class

    Private Class RefPairFilter
        Public FromRef, ToRef As EdbRef?

        Public Sub New(other As RefPairFilter)
            If other IsNot Nothing Then FromRef = other.FromRef : ToRef = other.ToRef
        End Sub

        Public Function MatchesRefPair(x As EdbRecord) As Boolean
            ' Both references must be present and match, the 60982 one against FromRef and the
            ' 60984 one against ToRef.
            Return SameRef(x.GetRef(60982), FromRef) AndAlso SameRef(x.GetRef(60984), ToRef)
        End Function

        Public Function MatchesToRef(x As EdbRecord) As Boolean
            ' Tests only the 60984 reference, so FromRef is ignored here.
            Return SameRef(x.GetRef(60984), ToRef)
        End Function
    End Class

    Private Class ComponentImageContext
        Public Scope As ExclusionScope
        Public Kind As Integer
        ''' <summary>
        ''' When set, IsUnlistedOtherKind rejects every record.
        ''' </summary>
        Public IsStrict As Boolean

        Public Sub New(other As ComponentImageContext)
            If other IsNot Nothing Then Scope = other.Scope : Kind = other.Kind : IsStrict = other.IsStrict
        End Sub

        ''' <summary>Unbound parts of another definition, unless a component contact image lists
        ''' them.</summary>
        Public Function IsUnlistedOtherKind(x As EdbRecord) As Boolean
            ' Same tests as ExclusionScope.IsUnlistedUnbound, except the 61381 value must differ
            ' from Kind.
            Return Not IsStrict AndAlso x.GetInt(60195, 0) = 2 AndAlso Not x.Has(60189) AndAlso
                   x.GetInt(61381, 0) <> Kind AndAlso Not Scope.KeySet.Contains(NameKey(x)) AndAlso
                   Not Scope.Context.Excluded.Contains(x)
        End Function

        Public Function IsUnexcludedKind(x As EdbRecord) As Boolean
            ' Bit 0 of 60189 must be clear, and a missing 60189 counts as clear. Unlike the
            ' unbound tests, the property may be present.
            Return x.GetInt(61381, 0) = Kind AndAlso (x.GetInt(60189, 0) And 1) = 0 AndAlso
                   Not Scope.Context.Excluded.Contains(x)
        End Function
    End Class

    Private Class KindLabelSet
        Public Context As ChainRenderContext
        Public GroupCode As Integer
        Public KeySet As HashSet(Of String)

        Public Sub New(other As KindLabelSet)
            If other IsNot Nothing Then Context = other.Context : GroupCode = other.GroupCode : KeySet = other.KeySet
        End Sub

        Public Function MatchesOtherGroupSubDevice(x As EdbRecord) As Boolean
            ' A GroupCode of 0 accepts any root group; otherwise records in that root group are
            ' left out.
            Return EplanProject.SameSubDevice(x, Context.Anchor) AndAlso
                   (GroupCode = 0 OrElse Context.Renderer._project.RootGroup(x) <> GroupCode)
        End Function

        Public Function IsUnexcluded(x As EdbRecord) As Boolean
            ' Checks only the name key and does not consult the context's Excluded list.
            Return Not KeySet.Contains(NameKey(x))
        End Function
    End Class

#End Region

#Region "Connection colouring"

    Private Class ColorGroupData
        Public Renderer As PageRenderer
        Public Segs As List(Of Segment)
        ''' <summary>
        ''' Each array holds one entry per segment, at the segment's index in Segs.
        ''' </summary>
        Public IsMarked, IsHidden, IsDone, IsOverride, IsOpen As Boolean()
        ''' <summary>
        ''' A negative Lanes entry means no propagated colour has been assigned yet, which is what
        ''' IsFreeLane tests.
        ''' </summary>
        Public EndIndex, StartIndex, Rank, Lanes As Integer()
        Public ChainsByKey As Dictionary(Of Long, List(Of (Integer, Long)))
        ''' <summary>
        ''' Results of LeadsNowhere keyed by ipId. Copies share the dictionary, so a result computed
        ''' through one copy is reused by all.
        ''' </summary>
        Public LeadsNowhereCache As Dictionary(Of Integer, Boolean)

        Public Sub New(other As ColorGroupData)
            If other Is Nothing Then Return
            Renderer = other.Renderer : Segs = other.Segs
            IsMarked = other.IsMarked : IsHidden = other.IsHidden : IsDone = other.IsDone
            IsOverride = other.IsOverride : IsOpen = other.IsOpen
            EndIndex = other.EndIndex : StartIndex = other.StartIndex : Rank = other.Rank : Lanes = other.Lanes
            ' Copies share these references, so a flag set in one copy's array shows in every
            ' copy.
            ChainsByKey = other.ChainsByKey : LeadsNowhereCache = other.LeadsNowhereCache
        End Sub

        ''' <summary>The line-graph node of a point key: itself, else the node it touches;
        ''' Long.MinValue when neither is in the graph.</summary>
        Public Function ResolveChainKey(k As Long) As Long
            If ChainsByKey.ContainsKey(k) Then Return k
            Dim a As Long
            If Renderer._touchAlias.TryGetValue(k, a) AndAlso ChainsByKey.ContainsKey(a) Then Return a
            ' Long.MinValue marks a key that has no node, either directly or through a touch
            ' alias.
            Return Long.MinValue
        End Function

        Public Function HasAliasedKey(k As Long) As Boolean
            ' Indexes _touchAlias directly, so k must be one of its keys.
            Return ChainsByKey.ContainsKey(Renderer._touchAlias(k))
        End Function

        ''' <summary>A line that may still take a propagated colour.</summary>
        Public Function IsFreeLane(i As Integer) As Boolean
            ' The lane must have no colour yet and must be neither hidden nor marked.
            Return Lanes(i) < 0 AndAlso Not IsHidden(i) AndAlso Not IsMarked(i)
        End Function

        Public Function IsNotSkipped(i As Integer) As Boolean
            Return Not IsHidden(i)
        End Function

        Public Function GetColor(i As Integer) As Integer
            Return Lanes(i)
        End Function

        Public Function IsActive(i As Integer) As Boolean
            Return Not IsHidden(i)
        End Function

        Public Function GetColorIndex(i As Integer) As Integer
            Return Lanes(i)
        End Function

        Public Function HasShownColor(i As Integer) As Boolean
            ' A negative ShownColorIndex means the segment shows no colour of its own.
            Return Renderer.ShownColorIndex(Segs(i)) >= 0
        End Function

        ''' <summary>A line a connection record lies on.</summary>
        Public Function IsAnchored(i As Integer) As Boolean
            Return IsMarked(i)
        End Function

        Public Function IsCachedDeadEnd(ipId As Integer) As Boolean
            Dim v As Boolean
            If Not LeadsNowhereCache.TryGetValue(ipId, v) Then
                ' LeadsNowhere runs at most once per ipId, as long as the cache is kept.
                v = Renderer.LeadsNowhere(ipId)
                LeadsNowhereCache(ipId) = v
            End If
            Return v
        End Function

        Public Function IsOpenStart(i As Integer) As Boolean
            Return IsOpen(i)
        End Function

        Public Function GetStartIndex(i As Integer) As Integer
            Return StartIndex(i)
        End Function

        Public Function GetRank(i As Integer) As Integer
            Return Rank(i)
        End Function

        Public Function GetShownColor(i As Integer) As Integer
            Return Renderer.ShownColorIndex(Segs(i))
        End Function

        Public Function IsHiddenAnchored(i As Integer) As Boolean
            Return IsHidden(i) AndAlso IsAnchored(i)
        End Function

        Public Function GetDisplayColor(i As Integer) As Integer
            ' A segment's own colour wins over its lane. ColorIndex −1 with Lanes 4 gives 4;
            ' ColorIndex 2 gives 2 whatever the lane.
            Return If(Segs(i).ColorIndex >= 0, Segs(i).ColorIndex, Lanes(i))
        End Function
    End Class

    Private Class ColorNodeState
        Public Data As ColorGroupData
        Public Owner As Integer

        Public Sub New(other As ColorNodeState)
            If other IsNot Nothing Then Data = other.Data : Owner = other.Owner
        End Sub

        ''' <summary>Segment i ends at a point of the symbol reference Owner.</summary>
        Public Function ConnectsToOwnerEndpoint(i As Integer) As Boolean
            Dim s = Data.Segs(i)
            ' Function endpoints are skipped, so only endpoints that are not functions can match
            ' Owner, at either end of the segment.
            Return (Not s.A.IsFunction AndAlso s.A.Owner = Owner) OrElse (Not s.B.IsFunction AndAlso s.B.Owner = Owner)
        End Function
    End Class

#End Region

End Class
End Namespace
