' Builds the 3D layout model from the project database. Function records become Part3D nodes, each
' with a local frame, a colour and a mesh; a mesh is read once per shape from the Block table.
' Load links each part to its carrier or its layout space, places them in world frames, names
' them, groups them and sorts them. Routed wire connections then become tube meshes, grouped by
' cable with an optional sheath, hung below the enclosure their ends share, and used for wire duct
' fill. The order matters: naming needs world frames, grouping needs names, and AddWires needs
' each space's flattened Parts list; Rename later redoes the naming and sorting.
Imports GalriLia.Edb

Namespace Model

    ''' <summary>
    ''' Turns the project's function records into the placed parts of
    ''' the layout spaces: every part carries its own position and
    ''' orientation and is nested below the part that carries it.
    ''' </summary>
    Public NotInheritable Class Layout3D

        ' a colour index meaning ByLayer: take the layer's colour
        Private Const ByLayer As Integer = &HC17E
        ' the kinds of the nodes added to the tree for routed wires
        Public Const WireKind As Integer = 166
        ''' <summary>
        ''' The negative group kinds are the negated values of what they bundle: WiresGroupKind is
        ''' -WireKind (166), CurvesGroupKind is the negated routing-path kind 238, and SheathKind
        ''' further down is -CableKind (17).
        ''' </summary>
        Public Const WiresGroupKind As Integer = -166
        Public Const CurvesGroupKind As Integer = -238
        ''' <summary>
        ''' Parts of one definition below one parent are bundled under
        ''' one of these nodes.
        ''' </summary>
        Public Const DefinitionGroupKind As Integer = -16000
        ''' <summary>
        ''' Terminals and strip-placed devices of one tag below one
        ''' parent.
        ''' </summary>
        Public Const TerminalStripKind As Integer = -8
        ''' <summary>
        ''' The cores of one cable are bundled under a node of this kind.
        ''' </summary>
        Public Const CableKind As Integer = &H11
        ''' <summary>
        ''' A cable's sheath drawn with its outside diameter along the
        ''' run its cores share.
        ''' </summary>
        Public Const SheathKind As Integer = -17
        ''' <summary>
        ''' SheathStart has two uses. CableSheath never starts a sheath before this arc length along
        ''' the first core. AddWires also caps the diameter taken from an article at this value, so
        ''' an outside diameter of 80 is drawn with radius 25.
        ''' </summary>
        Private Const SheathStart As Double = 50
        ''' <summary>
        ''' ColourOfCode also returns this value for GY, so grey cores and cable sheaths are drawn
        ''' in the same ARGB colour.
        ''' </summary>
        Private Const SheathColour As Integer = &HFF8C8C8C

        ''' <summary>
        ''' The colour of a wire whose colour code names no known colour.
        ''' </summary>
        Private Const NoWireColour As Integer = -3639256
        ''' <summary>
        ''' The colour of a wire without cross-section and colour code.
        ''' </summary>
        Public Const HairWireColour As Integer = &HFF78AAF0
        ''' <summary>
        ''' The radius of a wire without cross-section.
        ''' </summary>
        Private Const HairWireRadius As Double = 0.25
        ''' <summary>
        ''' How often the stripes of a multi-colour code repeat round a wire.
        ''' </summary>
        Private Const StripeRepeats As Integer = 3

        ''' <summary>
        ''' Every member is shared, so the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Kinds held in the tree but not drawn at first.
        ''' </summary>
        Public Shared ReadOnly HiddenKinds As New HashSet(Of Integer) From
            {175, 176, 185, 238}

        ' the kinds whose parts of one definition are bundled
        Private Shared ReadOnly GroupedKinds As New HashSet(Of Integer) From
            {175, 176, 185, 238}

        ''' <summary>
        ''' The display name of a kind.
        ''' </summary>
        Public Shared Function KindName(kind As Integer) As String
            ' Each kind maps to a localised text through a Lang key and an English default. Kinds
            ' 185 and 238 share the routing-path text. Any kind not listed gets the numbered
            ' fallback, with the kind number passed as its argument.
            Select Case kind
                Case 183 : Return Lang.GetText("Layout.Kind183", "Layout space")
                Case 179 : Return Lang.GetText("Layout.Kind179", "Enclosure")
                Case 170 : Return Lang.GetText("Layout.Kind170", "Mounting surface")
                Case 173 : Return Lang.GetText("Layout.Kind173", "Wire duct")
                Case 174 : Return Lang.GetText("Layout.Kind174", "Busbar")
                Case 175 : Return Lang.GetText("Layout.Kind175", "Enclosure part")
                Case 176 : Return Lang.GetText("Layout.Kind176", "Drill hole")
                Case 178 : Return Lang.GetText("Layout.Kind178", "DIN rail")
                Case 180 : Return Lang.GetText("Layout.Kind180", "Device")
                Case 185, 238 : Return Lang.GetText("Layout.Kind185", "Routing path")
                Case 187 : Return Lang.GetText("Layout.Kind187", "Connection point")
                Case WireKind : Return Lang.GetText("Layout.Kind166", "Routed wire")
                Case CableKind : Return Lang.GetText("Layout.Cable", "Cable")
                Case CurvesGroupKind : Return Lang.GetText("Layout.CurvesNode", "Curves")
                Case TerminalStripKind : Return Lang.GetText("Layout.TerminalStrip", "Terminal strip")
                Case DefinitionGroupKind : Return Lang.GetText("Layout.PartGroup", "Parts")
                Case Else : Return Lang.GetText("Layout.KindOther", "Part {0}", kind)
            End Select
        End Function

        ''' <summary>
        ''' These are fallback ARGB colours by kind, used when neither the record nor its layer
        ''' gives one. Every value is opaque and nonzero, and kinds 175 and 179 share one grey.
        ''' </summary>
        Private Shared Function KindColour(kind As Integer) As Integer
            Select Case kind
                Case 173 : Return &HFF78A078
                Case 178 : Return &HFFB4B4BE
                Case 175, 179 : Return &HFFC8C8C8
                Case 170 : Return &HFFD2C8A0
                Case 174 : Return &HFFC88C3C
                Case 176 : Return &HFF505050
                Case 185, 238 : Return &HFF3C78DC
                Case 187 : Return &HFFDC3C3C
                Case Else : Return &HFFA0A0AA
            End Select
        End Function

        ''' <summary>
        ''' The colour a part shows in: the record's own colour first,
        ''' else the colour of the layer it is drawn on, else the
        ''' colour of its kind.
        ''' </summary>
        Private Shared Sub ApplyColour(project As EplanProject, p As Part3D)
            ' Zero means "not set" at every tier of the lookup. That is why IndexColour returns 0
            ' for an index it does not know and why the direct-colour branch always sets the alpha
            ' byte.
            Dim r = p.Record
            ' The layer is looked up only when the record carries the layer property. Without it,
            ' layerColour and layerTransparency both stay zero.
            Dim layer = If(r.Has(62488), project.Layer(r.GetInt(62488, 0)), Nothing)

            ' the colour and transparency of the layer
            Dim layerColour = 0, layerTransparency = 0
            If layer IsNot Nothing Then
                ' The layer stores only a colour index. A missing index reads as -1, which
                ' IndexColour turns into 0, so the kind colour takes over later.
                If layer.Has(61428) Then layerColour = IndexColour(layer.GetInt(61428, -1))
                layerTransparency = layer.GetInt(61434, 0)
            End If

            ' the record colour: index or encoded 24-bit
            Dim colour = 0
            Dim transparency = layerTransparency
            ' The stored value packs four bytes from low to high: red, green, blue and a flag
            ' byte. Bit 0 of the flag byte chooses between a direct colour and a colour index.
            If r.Has(62487) Then
                Dim v = r.GetInt(62487, 0)
                Dim rr = v And &HFF,
                    gg = (v >> 8) And &HFF,
                    bb = (v >> 16) And &HFF,
                    aa = (v >> 24) And &HFF

                ' Direct colour example: v = &H40332211 gives rr=&H11, gg=&H22, bb=&H33 and
                ' aa=&H40, so colour = &HFF112233 and transparency = &H40. Bit 0, the format flag,
                ' is masked out of the transparency.
                If (aa And 1) = 0 Then
                    colour = &HFF000000 Or rr << 16 Or gg << 8 Or bb
                    transparency = aa And &HFE
                Else
                    ' In the indexed form the index is held in the two low bytes. ByLayer and
                    ' &HFFFF leave colour at zero, so the layer colour applies below; any other
                    ' index is resolved through IndexColour.
                    Select Case rr Or (gg << 8)
                        Case ByLayer, &HFFFF
                        Case Else : colour = IndexColour(rr Or (gg << 8))
                    End Select
                    ' In the indexed form, the flag byte sets the transparency only while bit 7 of
                    ' the blue byte is clear. Otherwise the layer's transparency is kept.
                    If (bb And &H80) = 0 Then
                        transparency = aa And &HFE
                    End If
                End If
            End If

            ' An index that IndexColour does not know also falls through, first to the layer and
            ' then to KindColour. Because KindColour never returns 0, a part always ends with a
            ' nonzero colour.
            If colour = 0 Then colour = layerColour
            If colour = 0 Then colour = KindColour(p.Kind)

            ' Load has already set DefaultColour from KindColour when it created the part; the
            ' resolved value overwrites it here.
            p.DefaultColour = colour
            p.Transparency = transparency
        End Sub

        ''' <summary>
        ''' The colour a face stores: index or encoded 24-bit;
        ''' zero where it carries no colour of its own.
        ''' </summary>
        Private Shared Function FaceColour(b() As Byte, p As Integer) As Integer
            ' Uses the same four-byte encoding as the record colour in ApplyColour, read from
            ' position p, but a face takes no transparency from the flag byte.
            Dim rr As Integer = b(p), gg As Integer = b(p + 1), bb As Integer = b(p + 2)
            If (b(p + 3) And 1) = 0 Then
                Return &HFF000000 Or rr << 16 Or gg << 8 Or bb
            End If

            Select Case rr Or (gg << 8)
                ' The zero is passed unchanged into every triangle colour of that face by
                ' ParseMesh, the same value that ParseBox gives all its faces.
                Case &HFFFF, ByLayer : Return 0
            End Select
            Return IndexColour(rr Or (gg << 8))
        End Function

        ''' <summary>
        ''' The colour of a colour index.
        ''' </summary>
        Public Shared Function IndexColour(i As Integer) As Integer
            ' Index ranges: 0–7 use the fixed table, 8–15 Dark3D, 16–249 a computed hue and
            ' 250–255 greys; 256–265 and 266–281 each restart at Fixed3D(0); anything else returns
            ' 0. Examples: index 12 gives Dark3D(4) = {165,0,0}, which is &HFFA50000; index 253
            ' gives grey 186, which is &HFFBABABA.
            Dim c() As Integer
            Select Case i
                Case 0 To 7 : c = Fixed3D(i)
                Case 8 To 15 : c = Dark3D(i - 8)
                Case 16 To 249 : c = AciHue3D(i)
                Case 250 To 255
                    Dim g = Grey3D(i - 250)
                    c = {g, g, g}
                Case 256 To 265 : c = Fixed3D(i - 256)
                Case 266 To 281 : c = Fixed3D(i - 266)
                Case Else : Return 0
            End Select
            ' The components are packed as opaque ARGB, with red in bits 16–23 and blue in the low
            ' byte.
            Return &HFF000000 Or c(0) << 16 Or c(1) << 8 Or c(2)
        End Function

        ' the fixed colours
        Private Shared ReadOnly Fixed3D()() As Integer = {
            New Integer() {0, 0, 0}, New Integer() {255, 0, 0}, New Integer() {255, 255, 0}, New Integer() {0, 255, 0},
            New Integer() {0, 255, 255}, New Integer() {0, 0, 255}, New Integer() {255, 0, 255}, New Integer() {255, 255, 255},
            New Integer() {128, 128, 128}, New Integer() {128, 0, 0}, New Integer() {128, 128, 0}, New Integer() {0, 128, 0},
            New Integer() {0, 128, 128}, New Integer() {0, 0, 128}, New Integer() {128, 0, 128}, New Integer() {175, 175, 175}}

        ' index 8 to 15
        Private Shared ReadOnly Dark3D()() As Integer = {
            New Integer() {255, 255, 255}, New Integer() {191, 191, 191}, New Integer() {255, 0, 0}, New Integer() {255, 127, 127},
            New Integer() {165, 0, 0}, New Integer() {165, 82, 82}, New Integer() {127, 0, 0}, New Integer() {127, 63, 63}}

        ' index 250 to 255, greys
        Private Shared ReadOnly Grey3D() As Integer =
            {82, 117, 151, 186, 220, 255}

        ' index 16 to 249: the brightness by the last digit
        Private Shared ReadOnly Shade3D() As Double =
            {1, 1, 0.65, 0.65, 0.5, 0.5, 0.3, 0.3, 0.15, 0.15}

        ''' <summary>
        ''' The tens digits choose the hue in sixths of a circle, the units digit chooses the shade.
        ''' Example, i = 45: h = 0.75, s = 5, c = 0.75, and case 0 gives (1, 0.75, 0). The odd digit
        ''' lightens this to (1, 0.875, 0.5). f = 0.5·255 = 127.5, so after CInt rounding the result
        ''' is {128, 112, 64}.
        ''' </summary>
        Private Shared Function AciHue3D(i As Integer) As Integer()
            ' the hue in steps of fifteen degrees by the leading digits
            Dim h = (i \ 10 - 1) * 15.0 / 60.0
            Dim s = i Mod 10
            ' c = 1 − |h mod 2 − 1| rises from 0 at h = 0 to 1 at h = 1 and falls back to 0 at h =
            ' 2. It is the varying channel of each 60° sector.
            Dim c = 1 - Math.Abs(h Mod 2 - 1)
            Dim r As Double, gg As Double, b As Double
            ' Indexes 16–19 give h = 0 and indexes 240–249 give h = 5.75, so Floor(h) stays within
            ' 0–5 for every index IndexColour passes here.
            Select Case CInt(Math.Floor(h)) Mod 6
                Case 0 : r = 1 : gg = c : b = 0
                Case 1 : r = c : gg = 1 : b = 0
                Case 2 : r = 0 : gg = 1 : b = c
                Case 3 : r = 0 : gg = c : b = 1
                Case 4 : r = c : gg = 0 : b = 1
                Case Else : r = 1 : gg = 0 : b = c
            End Select

            ' odd digits are half way towards white
            If s Mod 2 = 1 Then
                r = 0.5 + r / 2 : gg = 0.5 + gg / 2 : b = 0.5 + b / 2
            End If

            ' The units digit (0–9) indexes Shade3D, so each even/odd pair shares one brightness
            ' and differs only by the whitening above.
            Dim f = Shade3D(s) * 255
            Return {CInt(r * f), CInt(gg * f), CInt(b * f)}
        End Function

        ''' <summary>
        ''' Fills each layout space with the parts placed in it, each
        ''' part at its place, nested below the part that carries it.
        ''' </summary>
        Public Shared Function Load(project As EplanProject,
                                    Optional progress As Action(Of String) = Nothing) _
                                    As List(Of LayoutSpace)
            ' The steps below run in a fixed order: parts and meshes, parent links, world
            ' placement, mounting-panel moves, naming, grouping, sorting and flattening into
            ' Parts. Wires come last, because AddWires reads the flattened Parts of every space.
            Dim started = AppLog.TickCount64
            Dim spaces As New List(Of LayoutSpace)

            ' the layout spaces and every record placed in one
            Dim fnTable = project.Main.Records("Function")
            ' Only layout-space records and records carrying property 62481 are kept. That
            ' property is the reference later resolved to the carrying part or the layout space.
            Dim fnRecs = fnTable.Where(
                Function(r) r.TypeId = 183 OrElse r.Has(62481)).ToList

            ' every part record by its reference
            Dim recordByRef As New Dictionary(Of Long, EdbRecord)
            For Each r In fnRecs
                recordByRef(r.Ref.Key) = r
            Next

            ' the shapes, each read once – every copy shows the same
            ' geometry
            Dim blockTable = project.Main.Table("Block")
            ' BuildIdIndex maps a block id to the row ReadAt expects. Without a Block table the
            ' index is empty, every lookup below misses, and every part is left without a mesh.
            Dim blockIndex = If(blockTable Is Nothing,
                                New Dictionary(Of Integer, Integer),
                                blockTable.BuildIdIndex)
            ' The cache holds one mesh per block id, and it stores Nothing for unreadable blocks
            ' too, so a failing block is read and logged only once. noGeom therefore counts
            ' distinct unreadable blocks, not parts.
            Dim meshes As New Dictionary(Of Integer, Mesh3D)
            Dim noGeom = 0

            Dim parts As New Dictionary(Of Long, Part3D)
            For Each r In fnRecs
                ' Layout spaces become LayoutSpace entries rather than parts, so they never enter
                ' the parts dictionary. A space with neither its own name nor a tag is named by
                ' its record id.
                If r.TypeId = 183 Then
                    ' a layout space is named by its own name, else its tag
                    Dim nm = r.GetUser(36452, 0)
                    If String.IsNullOrEmpty(nm) Then nm = EplanProject.DeviceTag(r)
                    If String.IsNullOrEmpty(nm) Then nm = Lang.GetText("Layout.Space",
                     "Layout space {0}", r.Id)
                    spaces.Add(New LayoutSpace With {.Record = r, .Name = nm})
                    Continue For
                End If

                ' Visibility comes from HiddenKinds and Local from the record's own frame. World
                ' stays unset until Place runs once all parent links exist.
                Dim p = New Part3D With {.Record = r, .Kind = r.TypeId,
                    .DefaultColour = KindColour(r.TypeId),
                    .Visible = Not HiddenKinds.Contains(r.TypeId),
                    .Local = ReadFrame(r)}

                ' A shape is looked up only when the reference at 60009 points to a type-161
                ' record; every other part keeps Mesh as Nothing.
                Dim bx = r.GetRef(60009)
                If bx.HasValue AndAlso Not bx.Value.IsNull AndAlso
                    bx.Value.TypeId = 161 Then
                    Dim id = bx.Value.Id
                    Dim mesh As Mesh3D = Nothing
                    If Not meshes.TryGetValue(id, mesh) Then
                        Dim at As Integer
                        If blockTable IsNot Nothing AndAlso
                            blockIndex.TryGetValue(id, at) Then
                            Try
                                Dim rec = blockTable.ReadAt(at)
                                Dim bytes = TryCast(rec?.GetValue(62491), Byte())
                                If bytes IsNot Nothing Then
                                    ' Connection points (kind 187) use HairWireRadius for the bars
                                    ' drawn from meshes without faces; all other shapes use a
                                    ' radius of 1.
                                    mesh = ParseShape(bytes,
                                        If(r.TypeId = 187,
                                           HairWireRadius, 1))
                                End If
                                ' Only box shapes can carry a picture. AttachPicture follows the
                                ' block's own 60009 reference to a second block that holds it.
                                If mesh IsNot Nothing AndAlso
                                    IsBoxData(bytes) Then
                                    AttachPicture(mesh, rec,
                                        blockTable, blockIndex)
                                End If
                            Catch ex As Exception
                                ' A failing block is logged with its id and cached as Nothing, so
                                ' one bad shape costs only the geometry of the parts that use it.
                                AppLog.Write("3D: shape {0}: {1}",
                                    id, ex.Message)
                            End Try
                        End If
                        If mesh Is Nothing Then noGeom += 1
                        meshes(id) = mesh
                    End If
                    p.Mesh = mesh
                End If

                ApplyColour(project, p)
                ' parts is keyed by the record's reference key. This is the same key that 62481
                ' references and that wire ends and routing points resolve to.
                parts(r.Ref.Key) = p
            Next
            ' All shape and picture reads are finished at this point, and nothing later in Load
            ' reads the Block table again, so its data is released.
            If blockTable IsNot Nothing Then blockTable.ReleaseData()

            ' the ends of routed wires
            Dim wiredEnds As New HashSet(Of Long)
            ' Collects the key of every record a routed wire ends on (60203 and 60206).
            ' PlaceOnMountingPoint uses this set to leave wired panels where they are stored. A
            ' failure while reading only leaves the set partly filled.
            Try
                For Each c In project.Main.Records("Connection")
                    If c.TypeId <> WireKind Then Continue For
                    For Each pid In {60203, 60206}
                        Dim ep = c.GetRef(pid)
                        If ep.HasValue Then wiredEnds.Add(ep.Value.Key)
                    Next
                Next
            Catch ex As Exception
                AppLog.Write("3D: wire ends: {0}", ex.Message)
            End Try

            ' byKey resolves a 62481 reference to a layout space when that reference names no
            ' part.
            Dim byKey = spaces.ToDictionary(
                Function(s) s.Record.Ref.Key)
            Dim holderOf As New Dictionary(Of Part3D, LayoutSpace)

            ' a part belongs to the part that carries it, else to its
            ' layout space
            For Each p In parts.Values
                Dim rr = p.Record.GetRef(62481)
                If Not rr.HasValue Then Continue For
                Dim holder As Part3D = Nothing
                Dim space As LayoutSpace = Nothing
                ' A carrying part takes precedence over a layout space. A reference to neither
                ' leaves the part outside every tree, though it still counts in the parts total
                ' logged at the end.
                If parts.TryGetValue(rr.Value.Key, holder) Then
                    p.Parent = holder
                    holder.Children.Add(p)
                ElseIf byKey.TryGetValue(rr.Value.Key, space) Then
                    space.Roots.Add(p)
                End If
            Next

            For Each s In spaces
                ' place every part into the layout space
                For Each r In s.Roots
                    ' Place works top-down from each root, starting from the identity frame, so
                    ' each World combines all the Local frames above it.
                    Place(r, Frame3.Identity)
                Next
                ' put mounting panels on their mounting points
                For Each r In s.Roots
                    ' Mounting panels are moved only once every World is known, because
                    ' PlaceOnMountingPoint reads mounting points in world coordinates. The
                    ' descendants are copied to a list before any panel is moved.
                    For Each pp In r.SelfAndDescendants().ToList
                        If IsMountingPanel(pp) Then
                            PlaceOnMountingPoint(pp, wiredEnds)
                        End If
                    Next
                Next
                ' Names are given only after the panels have moved, because panel and surface
                ' names depend on world positions through HousingPosition, SideName and
                ' InsideOutside.
                For Each r In s.Roots
                    For Each pp In r.SelfAndDescendants
                        pp.Name = PartName(project, pp)
                    Next
                Next

                ' GroupByDefinition runs first and bundles child parts of the grouped kinds.
                ' Routing curves still at the root are left to GroupCurves. GroupTerminals then
                ' works on the resulting child lists. Sorting comes last so that the new group
                ' nodes are ordered by GroupOrder and their names.
                GroupByDefinition(project, s)
                GroupCurves(s)
                GroupTerminals(s)
                ' Roots and every child list are sorted with CompareParts, and Parts is then
                ' filled in the order SelfAndDescendants yields for each root.
                s.Roots.Sort(AddressOf CompareParts)
                For Each r In s.Roots
                    For Each pp In r.SelfAndDescendants
                        pp.Children.Sort(AddressOf CompareParts)
                    Next
                    s.Parts.AddRange(r.SelfAndDescendants)
                Next
            Next
            ' A space without placed parts is dropped before wires are added, so wires can only
            ' land in spaces that hold at least one part.
            spaces.RemoveAll(Function(s) s.Parts.Count = 0)

            ' the spaces in natural order of their names
            spaces.Sort(Function(a, b) _
                EplanProject.NaturalCompare(If(a.Name, ""), If(b.Name, "")))

            ' the routed wires; a fault there is logged, the parts stay
            Try
                ' AddWires receives the full parts dictionary, including parts left outside every
                ' tree. A wire whose ends resolve to no part in a space is skipped there.
                AddWires(project, spaces, parts)
            Catch ex As Exception
                AppLog.Write("3D: routed wires: {0}", ex.Message)
            End Try
            AppLog.Write("3D: {0} layout spaces, {1} parts, " &
                "{2} shapes ({3} not readable) in {4} ms {5}",
                spaces.Count, parts.Count, meshes.Count, noGeom,
                AppLog.TickCount64 - started, AppLog.Mem())

            Return spaces
        End Function

        ''' <summary>
        ''' A record's own tag: its three tag parts, else its device tag.
        ''' </summary>
        Private Shared Function OwnTag(r As EdbRecord) As String
            ' The three tag properties are joined and trimmed, and DeviceTag is used only when
            ' they are empty. Leading '-' characters are removed, so '-K1' becomes 'K1', and an
            ' empty result comes back as Nothing.
            If r Is Nothing Then Return Nothing
            Dim t = (r.GetString(60972) & r.GetString(60973) &
                     r.GetString(60974)).Trim
            If t.Length = 0 Then t = If(EplanProject.DeviceTag(r), "")
            Return If(t.Length = 0, Nothing, t.TrimStart("-"c))
        End Function

        ' the name of a part in the tree: its definition, details of its
        ' kind, and its tag or terminal designation
        Private Shared Function PartName(project As EplanProject,
                                         p As Part3D) As String
            ' A node without a record is a group node. Definition groups are renamed from their
            ' members; other record-less nodes keep their current Name or fall back to the kind
            ' text.
            Dim r = p.Record
            If r Is Nothing AndAlso p.Kind = DefinitionGroupKind Then _
                Return DefinitionGroupName(project, p)
            If r Is Nothing Then Return If(p.Name, KindName(p.Kind))

            ' The base name is the function definition named by the three keys 61381–61383, or the
            ' kind text when the project knows no such definition.
            Dim nm = project.FunctionDefinitionName(r.GetInt(61381, 0), r.GetInt(61382, 0), r.GetInt(61383, 0))
            If String.IsNullOrEmpty(nm) Then nm = KindName(p.Kind)

            ' a drill hole is told by its size
            Dim sz = If(p.Kind = 176, HoleSize(r), Nothing)
            ' Only drill holes with a positive diameter get a size here, for example ', M6' for a
            ' threaded hole.
            If sz IsNot Nothing Then nm &= ", " & sz

            ' a mounting surface is told by the side it faces and by
            ' whether it stands inside or outside
            If p.Kind = 170 Then
                ' A mounting surface appends the side it faces in its enclosure's axes. If its
                ' insert point lies more than 0.5 off the parent's centre along its Z axis, it
                ' also appends 'outside' or 'inside'.
                nm &= ", " & SideName(p)
                Dim io = InsideOutside(p)
                If io IsNot Nothing Then nm &= ", " & io
            ElseIf r.GetInt(61381, 0) = 15100 Then
                ' the role the catalogue gave the panel, else its place
                Dim role = HousingRoleName(r.GetInt(62486, 0))
                If role IsNot Nothing Then
                    nm = role
                Else
                    Dim pos = HousingPosition(p)
                    If Not String.IsNullOrEmpty(pos) Then nm &= ", " & pos
                End If
            End If

            ' a part carrying the tag of one of its parents shows no tag
            Dim own = OwnTag(r)
            ' Every ancestor is checked, not only the direct parent. A tag equal to any ancestor's
            ' own tag (compared ignoring case) is dropped, so the subparts of a device do not
            ' repeat its tag.
            Dim ownedByParent As Boolean = False
            Dim up = p.Parent
            Do While up IsNot Nothing AndAlso Not ownedByParent
                If String.Equals(OwnTag(up.Record), own, StringComparison.OrdinalIgnoreCase) Then ownedByParent = True
                up = up.Parent
            Loop

            ' a terminal is named by its designation
            Dim term = TerminalDesignation(r)
            ' Terminals and strip-placed devices return before the tag rule, so they show their
            ' designation or address even under a parent with the same tag, for example '3
            ' (definition name)'.
            If term IsNot Nothing Then Return term & "  (" & nm & ")"

            ' a strip-placed device is named by its own address
            If IsStripPlacement(r) Then
                Dim add = r.GetUserAny(20100)
                Return If(String.IsNullOrWhiteSpace(add),
                          nm, add.Trim & "  (" & nm & ")")
            End If

            ' Otherwise the own tag leads: tag '-K1' on a definition named 'Relay' gives 'K1
            ' (Relay)'.
            If String.IsNullOrEmpty(own) OrElse ownedByParent Then Return nm
            Return own & "  (" & nm & ")"
        End Function


        ''' <summary>
        ''' A diameter that is not positive gives Nothing, so the caller adds no size. The third
        ''' definition key selects the form: 2 gives a thread such as 'M6', 3 or 4 with a positive
        ''' width give a slot such as '6 x 12 mm', and anything else gives 'Ø 6 mm'. Numbers use the
        ''' current culture with at most two decimals.
        ''' </summary>
        Private Shared Function HoleSize(r As EdbRecord) As String
            Dim d = r.GetDouble(62607, 0)
            If d <= 0 Then Return Nothing

            ' threaded holes by their thread, slots by both sizes
            Dim c = Globalization.CultureInfo.CurrentCulture
            Dim dia = d.ToString("0.##", c)
            Select Case r.GetInt(61383, 0)
                Case 2 : Return "M" & dia
                Case 3, 4
                    Dim w = r.GetDouble(62608, 0)
                    If w > 0 Then Return dia & " x " & w.ToString("0.##", c) & " mm"
            End Select
            Return "Ø " & dia & " mm"
        End Function

        ' the roles the catalogue gives the enclosure panels
        Private Shared Function HousingRoleName(role As Integer) As String
            ' Only these role values have a name. Any other role returns Nothing, and PartName
            ' falls back to HousingPosition.
            Select Case role
                Case 7 : Return Lang.GetText("Layout.Housing.SideLeft", "Side panel, left")
                Case 8 : Return Lang.GetText("Layout.Housing.SideRight", "Side panel, right")
                Case 9 : Return Lang.GetText("Layout.Housing.Floor", "Bottom panel")
                Case 10 : Return Lang.GetText("Layout.Housing.Roof", "Roof")
                Case 11 : Return Lang.GetText("Layout.Housing.Rear", "Rear panel")
                Case 15 : Return Lang.GetText("Layout.Housing.DoorLeft", "Door, left")
                Case 16 : Return Lang.GetText("Layout.Housing.DoorRight", "Door, right")
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' The climb starts strictly above p, so an enclosure is never its own enclosure;
        ''' EnclosureOfSelf covers that case.
        ''' </summary>
        Private Shared Function EnclosureOf(p As Part3D) As Part3D
            Dim up = p.Parent
            Do While up IsNot Nothing
                If up.Kind = 179 Then Return up
                up = up.Parent
            Loop
            Return Nothing
        End Function

        ' d is a world direction: into the enclosure's own axes
        Private Shared Function InEnclosure(p As Part3D, d As Vec3) As Vec3
            ' Without an enclosure, the world direction is used unchanged.
            Dim enc = EnclosureOf(p)
            If enc IsNot Nothing Then Return enc.World.InverseDir(d)
            Return d
        End Function

        ' a direction by the axis nearest it
        Private Shared Function DirectionName(n As Vec3) As String
            ' Ties favour Y, then X. A vector (1,1,0) is therefore named by Y as 'back', and a
            ' zero vector also gives 'back'. Y maps to front and back, X to left and right, Z to
            ' top and bottom.
            Dim ax = Math.Abs(n.X),
                ay = Math.Abs(n.Y),
                az = Math.Abs(n.Z)
            If ay >= ax AndAlso ay >= az Then Return If(n.Y < 0,
                Lang.GetText("Layout.Front", "front"), Lang.GetText("Layout.Back", "back"))
            If ax >= az Then Return If(n.X < 0,
                Lang.GetText("Layout.Left", "left"), Lang.GetText("Layout.Right", "right"))
            Return If(n.Z > 0, Lang.GetText("Layout.Top", "top"), Lang.GetText("Layout.Bottom", "bottom"))
        End Function

        ' the definition a record refers to, as one number
        Private Shared Function DefKey(r As EdbRecord) As Long
            ' Packs the three definition keys into one Long: the first key fills the high 32 bits,
            ' and the low 16 bits of the second and third keys sit below it. For example,
            ' 15100/3/2 gives (15100 << 32) Or (3 << 16) Or 2.
            Return CLng(r.GetInt(61381, 0)) << 32 Or
                (CLng(r.GetInt(61382, 0)) And &HFFFF) << 16 Or
                (CLng(r.GetInt(61383, 0)) And &HFFFF)
        End Function

        ' the centre and half size of a part's bounds
        Private Shared Function Centre(p As Part3D,
                                       ByRef c As Vec3,
                                       ByRef half As Vec3) As Boolean
            ' Returns False when the part has no bounds, and c and half are then left unchanged,
            ' so every caller checks the result first.
            Dim lo As Vec3 = Nothing, hi As Vec3 = Nothing
            If Not p.WorldBounds(lo, hi, False) Then Return False
            c = (lo + hi) * 0.5
            half = (hi - lo) * 0.5
            Return True
        End Function

        ''' <summary>
        ''' The place of a panel in its enclosure: the side it stands
        ''' on and, among the panels of its definition on that side,
        ''' which one it is.
        ''' </summary>
        Private Shared Function HousingPosition(p As Part3D) As String

            ' PartName calls this only for definition group 15100, so excluding second key 3
            ' leaves out the key pair IsMountingPanel matches. A panel outside any enclosure has
            ' no position.
            Dim enc = EnclosureOf(p)
            If enc Is Nothing OrElse p.Record.GetInt(61382, 0) = 3 _
                Then Return Nothing

            ' the outline: the framing profiles, else the enclosure's
            ' own bounds
            Dim framing = enc.SelfAndDescendants.FirstOrDefault(
                Function(x) x.Record IsNot Nothing AndAlso
                            x.Record.GetInt(61381, 0) = 15000 AndAlso
                            x.Record.GetInt(61382, 0) = 2 AndAlso
                            x.HasGeometry)
            ' The enclosure outline comes from the first framing profile with geometry (definition
            ' 15000/2) when there is one, otherwise from the enclosure's whole bounds. ec is the
            ' outline's centre and eh its half size.
            Dim ec As Vec3, eh As Vec3
            If framing IsNot Nothing Then
                If Not Centre(framing, ec, eh) Then Return Nothing
            Else
                Dim lo As Vec3 = Nothing, hi As Vec3 = Nothing
                If Not enc.WorldBounds(lo, hi, True) Then Return Nothing
                ec = (lo + hi) * 0.5
                eh = (hi - lo) * 0.5
            End If

            ' which side it stands on
            Dim pc As Vec3, ph As Vec3
            If Not Centre(p, pc, ph) Then Return Nothing
            ' SideOf returns a unit axis in the enclosure's frame, or Nothing when the panel's
            ' centre lies within 60% of the half size on every axis.
            Dim dir = SideOf(enc, ec, eh, pc)
            If Not dir.HasValue Then Return Nothing
            Dim lines As New List(Of String)

            ' Panels with second key 6 on the front side get no direction word; every other panel
            ' gets its side name first.
            If Not (p.Record.GetInt(61382, 0) = 6 AndAlso dir.Value.Y < 0) _
                Then lines.Add(DirectionName(dir.Value))

            ' where it stands among the parts of its definition on the
            ' same side
            Dim ownKey = DefKey(p.Record)
            ' The parts of the same definition on the same side form a row, ordered by their
            ' centre's offset along outX in enclosure axes. The row runs along Y for panels on a
            ' left or right side and along X otherwise.
            Dim row As New List(Of (d As Part3D, outX As Double))
            Dim outX = If(Math.Abs(dir.Value.X) > 0.5,
                New Vec3(0, 1, 0), New Vec3(1, 0, 0))
            For Each cd In enc.SelfAndDescendants
                Dim cc As Vec3 = Nothing, cdh As Vec3 = Nothing
                If cd.Record Is Nothing OrElse
                    DefKey(cd.Record) <> ownKey OrElse
                    Not Centre(cd, cc, cdh) Then Continue For
                Dim cdir = SideOf(enc, ec, eh, cc)
                If Not cdir.HasValue OrElse
                    (cdir.Value - dir.Value).Length > 0.01 Then Continue For
                row.Add((cd, enc.World.InverseDir(cc - ec).Dot(outX)))
            Next
            ' The first in the row is 'left', or 'front' when the row runs along Y; the last is
            ' 'right' or 'back'. The middle of three is 'middle', and longer rows give the 1-based
            ' place, so the second of four panels gives '2'. A single panel gets no position word.
            If row.Count > 1 Then
                row.Sort(Function(a, b) a.outX.CompareTo(b.outX))
                Dim at = row.FindIndex(Function(x) x.d Is p)
                Dim flip = outX.Y > 0.5
                If at = 0 Then
                    lines.Add(If(flip, Lang.GetText("Layout.Front", "front"),
                     Lang.GetText("Layout.Left", "left")))
                ElseIf at = row.Count - 1 Then
                    lines.Add(If(flip, Lang.GetText("Layout.Back", "back"),
                     Lang.GetText("Layout.Right", "right")))
                ElseIf row.Count = 3 Then
                    lines.Add(Lang.GetText("Layout.Middle", "middle"))
                Else
                    lines.Add((at + 1).ToString(Globalization.CultureInfo.InvariantCulture))
                End If
            End If

            ' A panel on the left side that is first in its row returns 'left, front'.
            Return If(lines.Count = 0, Nothing, String.Join(", ", lines))
        End Function

        ' the side of the enclosure nearest the point; nothing if it
        ' lies well inside
        Private Shared Function SideOf(enc As Part3D, bc As Vec3,
                                       bh As Vec3, pc As Vec3) As Vec3?
            ' Both the offset and the half size are turned into enclosure axes, and each offset is
            ' divided by its half size, taken as at least 1. Example: a half size of 300 in X and
            ' an offset of 270 give 0.9, which passes the 0.6 limit, so the point lies on the X
            ' side its sign gives.
            Dim d = enc.World.InverseDir(pc - bc),
                h = enc.World.InverseDir(bh)
            Dim hx = Math.Abs(d.X) / Math.Max(Math.Abs(h.X), 1),
                hy = Math.Abs(d.Y) / Math.Max(Math.Abs(h.Y), 1),
                hz = Math.Abs(d.Z) / Math.Max(Math.Abs(h.Z), 1),
                hm = Math.Max(hx, Math.Max(hy, hz))
            If hm < 0.6 Then Return Nothing
            ' Ties prefer Y, then X, then Z, matching DirectionName. The result has one component
            ' of -1 or 1 and zeros elsewhere.
            If hm = hy Then Return New Vec3(0, Math.Sign(d.Y), 0)
            If hm = hx Then Return New Vec3(Math.Sign(d.X), 0, 0)
            Return New Vec3(0, 0, Math.Sign(d.Z))
        End Function

        ' the side the part faces, by its Z axis in the enclosure's axes
        Private Shared Function SideName(p As Part3D) As String
            ' The part's Z axis is taken as the way it faces, turned into the enclosure's axes
            ' when the part has an enclosure.
            Return DirectionName(InEnclosure(p, p.World.AxisZ))
        End Function

        ' whether a mounting surface lies outside or inside its parent,
        ' by the depth of its insert point along its own Z axis
        Private Shared Function InsideOutside(p As Part3D) As String
            ' The test point is half of the insert point at 62601, taken in the part's own plane
            ' (or the part's origin), and placed in world space. Its signed distance from the
            ' centre of the parent's bounds, along the part's Z axis, decides the word: above 0.5
            ' 'outside', below -0.5 'inside', in between nothing.
            If p.Parent Is Nothing Then Return Nothing
            Dim bc As Vec3 = Nothing, bh As Vec3 = Nothing
            If Not p.Parent.WorldBounds(bc, bh, False) Then Return Nothing
            Dim mid = (bc + bh) * 0.5
            Dim ins = p.Record.GetPoint(62601)
            Dim o = If(ins IsNot Nothing,
                New Vec3(ins.Value.X / 2, ins.Value.Y / 2, 0),
                New Vec3(0, 0, 0))
            Dim depth = (p.World.Apply(o) - mid).Dot(p.World.AxisZ)
            If depth > 0.5 Then Return Lang.GetText("Layout.Outside", "outside")
            If depth < -0.5 Then Return Lang.GetText("Layout.Inside", "inside")
            Return Nothing
        End Function


        ''' <summary>
        ''' Gives every part its name again, in the current language,
        ''' in all spaces.
        ''' </summary>
        Public Shared Sub Rename(project As EplanProject,
                                 spaces As List(Of LayoutSpace))
            ' Works on the flat Parts list, so wire, cable and group nodes are renamed as well. A
            ' part that fails is logged and keeps its old name.
            If spaces Is Nothing Then Return
            For Each s In spaces
                For Each p In s.Parts
                    If p Is Nothing Then Continue For
                    Try
                        p.Name = If(IsRoutedPart(p),
                            RoutedPartName(project, p),
                            PartName(project, p))
                    Catch ex As Exception
                        AppLog.Write("3D: naming part {0}: {1}",
                            If(p.Record?.Id, -1), ex.Message)
                    End Try
                Next

                ' the tree is sorted again and Parts follows it
                s.Roots.Sort(AddressOf CompareParts)
                ' Sorting waits until every name is new, because CompareParts orders by name.
                ' Parts is then rebuilt from the roots, which also moves the wire nodes that
                ' AddWiresNode appended at the end back into tree order.
                For Each r In s.Parts
                    r.Children.Sort(AddressOf CompareParts)
                Next

                s.Parts.Clear()
                For Each r In s.Roots
                    s.Parts.AddRange(r.SelfAndDescendants())
                Next
            Next
        End Sub

        ''' <summary>
        ''' These kinds are created by AddWires and GroupCurves and have naming rules of their own.
        ''' </summary>
        Private Shared Function IsRoutedPart(p As Part3D) As Boolean
            Return p.Kind = WireKind OrElse p.Kind = WiresGroupKind OrElse
                   p.Kind = CableKind OrElse p.Kind = SheathKind OrElse
                   p.Kind = CurvesGroupKind
        End Function

        Private Shared Function RoutedPartName(project As EplanProject,
                                               p As Part3D) As String
            ' Counts are recomputed on each call: a curves node counts its direct children, and a
            ' wires node counts every wire below it, including cores under cable nodes. A node
            ' missing the data it needs keeps its current Name.
            Select Case p.Kind
                Case CurvesGroupKind
                    Return Lang.GetText("Layout.Curves", "Curves ({0})", p.Children.Count)
                Case WiresGroupKind
                    Return Lang.GetText("Layout.Wires", "Routed wires ({0})",
                                  p.SelfAndDescendants.Count(
                                      Function(x) x.Kind = WireKind))
                Case WireKind
                    Return If(p.Wire Is Nothing, p.Name, WireName(p.Wire))
                Case CableKind
                    Return If(p.Record Is Nothing, p.Name,
                              CableName(project, p.Record))
                ' Only SheathKind reaches this branch, because IsRoutedPart admits just these five
                ' kinds.
                Case Else
                    ' the sheath is named by the cable's outside diameter
                    Dim od = If(p.Record Is Nothing, Nothing,
                                OuterDiameterText(project, p.Record))
                    Return If(od Is Nothing, p.Name,
                              Lang.GetText("Layout.CableSheath",
                                     "Cable sheath, Ø {0}", od))
            End Select
        End Function

        ''' <summary>
        ''' The routing curves of a space form one folder of the tree;
        ''' those lying inside an enclosure go below the enclosure.
        ''' </summary>
        Private Shared Sub GroupCurves(s As LayoutSpace)

            ' Only routing curves (kind 238) still at the root are grouped here; curves that
            ' GroupByDefinition moved below a part stay where they are.
            Dim curves = s.Roots.Where(Function(p) p.Kind = 238).ToList
            If curves.Count = 0 Then Return

            ' the enclosures, with the bounds of each
            Dim encloses As New List(Of (enc As Part3D,
                                         lo As Vec3, hi As Vec3))
            ' Only root enclosures with bounds are candidates. A curve goes to the first enclosure
            ' whose box contains the curve's box with 20 units of slack on every side, so an
            ' enclosure spanning X 0–600 still takes a curve reaching X = 615.
            For Each c In s.Roots
                Dim lo As Vec3 = Nothing, hi As Vec3 = Nothing
                If c.Kind = 179 AndAlso c.WorldBounds(lo, hi, True) Then
                    encloses.Add((c, lo, hi))
                End If
            Next

            Dim nodes As New Dictionary(Of Part3D, List(Of Part3D))
            Dim free As New List(Of Part3D)
            For Each co In curves
                Dim at As Part3D = Nothing
                Dim lo As Vec3 = Nothing, hi As Vec3 = Nothing
                If co.WorldBounds(lo, hi, False) Then
                    For Each em In encloses
                        If lo.X >= em.lo.X - 20 AndAlso
                            lo.Y >= em.lo.Y - 20 AndAlso
                            lo.Z >= em.lo.Z - 20 AndAlso
                            hi.X <= em.hi.X + 20 AndAlso
                            hi.Y <= em.hi.Y + 20 AndAlso
                            hi.Z <= em.hi.Z + 20 Then
                            at = em.enc : Exit For
                        End If
                    Next
                End If
                If at Is Nothing Then
                    free.Add(co)
                Else
                    Dim fs As List(Of Part3D) = Nothing
                    If Not nodes.TryGetValue(at, fs) Then
                        fs = New List(Of Part3D)
                        nodes(at) = fs
                    End If
                    fs.Add(co)
                End If
            Next

            ' Each enclosure gets its own curves node sharing its World, and curves outside every
            ' enclosure go into one node at the root. Each node starts hidden while CurvesNode
            ' makes its curves visible.
            For Each kv In nodes
                Dim node = CurvesNode(kv.Value)
                node.Parent = kv.Key
                node.World = kv.Key.World
                For Each cv In kv.Value
                    s.Roots.Remove(cv)
                Next
                kv.Key.Children.Add(node)
            Next
            If free.Count > 0 Then
                For Each cv In free
                    s.Roots.Remove(cv)
                Next
                s.Roots.Add(CurvesNode(free))
            End If
        End Sub

        ''' <summary>
        ''' The node has no record and no mesh. The count in its name is recomputed by
        ''' RoutedPartName when parts are renamed.
        ''' </summary>
        Private Shared Function CurvesNode(curves As List(Of Part3D)) As Part3D
            Dim node As New Part3D With {
                .Kind = CurvesGroupKind,
                .Visible = False,
                .Name = Lang.GetText("Layout.Curves", "Curves ({0})", curves.Count)}
            For Each c In curves
                c.Parent = node
                c.Visible = True
                node.Children.Add(c)
            Next
            Return node
        End Function

        ''' <summary>
        ''' Two or more parts of one definition below one parent are
        ''' bundled under one node.
        ''' </summary>
        Private Shared Sub GroupByDefinition(project As EplanProject, s As LayoutSpace)
            ' The node list is taken before grouping, so new group nodes are never grouped again.
            ' Roots are not children of any node, so parts at the root level are not grouped here.
            Dim depth As New List(Of Part3D)
            For Each r In s.Roots
                depth.AddRange(r.SelfAndDescendants)
            Next

            For Each node In depth
                Dim groups As New Dictionary(Of String, Part3D)(StringComparer.Ordinal)
                Dim counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
                ' The first pass counts members per DefinitionKey among the grouped kinds. The
                ' second pass moves only keys counted at least twice, so a part alone in its
                ' definition stays where it is.
                For Each c In node.Children
                    If c.Record IsNot Nothing AndAlso GroupedKinds.Contains(c.Kind) Then
                        Dim key = DefinitionKey(c)
                        counts(key) = If(counts.ContainsKey(key), counts(key), 0) + 1
                    End If
                Next
                For Each c In node.Children.ToList
                    If c.Record Is Nothing OrElse Not GroupedKinds.Contains(c.Kind) Then Continue For
                    Dim key = DefinitionKey(c)
                    If counts(key) < 2 Then Continue For
                    Dim g As Part3D = Nothing
                    If Not groups.TryGetValue(key, g) Then
                        ' The group takes the parent's World and the first member's visibility. It
                        ' is inserted where that first member stood, so it keeps that spot until
                        ' sorting.
                        g = New Part3D With {.Kind = DefinitionGroupKind, .Parent = node, .World = node.World, .Visible = c.Visible}
                        groups(key) = g
                        node.Children.Insert(node.Children.IndexOf(c), g)
                    End If
                    node.Children.Remove(c)
                    ' Under a group that starts hidden, each member is made visible, leaving the
                    ' hidden flag on the group node alone.
                    If Not g.Visible Then c.Visible = True
                    c.Parent = g
                    g.Children.Add(c)
                Next
                ' Names are given only once all members are in, because DefinitionGroupName counts
                ' and inspects the children.
                For Each g In groups.Values
                    g.Name = DefinitionGroupName(project, g)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Kind is part of the key, so parts of different kinds never share a group even when their
        ''' three definition keys are equal.
        ''' </summary>
        Private Shared Function DefinitionKey(c As Part3D) As String
            Return c.Kind & "/" & c.Record.GetInt(61381, 0) & "/" & c.Record.GetInt(61382, 0) & "/" & c.Record.GetInt(61383, 0)
        End Function

        ''' <summary>
        ''' The name is built from the first member with a record: its definition name or kind text,
        ''' followed by the count. Four holes all of size M6 give 'Drill hole, M6 (4)', while mixed
        ''' sizes give just 'Drill hole (4)'.
        ''' </summary>
        Private Shared Function DefinitionGroupName(project As EplanProject, g As Part3D) As String
            Dim example = g.Children.FirstOrDefault(Function(x) x.Record IsNot Nothing)
            Dim body As String = Nothing
            If example IsNot Nothing Then
                Dim r = example.Record
                body = project.FunctionDefinitionName(r.GetInt(61381, 0), r.GetInt(61382, 0), r.GetInt(61383, 0))
                If String.IsNullOrEmpty(body) Then body = KindName(example.Kind)
            End If
            If String.IsNullOrEmpty(body) Then body = KindName(DefinitionGroupKind)

            ' drill holes all of one size carry the size in the group name
            If example IsNot Nothing AndAlso example.Kind = 176 Then
                Dim size = HoleSize(example.Record)
                If size IsNot Nothing AndAlso g.Children.All(
                    Function(x) x.Record IsNot Nothing AndAlso
                                HoleSize(x.Record) = size) Then
                    body &= ", " & size
                End If
            End If

            Return body & " (" & g.Children.Count & ")"
        End Function

        ''' <summary>
        ''' The designation of a terminal; nothing for other records.
        ''' </summary>
        Private Shared Function TerminalDesignation(r As EdbRecord) As String
            ' Only device records (kind 180) with a non-blank 20030 text count as terminals, and
            ' the designation is returned trimmed.
            If r Is Nothing OrElse r.TypeId <> 180 Then Return Nothing
            Dim d = r.GetUser(20030, 0)
            If String.IsNullOrWhiteSpace(d) Then Return Nothing
            Return d.Trim
        End Function

        ''' <summary>
        ''' Whether a device record is placed on a strip.
        ''' </summary>
        Friend Shared Function IsStripPlacement(r As EdbRecord) As Boolean
            ' Strip placements and PLC card placements share definition group 8 and differ only in
            ' the third key: 2 for a strip, 7 for a card.
            Return r IsNot Nothing AndAlso r.TypeId = 180 AndAlso
                r.GetInt(61381, 0) = 8 AndAlso r.GetInt(61383, 0) = 2
        End Function

        ''' <summary>
        ''' Whether a device record is a PLC card placement.
        ''' </summary>
        Friend Shared Function IsPlcCardPlacement(r As EdbRecord) As Boolean
            Return r IsNot Nothing AndAlso r.TypeId = 180 AndAlso
                r.GetInt(61381, 0) = 8 AndAlso r.GetInt(61383, 0) = 7
        End Function

        ''' <summary>
        ''' Bundles the terminals and strip-placed devices of one tag
        ''' below each parent into a terminal strip node.
        ''' </summary>
        Private Shared Sub GroupTerminals(s As LayoutSpace)
            ' As in GroupByDefinition, the node list is taken before any strip node is inserted.
            ' The roots are handled last, with no parent and the identity frame.
            Dim nodes As New List(Of Part3D)
            For Each r In s.Roots
                nodes.AddRange(r.SelfAndDescendants())
            Next
            For Each n In nodes
                GroupTerminalsIn(n.Children, n, n.World)
            Next
            GroupTerminalsIn(s.Roots, Nothing, Frame3.Identity)
        End Sub

        Private Shared Sub GroupTerminalsIn(list As List(Of Part3D),
                                            parent As Part3D,
                                            world As Frame3)
            ' Bins are keyed by the own tag ignoring case, and OwnTag strips the dash, so '-X1'
            ' and 'x1' share one strip node. Untagged members share a bin named by the kind text.
            ' The list is copied first because nodes are inserted into it and members removed from
            ' it.
            Dim bins As New Dictionary(Of String, Part3D)(StringComparer.OrdinalIgnoreCase)
            For Each c In list.ToList
                If c.Kind = TerminalStripKind Then Continue For
                If TerminalDesignation(c.Record) Is Nothing AndAlso
                    Not IsStripPlacement(c.Record) Then Continue For
                Dim tag = If(OwnTag(c.Record), "")
                Dim s As Part3D = Nothing
                If Not bins.TryGetValue(tag, s) Then
                    ' Each strip node is inserted at its first member's index and takes the
                    ' parent's World, so it sits where its first terminal was until sorting.
                    s = New Part3D With {.Kind = TerminalStripKind, .Parent = parent, .World = world, .Name = If(tag.Length = 0, KindName(TerminalStripKind), tag)}
                    bins(tag) = s
                    list.Insert(list.IndexOf(c), s)
                End If
                list.Remove(c)
                c.Parent = s
                s.Children.Add(c)
            Next
        End Sub

        ''' <summary>
        ''' Adds the routed wires of every layout space: below the
        ''' enclosure both ends lie in, the cores of one cable under
        ''' a cable node with its sheath.
        ''' </summary>
        Private Shared Sub AddWires(project As EplanProject,
                                    spaces As List(Of LayoutSpace),
                                    parts As Dictionary(Of Long, Part3D))
            ' Without a connection table, no wires are added to any space.
            Dim conns = project.Main.Records("Connection")
            If conns Is Nothing Then Return

            ' the layout space of each part
            Dim spaceOf As New Dictionary(Of Part3D, LayoutSpace)
            ' spaceOf covers every part in each space's flattened list, so a wire end has to
            ' resolve to a part that lies in some tree.
            For Each space As LayoutSpace In spaces
                For Each c In space.Parts
                    spaceOf(c) = space
                Next
            Next

            ' every function by its reference
            Dim functions As New Dictionary(Of Long, EdbRecord)
            For Each f In project.Main.Records("Function")
                functions(f.Ref.Key) = f
            Next

            ' by the names of both ends: the cable a core belongs to,
            ' else the part number booked on the cable or connection
            Dim reelOf As New Dictionary(Of String, EdbRecord)(StringComparer.Ordinal)
            Dim partNumberOf As New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' Type-18 connections are read first and keyed by their two end names joined with '|'.
            ' A connection whose 60211 reference is a type-59 function leads through that
            ' function's 61031 reference to the cable record stored in reelOf.
            For Each bk In conns

                If bk.TypeId <> 18 Then Continue For

                Dim key = bk.GetString(64003) & "|" & bk.GetString(64004)
                Dim cbk = bk.GetRef(60211)
                Dim cb As EdbRecord = Nothing
                If cbk.HasValue AndAlso
                    cbk.Value.TypeId = 59 Then functions.TryGetValue(cbk.Value.Key, cb)
                Dim l As EdbRecord = Nothing
                If cb IsNot Nothing Then
                    Dim il = cb.GetRef(61031)
                    If il.HasValue Then
                        If functions.TryGetValue(il.Value.Key, l) Then reelOf(key) = l
                    End If
                End If

                ' A part number is kept only when no cable record was found. The function's 20100
                ' text takes precedence over the connection's own.
                If l Is Nothing Then
                    Dim a = If(cb Is Nothing, Nothing,
                        cb.GetUserAny(20100))
                    If String.IsNullOrEmpty(a) Then a = bk.GetUserAny(20100)

                    If Not String.IsNullOrEmpty(a) Then _
                        partNumberOf(key) = a
                End If
            Next

            ' the wires of every layout space
            Dim outerDiameterOf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim wiresBySpace As New Dictionary(Of LayoutSpace, List(Of Part3D))
            Dim wireOf As New Dictionary(Of Part3D, EdbRecord)
            ' Each routed wire with at least two points becomes a part. Its space is that of the
            ' first end that resolves to a placed part, with 60203 checked before 60206. A wire
            ' with no such end is dropped.
            For Each c In conns
                If c.TypeId <> WireKind Then Continue For
                Dim w = ReadWire(c, parts)
                If w Is Nothing OrElse w.Points.Count < 2 Then Continue For

                ' the wire takes the space of the parts it runs to
                Dim space As LayoutSpace = Nothing
                For Each pid In {60203, 60206}
                    Dim r = c.GetRef(pid)
                    Dim rp As Part3D = Nothing
                    If r.HasValue AndAlso
                        parts.TryGetValue(r.Value.Key, rp) AndAlso
                        spaceOf.TryGetValue(rp, space) Then
                        Exit For
                    End If
                Next
                If space Is Nothing Then Continue For

                Dim colours = WireColours(w.ColourCode)
                w.Colours = colours
                ' The radius first comes from the cross-section: '1.5' gives a diameter of 3.18
                ' and so a radius of 1.59. Hair marks wires that have no cross-section.
                w.Radius = WireDiameter(w.CrossSection) / 2
                w.Hair = String.IsNullOrWhiteSpace(w.CrossSection)

                ' a wire with a part number takes the outside diameter
                ' of its article
                Dim partNo As String = Nothing
                ' Part numbers and cables are matched by end names in both directions, so a
                ' connection stored as 'A|B' also serves a wire running from B to A.
                If partNumberOf.TryGetValue(w.FromName & "|" & w.ToName, partNo) OrElse
                    partNumberOf.TryGetValue(w.ToName & "|" & w.FromName, partNo) Then

                    w.PartNumber = partNo
                    Dim od As String = Nothing
                    ' Article lookups are cached by part number, and misses are cached as Nothing,
                    ' so each number is looked up once per call.
                    If Not outerDiameterOf.TryGetValue(partNo, od) Then
                        Dim odv = project.ArticleWithTemplates(partNo, Nothing)?.GetUser(22065, 0)
                        od = If(String.IsNullOrWhiteSpace(odv),
                            Nothing, odv.Trim)
                        outerDiameterOf(partNo) = od
                    End If
                    w.OuterDiameter = od
                    ' A readable outside diameter replaces the cross-section radius and clears
                    ' Hair. '12,5 mm' gives radius 6.25, and values above SheathStart are capped,
                    ' so 80 gives radius 25.
                    Dim n = LeadingNumber(od)
                    If n > 0 Then
                        w.Radius = Math.Min(SheathStart, n) / 2
                        w.Hair = False
                    End If
                End If

                ' a wire without cross-section is drawn thin, and in the
                ' hair colour when it has no colour code
                If w.Hair Then
                    ' Hair wires get radius 0.25. Only those whose code names no known colour turn
                    ' HairWireColour; a hair wire coded 'RD' stays red.
                    w.Radius = HairWireRadius
                    If Not HasWireColour(w.ColourCode) Then
                        colours = {HairWireColour}
                    End If
                    w.Colours = colours
                End If

                ' TubeMesh returns Nothing when the centre line collapses to a single point, and
                ' such a wire is skipped.
                Dim m = TubeMesh(w.Points, w.Radius, colours)
                If m Is Nothing Then Continue For

                ' The wire part has no Parent yet; AddWiresNode sets it later. DefaultColour is
                ' the first of the code's colours, the base colour of the tube.
                Dim bh = New Part3D With {.Record = c, .Kind = WireKind,
                    .Mesh = m, .Wire = w, .Name = WireName(w),
                    .DefaultColour = colours(0)}

                Dim wl As List(Of Part3D) = Nothing
                If Not wiresBySpace.TryGetValue(space, wl) Then
                    wl = New List(Of Part3D)
                    wiresBySpace(space) = wl
                End If
                wl.Add(bh)

                ' wireOf records the cable found for a wire. Wires without one are shown as single
                ' wires.
                Dim cable As EdbRecord = Nothing
                If reelOf.TryGetValue(w.FromName & "|" & w.ToName, cable) _
                     OrElse reelOf.TryGetValue(w.ToName & "|" & w.FromName, cable) Then
                    wireOf(bh) = cable
                End If
            Next

            Dim sheaths = 0
            For Each space As KeyValuePair(Of LayoutSpace, List(Of Part3D)) In wiresBySpace
                ' the enclosure each wire lies in
                Dim encOf As New Dictionary(Of Part3D, Part3D)
                ' WireEnclosure is worked out per wire first; the cores of each cable are then
                ' forced to agree below.
                For Each wb In space.Value
                    encOf(wb) = WireEnclosure(wb.Wire)
                Next

                ' the wires by their cable
                Dim byCable As New Dictionary(Of EdbRecord,
                    List(Of Part3D))
                For Each wb In space.Value
                    Dim cb As EdbRecord = Nothing
                    If Not wireOf.TryGetValue(wb, cb) Then Continue For
                    Dim lst As List(Of Part3D) = Nothing
                    If Not byCable.TryGetValue(cb, lst) Then
                        lst = New List(Of Part3D)
                        byCable(cb) = lst
                    End If
                    lst.Add(wb)
                Next

                ' the cores of one cable stay together: when they lie in
                ' different enclosures they all go to the space itself
                For Each cable In byCable.Values
                    ' If any core of a cable lies somewhere other than its first core, all its
                    ' cores move to the space root (Nothing), so a cable is never split across
                    ' enclosures.
                    Dim groupEnc = encOf(cable(0))
                    If cable.Any(Function(x) encOf(x) IsNot groupEnc) Then
                        For Each wb In cable
                            encOf(wb) = Nothing
                        Next
                    End If
                Next

                ' One wires node is added per distinct enclosure, with Nothing meaning the space
                ' root. The sheath counts returned are summed for the log line.
                Dim distinct = space.Value.Select(
                    Function(x) encOf(x)).Distinct.ToList
                For Each enc In distinct
                    sheaths += AddWiresNode(project, space.Key, enc,
                        space.Value.Where(
                            Function(x) encOf(x) Is enc).ToList, wireOf)
                Next

                ' Duct fill is computed per space only after the cable nodes exist, because it
                ' reads each wire's Parent to find its cable.
                ComputeDuctFill(project, space.Key, space.Value)
            Next
            AppLog.Write("3D: {0} routed wires, {1} of them cable cores, {2} cable sheaths",
                         wiresBySpace.Values.Sum(Function(lst) lst.Count), wireOf.Count, sheaths)
        End Sub

        Private Shared Function EnclosureOfSelf(p As Part3D) As Part3D
            If p Is Nothing Then Return Nothing
            If p.Kind = 179 Then Return p
            Return EnclosureOf(p)
        End Function

        ' the enclosure both ends of the wire lie in; nothing where
        ' they lie in different ones
        Private Shared Function WireEnclosure(w As WireInfo) As Part3D
            ' An end that resolves to no part is ignored and the other end decides. An end on a
            ' part outside every enclosure, or ends in two different enclosures, give Nothing,
            ' which places the wire at the space root.
            If w Is Nothing Then Return Nothing
            Dim a = EnclosureOfSelf(w.StartPart),
                b = EnclosureOfSelf(w.EndPart)
            If a Is Nothing Then _
                Return If(w.StartPart Is Nothing, b, Nothing)
            If b Is Nothing Then _
                Return If(w.EndPart Is Nothing, a, Nothing)
            Return If(a Is b, a, Nothing)
        End Function

        ' adds a node with the wires below the holder, or to the space;
        ' returns the number of cable sheaths added
        Private Shared Function AddWiresNode(project As EplanProject,
                                             space As LayoutSpace,
                                             holder As Part3D,
                                             wires As List(Of Part3D),
                                             cableOf As Dictionary(Of Part3D,
                                                                  EdbRecord)) As Integer

            ' The node's name counts the wires passed in; RoutedPartName recounts them on
            ' renaming.
            Dim result As Integer = 0

            Dim node = New Part3D With {
                .Kind = WiresGroupKind,
                .Name = Lang.GetText("Layout.Wires", "Routed wires ({0})", wires.Count)}

            ' Wires are sorted by name first, so cable nodes are created in the order of their
            ' first core's name, and each cable's cores keep that order.
            wires.Sort(Function(a, b) _
                EplanProject.NaturalCompare(a.Name, b.Name))

            Dim across = New Dictionary(Of EdbRecord, Part3D)

            ' the cores of a cable go below its cable node
            For Each wb In wires
                Dim cb As EdbRecord = Nothing, cn As Part3D = node
                ' For a wire without a cable, cn stays the wires node. The first core of a cable
                ' creates its cable node below the wires node, and later cores find that node
                ' again through across.
                If cableOf.TryGetValue(wb, cb) AndAlso
                    Not across.TryGetValue(cb, cn) Then
                    cn = New Part3D With {.Record = cb,
                        .Kind = CableKind,
                        .Name = CableName(project, cb),
                        .Parent = node}
                    node.Children.Add(cn)
                    across(cb) = cn
                End If
                wb.Parent = cn
                cn.Children.Add(wb)
            Next

            ' A sheath, when CableSheath finds one, goes first among its cable's children. The
            ' wires node's children, cable nodes and single wires together, are then sorted by
            ' name.
            For Each cn In across.Values
                Dim sh = CableSheath(project, cn)
                If sh Is Nothing Then Continue For
                sh.Parent = cn
                cn.Children.Insert(0, sh)
                result += 1
            Next

            node.Children.Sort(Function(a, b) _
                EplanProject.NaturalCompare(a.Name, b.Name))

            ' Without a holder the node becomes a root; with one it takes the holder's World. The
            ' new nodes are appended at the end of Parts, outside the tree order that Rename later
            ' restores.
            If holder Is Nothing Then
                space.Roots.Add(node)
            Else
                node.Parent = holder
                node.World = holder.World
                holder.Children.Add(node)
            End If
            space.Parts.AddRange(node.SelfAndDescendants)
            Return result
        End Function

        ''' <summary>
        ''' The fill of every wire duct: the cross-section the wires
        ''' and cables take at its fullest routing point against the
        ''' duct's own cross-section.
        ''' </summary>
        Private Shared Sub ComputeDuctFill(project As EplanProject,
                                         space As LayoutSpace,
                                         wires As List(Of Part3D))

            ' byBox maps each routing part a wire passes through to the set of wires at that part.
            ' cableArea holds one sheath area per cable node, zero when the cable's diameter is
            ' unknown.
            Dim byBox As New Dictionary(Of Part3D, HashSet(Of Part3D))
            Dim cableArea As New Dictionary(Of Part3D, Double)
            For Each w In wires
                Dim wi = w.Wire
                If wi Is Nothing Then Continue For
                ' the area of a cable by its outside diameter
                Dim cable = w.Parent
                If cable IsNot Nothing AndAlso
                    cable.Kind = CableKind AndAlso
                    cable.Record IsNot Nothing AndAlso
                    Not cableArea.ContainsKey(cable) Then
                    Dim dia = CableDiameter(project, cable.Record)
                    ' The area comes from the outside diameter: 10 mm gives π·10²/4 ≈ 78.5 mm².
                    cableArea(cable) =
                        If(dia > 0,
                           Math.PI * dia * dia / 4,
                           0)
                End If
                For Each pp In wi.PointParts
                    If pp Is Nothing Then Continue For
                    Dim ws As HashSet(Of Part3D) = Nothing
                    If Not byBox.TryGetValue(pp, ws) Then
                        ws = New HashSet(Of Part3D)
                        byBox(pp) = ws
                    End If
                    ws.Add(w)
                Next
            Next

            ' Each wire duct (kind 173) with a known cross-section is checked at itself and at its
            ' routing-path descendants (kind 185). The fullest of these points sets WireArea and
            ' WiresAtFullest.
            For Each pp In space.Parts
                If pp.Kind <> 173 Then Continue For
                Dim area = DuctArea(pp)
                If area <= 0 Then Continue For

                Dim fill As New DuctFillInfo With
                {
                    .DuctArea = area
                }
                Dim carrying As New HashSet(Of Part3D)
                For Each m In pp.SelfAndDescendants()
                    ' the duct itself and the routing paths in it
                    If m.Kind <> 185 AndAlso m IsNot pp Then Continue For
                    Dim ws As HashSet(Of Part3D) = Nothing
                    If Not byBox.TryGetValue(m, ws) Then Continue For
                    Dim used As Double = 0
                    Dim seen = New HashSet(Of Part3D)
                    ' A cable with a known area counts once per point, however many of its cores
                    ' pass there. Other wires count their own circle, so two wires of radius 1.5
                    ' add 2·π·2.25 ≈ 14.1. A cable of zero area falls back to counting its cores
                    ' one by one.
                    For Each w In ws
                        Dim a As Double = 0
                        If w.Parent IsNot Nothing AndAlso
                            cableArea.TryGetValue(w.Parent, a) AndAlso a > 0 Then
                            ' a sheathed cable counts once
                            If seen.Add(w.Parent) Then used += a
                        Else
                            ' a single wire by its own radius
                            used += Math.PI * w.Wire.Radius * w.Wire.Radius
                        End If
                    Next
                    If used > fill.WireArea Then
                        fill.WireArea = used
                        fill.WiresAtFullest = ws.Count
                    End If
                    ' Wires counts the distinct wires seen at any point of the duct, while
                    ' WiresAtFullest counts only those at the fullest point.
                    carrying.UnionWith(ws)
                Next
                fill.Wires = carrying.Count
                pp.Fill = fill
            Next
        End Sub

        ' the cross-section of a duct: from its width and height, else
        ' from the two smaller sides of its shape's bounds
        Private Shared Function DuctArea(duct As Part3D) As Double
            ' Width and height come from user texts with a comma or point decimal, so '60' and
            ' '80' give 4800. If either is missing or not positive, the product of the two
            ' smallest extents of the mesh bounds is used. A duct without geometry gives 0, which
            ' ComputeDuctFill skips.
            Dim r = duct.Record
            Dim w As Double = 0, h As Double = 0
            If r IsNot Nothing Then
                Double.TryParse(If(r.GetUser(22013, 0), "").Replace(","c, "."c),
                                Globalization.NumberStyles.Float,
                                Globalization.CultureInfo.InvariantCulture, w)
                Double.TryParse(If(r.GetUser(22014, 0), "").Replace(","c, "."c),
                                Globalization.NumberStyles.Float,
                                Globalization.CultureInfo.InvariantCulture, h)
            End If
            If w > 0 AndAlso h > 0 Then Return w * h

            If Not duct.HasGeometry Then Return 0
            Dim ext = duct.Mesh.BoundsMax - duct.Mesh.BoundsMin
            Dim e() As Double = {ext.X, ext.Y, ext.Z}.OrderBy(Function(x) x).ToArray
            Return e(0) * e(1)
        End Function

        ''' <summary>
        ''' Produces the tag with its structure, or the word 'Cable', followed in brackets by the
        ''' part number and the outside diameter when they are known, for example 'W1  (part, Ø 12
        ''' mm)'.
        ''' </summary>
        Private Shared Function CableName(project As EplanProject,
                                          cable As EdbRecord) As String
            Dim tag = EplanProject.TagWithStructure(cable)
            If String.IsNullOrEmpty(tag) Then tag = Lang.GetText("Layout.Cable", "Cable")

            Dim detail As New List(Of String)
            Dim part = cable.GetUser(20100, 1)
            If Not String.IsNullOrEmpty(part) Then detail.Add(part)
            Dim outer = OuterDiameterText(project, cable)
            If outer IsNot Nothing Then detail.Add("Ø " & outer)
            Return If(detail.Count = 0, tag,
                      tag & "  (" & String.Join(", ", detail) & ")")
        End Function

        ''' <summary>
        ''' The cable's outside diameter from its article, text as given.
        ''' </summary>
        Private Shared Function OuterDiameterText(project As EplanProject,
                                                  cable As EdbRecord) As String
            ' Both the part number and the article must exist. The 22065 text is returned trimmed
            ' but not parsed, so any unit stays as stored.
            Dim part = cable.GetUser(20100, 1)
            If String.IsNullOrEmpty(part) Then Return Nothing
            Dim art = project.ArticleWithTemplates(part, Nothing)
            Dim od = If(art Is Nothing, Nothing, art.GetUser(22065, 0))
            Return If(String.IsNullOrWhiteSpace(od), Nothing, od.Trim)
        End Function

        ''' <summary>
        ''' The sheath of a cable: a tube with its outside diameter
        ''' along the part of the first core's run that all cores of
        ''' the cable share, starting a little away from the device.
        ''' </summary>
        Private Shared Function CableSheath(project As EplanProject,
                                            cableNode As Part3D) As Part3D

            ' No sheath is made without a parseable positive outside diameter or without a core of
            ' at least two points.
            Dim od = OuterDiameterText(project, cableNode.Record)
            If od Is Nothing Then Return Nothing
            Dim outer = CableDiameter(project, cableNode.Record)
            If outer <= 0 Then Return Nothing

            Dim runs = cableNode.Children.Where(Function(x) x.Wire IsNot Nothing AndAlso Not x.Wire.Points.Count < 2).ToList
            If runs.Count = 0 Then Return Nothing

            ' the stretch of the first run along which every other run
            ' stays within half the diameter
            Dim pts = runs(0).Wire.Points
            ' The first core is sampled at steps of at most 2 units, and segment starts after the
            ' first are not repeated. A sample is accepted when every other core passes within off
            ' = max(1, diameter/2) of it, so a 12 mm cable accepts samples within 6 of all its
            ' cores.
            Dim off As Double = Math.Max(1, outer / 2)
            Dim first As Double = -1, last As Double = -1
            Dim len As Double = 0
            For sg = 0 To pts.Count - 2
                Dim a = pts(sg), b = pts(sg + 1)
                Dim n As Double = (b - a).Length
                Dim cuts As Integer = Math.Max(1, CInt(Math.Ceiling(n / 2)))
                For i = If(sg = 0, 0, 1) To cuts
                    Dim q = a + (b - a) * (CDbl(i) / cuts)
                    Dim arc = len + n * i / cuts
                    Dim ok = True
                    For j = 1 To runs.Count - 1
                        If DistanceToPolyline(q, runs(j).Wire.Points) > off Then
                            ok = False : Exit For
                        End If
                    Next
                    If ok Then
                        ' first is the first accepted sample at an arc length of 50 or more, and
                        ' last is the last accepted sample. Rejected samples in between do not
                        ' break the span.
                        If first < 0 AndAlso arc >= SheathStart Then first = arc
                        last = arc
                    End If
                Next
                len += n
            Next
            ' A span shorter than 10, or no accepted sample past 50, gives no sheath. A single
            ' shared run of length 55 accepts its first sample past 50 at about 51.1 and its last
            ' at 55, less than 10 apart, so no sheath is made.
            If first < 0 OrElse last - first < 10 Then Return Nothing

            ' The arc lengths are turned into segment parameters so that SubPolylineAt can cut the
            ' first core's points. The tube uses the outer radius and the sheath colour.
            Dim info = New SheathInfo With {
                .Core = runs(0),
                .FromAt = ArcToParam(pts, first),
                .ToAt = ArcToParam(pts, last),
                .Radius = outer / 2,
                .Colour = SheathColour}
            Dim span = SubPolylineAt(pts, info.FromAt, info.ToAt)
            If span.Count < 2 Then Return Nothing
            Dim mesh = TubeMesh(span, info.Radius, {SheathColour})
            If mesh Is Nothing Then Return Nothing

            Dim part = New Part3D With {.Record = cableNode.Record,
                .Kind = SheathKind, .Mesh = mesh,
                .DefaultColour = SheathColour, .Sheath = info,
                .Name = Lang.GetText("Layout.CableSheath", "Cable sheath, Ø {0}", od)}
            Return part
        End Function

        ' the article's outside diameter of a cable, zero if not known
        Private Shared Function CableDiameter(project As EplanProject,
                                              cable As EdbRecord) As Double
            Return LeadingNumber(OuterDiameterText(project, cable))
        End Function

        ' the number a text starts with
        Private Shared Function LeadingNumber(text As String) As Double
            ' Reads digits at the start of the text, with an optional comma or point decimal and
            ' leading blanks allowed. '12,5 mm' gives 12.5, 'Ø 12' gives 0 because of the leading
            ' sign, and 0 stands for no positive number.
            If String.IsNullOrEmpty(text) Then Return 0
            Dim m = System.Text.RegularExpressions.Regex.Match(
                text, "^\s*(\d+(?:[.,]\d+)?)")
            Dim v As Double
            If m.Success AndAlso Double.TryParse(m.Groups(1).Value.Replace(","c, "."c),
                Globalization.NumberStyles.Float,
                Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 _
                Then Return v
            Return 0
        End Function

        ' how far a point lies from the polyline
        Private Shared Function DistanceToPolyline(q As Vec3,
                                                   pts As List(Of Vec3)) As Double
            ' Each segment projects q onto itself with t clamped to 0–1; a segment of near-zero
            ' length uses its start point. A polyline with fewer than two points gives
            ' Double.MaxValue.
            Dim best As Double = Double.MaxValue
            For s = 0 To pts.Count - 2
                Dim a = pts(s), d = pts(s + 1) - pts(s)
                Dim dot = d.Dot(d)
                Dim t = If(dot < 0.000000000001, 0,
                    Math.Max(0.0, Math.Min(1.0, (q - a).Dot(d) / dot)))
                Dim dist = (a + d * t - q).Length
                If dist < best Then best = dist
            Next
            Return best
        End Function

        ' an arc length as a parameter on the polyline: segment index
        ' plus the fraction along it
        Private Shared Function ArcToParam(pts As List(Of Vec3),
                                           arc As Double) As Double
            ' Example: points (0,0,0), (100,0,0), (100,50,0) and arc 120. The first segment ends
            ' at 100 and the second reaches 150, so the result is 1 + 20/50 = 1.4. An arc past the
            ' end gives the last index.
            Dim at As Double = 0
            For s = 0 To pts.Count - 2
                Dim n = (pts(s + 1) - pts(s)).Length
                If at + n >= arc Then _
                    Return s + If(n < 0.000001, 0,
                        Math.Max(0.0, (arc - at) / n))
                at += n
            Next
            Return Math.Max(0, pts.Count - 1)
        End Function

        ''' <summary>
        ''' The points of a polyline between two parameters.
        ''' </summary>
        Friend Shared Function SubPolylineAt(pts As List(Of Vec3),
                                             fromAt As Double,
                                             toAt As Double) _
                                             As List(Of Vec3)
            ' The parameters are clamped to 0..last, and toAt to at least fromAt. The ends are
            ' interpolated and the whole vertices strictly between them are kept, so 0.5 to 1.4
            ' gives PointAt(0.5), pts(1), PointAt(1.4).
            Dim result As New List(Of Vec3)
            If pts Is Nothing OrElse pts.Count < 2 Then Return result
            Dim last = pts.Count - 1
            fromAt = Math.Max(0.0, Math.Min(CDbl(last), fromAt))
            toAt = Math.Max(fromAt, Math.Min(CDbl(last), toAt))

            AddDistinct(result, PointAt(pts, fromAt))
            For i = CInt(Math.Floor(fromAt)) + 1 To CInt(Math.Ceiling(toAt)) - 1
                AddDistinct(result, pts(i))
            Next
            AddDistinct(result, PointAt(pts, toAt))
            Return result
        End Function

        ' a point on a polyline by its parameter
        Private Shared Function PointAt(pts As List(Of Vec3),
                                        at As Double) As Vec3
            ' The segment index is clamped to the last segment, so a parameter equal to the last
            ' index gives the final point with f = 1.
            Dim i = Math.Max(0, Math.Min(pts.Count - 2, CInt(Math.Floor(at))))
            Dim f = Math.Max(0.0, Math.Min(1.0, at - i))
            Return pts(i) + (pts(i + 1) - pts(i)) * f
        End Function

        Private Shared Sub AddDistinct(list As List(Of Vec3), v As Vec3)
            ' Drops a point within 1e-6 of the previous one, so a whole-number parameter does not
            ' add the vertex it lands on twice.
            If list.Count > 0 AndAlso (list(list.Count - 1) - v).Length < 0.000001 _
                Then Return
            list.Add(v)
        End Sub

        Private Shared Function ReadWire(c As EdbRecord,
                                         parts As Dictionary(Of Long,
                                                              Part3D)) As WireInfo

            ' Names, colour code and cross-section are taken as stored. The length text accepts a
            ' comma decimal, and Length is left at 0 when the text does not parse.
            Dim w As New WireInfo With {
                .FromName = c.GetString(64003),
                .ToName = c.GetString(64004),
                .ColourCode = c.GetUser(31004, 0),
                .CrossSection = c.GetUser(31002, 0)
            }
            Dim len As Double
            Dim lt = c.GetUser(31000, 0)
            If Not String.IsNullOrEmpty(lt) AndAlso
                Double.TryParse(lt.Replace(","c, "."c),
                    Globalization.NumberStyles.Float,
                    Globalization.CultureInfo.InvariantCulture,
                    len) Then w.Length = len

            ' the points of the run, and the routing parts at them
            Dim vs As New List(Of EdbRef)
            Dim refs As New List(Of EdbRef?)
            ' Property 905 may hold two byte arrays with the same count prefix. An array of 4 +
            ' 24·cnt bytes holds the points as three doubles each. An array of 4 + 6·cnt bytes
            ' holds one reference per point: a 16-bit table index and a 32-bit id. Only the first
            ' array of each form is used; other lengths are ignored.
            For Each prop In c.Props
                If prop.Pid = 905 AndAlso TypeOf prop.Value Is Byte() Then
                    Dim b = DirectCast(prop.Value, Byte())
                    If b.Length >= 4 Then
                        Dim cnt = BitConverter.ToInt32(b, 0)
                        If cnt > 0 Then

                            If b.Length = 4 + 24 * cnt AndAlso
                                w.Points.Count = 0 Then
                                For i = 0 To cnt - 1
                                    Dim p = 4 + 24 * i
                                    w.Points.Add(New Vec3(
                                        BitConverter.ToDouble(b, p),
                                        BitConverter.ToDouble(b, p + 8),
                                        BitConverter.ToDouble(b, p + 16)))
                                Next

                            ElseIf b.Length = 4 + 6 * cnt AndAlso
                                vs.Count = 0 Then
                                For i = 0 To cnt - 1
                                    Dim p = 4 + 6 * i
                                    Dim ix = BitConverter.ToUInt16(b, p)
                                    ' Index 65535 marks a point without a routing part. It keeps a
                                    ' Nothing slot in refs, so refs stays aligned with Points, but
                                    ' it is left out of vs.
                                    If ix = 65535 Then
                                        refs.Add(Nothing)
                                    Else
                                        Dim vRef = New EdbRef(CInt(ix), BitConverter.ToInt32(b, p + 2))
                                        vs.Add(vRef)
                                        refs.Add(vRef)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next

            ' the part at each point
            For i = 0 To w.Points.Count - 1
                ' PointParts gets one entry per point: Nothing where the reference is missing,
                ' cannot be resolved or lies beyond the stored references.
                Dim p As Part3D = Nothing
                If i < refs.Count AndAlso refs(i).HasValue _
                     Then parts.TryGetValue(refs(i).Value.Key, p)
                w.PointParts.Add(p)
            Next

            ' 60203 is the start and 60206 the end. An end that cannot be resolved stays Nothing,
            ' which WireEnclosure treats as placing no constraint.
            For Each pid In {60203, 60206}
                Dim r = c.GetRef(pid)
                Dim t As Part3D = Nothing
                If r.HasValue Then parts.TryGetValue(r.Value.Key, t)
                If pid = 60203 Then
                    w.StartPart = t
                Else
                    w.EndPart = t
                End If
            Next

            ' the ducts the wire runs through
            For Each v In vs
                ' Each referenced part is followed up to its nearest wire duct (kind 173, the part
                ' itself included). Each duct is listed once, in the order it is first reached.
                Dim pt As Part3D = Nothing
                If parts.TryGetValue(v.Key, pt) Then
                    Dim d = pt
                    While d IsNot Nothing AndAlso d.Kind <> 173
                        d = d.Parent
                    End While
                    If d IsNot Nothing AndAlso
                        Not w.Ducts.Contains(d) Then w.Ducts.Add(d)
                End If
            Next
            Return w
        End Function

        ''' <summary>
        ''' The format is 'from → to  (colour, cross-section, length)'. Missing end names show '?',
        ''' and the brackets are left out when no detail is known, for example '-K1:13 → -X1:4  (BK,
        ''' 1.5 mm², 0.75 m)'.
        ''' </summary>
        Private Shared Function WireName(w As WireInfo) As String
            Dim d As New List(Of String)
            If Not String.IsNullOrEmpty(w.ColourCode) Then _
                d.Add(w.ColourCode)
            If Not String.IsNullOrEmpty(w.CrossSection) Then _
                d.Add(CrossSectionText(w.CrossSection))
            If w.Length > 0 Then _
                d.Add(LengthText(w.Length))

            Dim head = (If(w.FromName, "?") & " → " &
                        If(w.ToName, "?"))
            Return If(d.Count = 0, head,
                      head & "  (" & String.Join(", ", d) & ")")
        End Function

        ''' <summary>
        ''' A cross-section with the unit mm² when it is a plain number.
        ''' </summary>
        Public Shared Function CrossSectionText(cs As String) As String
            ' A number with a comma or point decimal keeps its own text and gains ' mm²', so '1,5'
            ' becomes '1,5 mm²'; anything else, such as '2.5 mm', is returned unchanged.
            If String.IsNullOrEmpty(cs) Then Return ""
            Dim v As Double
            If Double.TryParse(cs.Replace(","c, "."c),
                              Globalization.NumberStyles.Float,
                              Globalization.CultureInfo.InvariantCulture,
                              v) Then Return cs & " mm²"
            Return cs
        End Function

        ''' <summary>
        ''' A length in metres as text.
        ''' </summary>
        Public Shared Function LengthText(m As Double) As String
            ' Shows at most three decimals in the current culture, so 1.25 gives '1.25 m' under a
            ' point culture.
            Return m.ToString("0.###") & " m"
        End Function

        ''' <summary>
        ''' The drawn diameter of a wire by its cross-section: a value
        ''' in mm is taken as the diameter, an area gives a diameter
        ''' growing with its square root; 3 where nothing is known.
        ''' </summary>
        Private Shared Function WireDiameter(cs As String) As Double
            ' A text ending in 'mm' but not 'mm²' is a diameter clamped to 1–100, so '2,5mm' gives
            ' 2.5. A plain number is an area: the diameter is the smaller of 2.6·√A and 4.2 +
            ' 0.93·√A, clamped to 1.5–60, so 1.5 gives 3.18 and 16 gives 7.92. Any other text,
            ' including '1.5 mm²', gives 3.
            If String.IsNullOrWhiteSpace(cs) Then Return 3
            Dim t = cs.Trim().Replace(","c, "."c)

            ' a diameter
            Dim l As Double
            If t.EndsWith("mm", StringComparison.OrdinalIgnoreCase) AndAlso
                Not t.EndsWith("mm²", StringComparison.OrdinalIgnoreCase) AndAlso
                   Double.TryParse(t.Substring(0, t.Length - 2).Trim(),
                                   Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture,
                                   l) AndAlso l > 0 Then _
                Return Math.Max(1, Math.Min(100, l))
            If Not Double.TryParse(t,
                                   Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture,
                                   l) OrElse l <= 0 Then Return 3

            ' an area
            Dim sq = Math.Sqrt(l)
            Return Math.Max(1.5, Math.Min(60, Math.Min(2.6 * sq, 4.2 + 0.93 * sq)))
        End Function

        ''' <summary>
        ''' Returns False for blank codes and for codes in which no letters name a colour, since
        ''' WireColours then returns NoWireColour alone.
        ''' </summary>
        Private Shared Function HasWireColour(code As String) As Boolean
            If String.IsNullOrWhiteSpace(code) Then Return False
            Dim c = WireColours(code)
            Return c.Length <> 1 OrElse c(0) <> NoWireColour
        End Function

        ''' <summary>
        ''' The colours of a colour code: its letters read as two-letter
        ''' colour codes (and DBU, LBU); letters that name no colour are
        ''' skipped.
        ''' </summary>
        Public Shared Function WireColours(code As String) As Integer()
            ' Only letters count, upper-cased, so 'gn/ye' reads as 'GNYE' and gives green then
            ' yellow. DBU and LBU are tried at each position before the two-letter codes. An
            ' unknown pair advances by one letter, so 'XBK' skips X and finds BK. A lone trailing
            ' letter is ignored.
            Dim l As New List(Of Integer)
            Dim raw = If(code, "").ToUpperInvariant()
            Dim c = New String(raw.Where(Function(ch) Char.IsLetter(ch)).ToArray)
            Dim i As Integer = 0

            Do While i < c.Length

                Dim tri As String = If(i + 3 <= c.Length, c.Substring(i, 3), "")
                If tri = "DBU" OrElse tri = "LBU" Then
                    l.Add(If(tri = "DBU", -15456116, HairWireColour))
                    i += 3
                    Continue Do
                End If

                If i + 2 > c.Length Then Exit Do

                Dim cl As Integer = ColourOfCode(c.Substring(i, 2))

                If cl <> 0 Then l.Add(cl) : i += 2 Else i += 1
            Loop
            If l.Count = 0 Then _
                l.Add(NoWireColour)
            Return l.ToArray
        End Function

        Private Shared Function ColourOfCode(c As String) As Integer

            ' An unknown code returns 0, which WireColours reads as "not a colour". VT and VI
            ' share one violet, and GY is the sheath grey.
            Select Case c
                Case "BK" : Return &HFF2A2A2A
                Case "BN" : Return &HFF8C5020
                Case "RD" : Return &HFFDC2828
                Case "OG" : Return &HFFF58C1E
                Case "YE" : Return &HFFF5D71E
                Case "GN" : Return &HFF28A03C
                Case "BU" : Return &HFF285AD2
                Case "VT", "VI" : Return &HFF8C3CBE
                Case "GY" : Return SheathColour
                Case "WH" : Return &HFFF0F0F0
                Case "PK" : Return &HFFF596BE
                Case "GD" : Return &HFFD2AA32
                Case "TQ" : Return &HFF3CC8C8
                Case "SR" : Return &HFFC0C0C8
                Case Else : Return 0
            End Select
        End Function

        ' which of the colours of a multi-colour code a side wears
        Private Shared Function SideColour(colours() As Integer,
                                           s As Integer, sides As Integer) As Integer
            ' With 12 sides and StripeRepeats 3 the pattern unit is 4 sides. With two colours,
            ' sides 0–2 of each unit wear the base and side 3 the stripe, giving three stripes
            ' round the wire. With three colours, sides 0–1 are the base and sides 2 and 3 the two
            ' stripes. With more colours than sides/3, the unit widens to the colour count.
            If colours.Length = 1 Then Return colours(0)

            ' the first colour is the base, the others stripes on it,
            ' repeated round the wire
            Dim unit = Math.Max(colours.Length, sides \ StripeRepeats)
            Dim r = s Mod unit
            Dim occupied = unit - (colours.Length - 1)
            Return colours(If(r < occupied, 0,
                Math.Min(colours.Length - 1, 1 + r - occupied)))
        End Function

        ''' <summary>
        ''' A tube of twelve sides along a polyline, with rounded bends
        ''' and closed ends.
        ''' </summary>
        Friend Shared Function TubeMesh(pts As List(Of Vec3),
                                       radius As Double,
                                       colours() As Integer) As Mesh3D
            ' CentreLine receives the tube radius as its bend radius, so every bend of a wire is
            ' rounded by the wire's own radius.
            Dim ctr As New List(Of Vec3)
            Dim tgt As New List(Of Vec3)

            CentreLine(pts, radius, ctr, tgt)
            If ctr.Count < 2 Then Return Nothing

            Dim ring As New List(Of Vec3())
            Dim normal As New List(Of Vec3())

            ' a normal carried along the line, so the rings do not twist
            Dim t0 = tgt(0)
            ' The first ring normal is perpendicular to the first tangent, derived from world Z
            ' unless the tangent lies nearly along Z. Each later ring projects the previous normal
            ' off its own tangent, which keeps neighbouring rings aligned instead of twisting. A
            ' tangent parallel to the carried normal falls back to a fresh perpendicular.
            Dim normalAxis = t0.Cross(If(Math.Abs(t0.Z) < 0.9, New Vec3(0, 0, 1), New Vec3(1, 0, 0))).Normalized

            For i = 0 To ctr.Count - 1
                Dim t = tgt(i)
                Dim v = normalAxis - t * normalAxis.Dot(t)
                If v.Length < 0.000001 Then v = t.Cross(If(Math.Abs(t.Z) < 0.9, New Vec3(0, 0, 1), New Vec3(1, 0, 0)))
                normalAxis = v.Normalized
                Dim b = t.Cross(normalAxis).Normalized
                Dim ringPts = New Vec3(11) {}
                Dim ringNormals = New Vec3(11) {}

                ' Twelve ring points at 30° steps; each point's outward direction is kept as its
                ' vertex normal.
                For k = 0 To 11
                    Dim a = 2 * Math.PI * k / 12
                    ringNormals(k) = normalAxis * Math.Cos(a) + b * Math.Sin(a)
                    ringPts(k) = ctr(i) + ringNormals(k) * radius
                Next
                ring.Add(ringPts)
                normal.Add(ringNormals)
            Next

            Dim bld As New Builder

            ' Each pair of neighbouring rings is joined by two triangles per side. A step of zero
            ' length, such as the doubled point of a sharp corner, is skipped.
            For i = 0 To ctr.Count - 2
                If (ctr(i + 1) - ctr(i)).Length < 0.000001 Then Continue For
                Dim r0 = ring(i), r1 = ring(i + 1)
                Dim n0 = normal(i), n1 = normal(i + 1)
                For k = 0 To 11
                    ' The side colour depends only on k, so stripes run straight along the whole
                    ' tube.
                    Dim j = (k + 1) Mod 12, m = SideColour(colours, k, 12)

                    bld.Add(r0(k), r0(j), r1(j), n0(k), n0(j), n1(j), m)
                    bld.Add(r0(k), r1(j), r1(k), n0(k), n1(j), n1(k), m)
                Next
            Next

            ' the caps at both ends
            For Each cap In {0, ctr.Count - 1}
                ' Each cap fans out from the centre point to its end ring, with a flat normal
                ' pointing out of the tube: back along the first tangent at the start, forward
                ' along the last tangent at the end.
                Dim back = If(cap = 0, -tgt(0), tgt(cap)),
                    edge = ring(cap)
                For k = 0 To 11
                    bld.Add(ctr(cap), edge(k), edge((k + 1) Mod 12),
                        back, back, back, SideColour(colours, k, 12))
                Next
            Next

            Return bld.ToMesh()
        End Function

        ' the centre line and its tangents: duplicate and collinear
        ' points removed, every bend rounded with an arc of the given
        ' radius
        Private Shared Sub CentreLine(pts As List(Of Vec3),
                                     bend As Double,
                                     cl As List(Of Vec3),
                                     tg As List(Of Vec3))

            ' drop points lying on the one before
            Dim run As New List(Of Vec3)
            ' Points within 0.01 of the last kept point are dropped first. Interior points whose
            ' incoming and outgoing directions agree to a dot product above 0.99999 are then
            ' removed. If fewer than two points remain, no line is produced.
            For Each p In pts
                If run.Count <> 0 AndAlso
                    Not ((p - run(run.Count - 1)).Length > 0.01) Then _
                    Continue For
                run.Add(p)
            Next

            ' drop points on a straight line
            Dim e = 1
            Do While e < run.Count - 1
                Dim t = (run(e) - run(e - 1)).Normalized
                If t.Dot((run(e + 1) - run(e)).Normalized) > 0.99999 Then
                    run.RemoveAt(e)
                Else
                    e += 1
                End If
            Loop
            If run.Count < 2 Then Return

            cl.Add(run(0))
            tg.Add((run(1) - run(0)).Normalized)
            For i = 1 To run.Count - 2
                Dim a = run(i - 1), b = run(i), c = run(i + 1)
                Dim t1 = (b - a).Normalized,
                    t2 = (c - b).Normalized
                Dim cs = Math.Max(-1, Math.Min(1, t1.Dot(t2)))
                ' dt is the turn angle at the corner. A turn within 0.01 radians of π keeps the
                ' corner point twice, once with the incoming and once with the outgoing tangent.
                Dim dt = Math.Acos(cs)

                ' a bend turning almost back stays a sharp corner
                If dt > 3.1315926535897933 Then
                    cl.Add(b) : tg.Add(t1)
                    cl.Add(b) : tg.Add(t2)
                    Continue For
                End If

                ' where the arc starts before the corner, at most half
                ' of either segment
                Dim qx = Math.Tan(dt / 2)
                ' The arc is tangent to both segments. It starts lt = bend·tan(dt/2) before the
                ' corner, limited to half of the shorter neighbouring segment, and its radius
                ' becomes lt / tan(dt/2). Example: a 90° turn with bend 2 and segments of 10 gives
                ' tan 45° = 1, lt = 2 and radius 2.
                Dim al = bend * qx
                Dim lt = Math.Min(al, Math.Min((b - a).Length,
                                               (c - b).Length) * 0.5)
                Dim rr = lt / qx
                ' nr is the unit part of the outgoing direction that is square to the incoming
                ' one. The arc centre ct lies rr along nr from the arc's start.
                Dim nr = (t2 - t1 * cs).Normalized
                Dim ct = b - t1 * lt + nr * rr

                ' four segments per quarter circle, at least two
                Dim seg = Math.Max(2, CInt(Math.Ceiling(dt /
                    1.5707963267948966 * 4)))
                ' Each point turns by an, from 0 at the start tangent point to dt. A 90° turn
                ' gives seg = 4, so five points; a 30° turn gives the minimum of 2.
                For sg = 0 To seg
                    Dim an = dt * sg / seg
                    cl.Add(ct - nr * (rr * Math.Cos(an)) + t1 * (rr * Math.Sin(an)))
                    tg.Add((t1 * Math.Cos(an) + nr * Math.Sin(an)).Normalized)
                Next
            Next

            cl.Add(run(run.Count - 1))
            tg.Add((run(run.Count - 1) - run(run.Count - 2)).Normalized)
        End Sub

        ' the order of node kinds among siblings
        Private Shared Function GroupOrder(p As Part3D) As Integer

            ' Lower values come first among siblings: the sheath, then ordinary parts, then
            ' definition and curve groups, then wire groups.
            Select Case p.Kind
                Case DefinitionGroupKind : Return 1
                Case CurvesGroupKind : Return 1
                Case WiresGroupKind : Return 2
                Case SheathKind : Return -1
                Case Else : Return 0
            End Select
        End Function

        ' the order of siblings in the tree
        Private Shared Function CompareParts(a As Part3D, b As Part3D) As Integer

            ' on a terminal strip by their place along the strip
            If a.Parent IsNot Nothing AndAlso a.Parent Is b.Parent AndAlso
                a.Parent.Kind = TerminalStripKind Then
                ' On a strip, members are ordered along StripAxis whenever their positions differ
                ' by more than 0.01; closer ones fall through to the general order. After that
                ' come GroupOrder, natural name order and finally kind.
                Dim ax = StripAxis(a.Parent)
                Dim rp = RailPosition(a, ax), rq = RailPosition(b, ax)
                If Math.Abs(rp - rq) > 0.01 Then Return rp.CompareTo(rq)
            End If

            ' then by the order of node kinds
            Dim oa = GroupOrder(a), ob = GroupOrder(b)
            If oa <> ob Then Return oa.CompareTo(ob)

            ' then by name and kind
            Dim c = EplanProject.NaturalCompare(If(a.Name, ""),
                                                If(b.Name, ""))
            If c <> 0 Then Return c
            Return a.Kind.CompareTo(b.Kind)
        End Function

        ' the place of a part along an axis: its bounds' centre, else
        ' its origin
        Private Shared Function RailPosition(p As Part3D,
                                             axis As Vec3) As Double
            ' A part without bounds falls back to the origin of its World frame.
            Dim lo As Vec3 = Nothing, hi As Vec3 = Nothing
            If p.WorldBounds(lo, hi, False) Then Return ((lo + hi) * 0.5).Dot(axis)
            Return p.World.Origin.Dot(axis)
        End Function

        ' the direction a strip runs in: its X axis, turned round when
        ' the terminal designations run the other way
        Private Shared Function StripAxis(strip As Part3D) As Vec3
            ' A strip node takes its parent's World, or the identity at the root, so this is the
            ' parent's X axis. A zero axis falls back to world X.
            Dim res = strip.World.AxisX
            If res.Length < 0.000001 Then res = New Vec3(1, 0, 0)

            ' the terminals at both ends
            Dim lo As Part3D = Nothing, hi As Part3D = Nothing
            ' Only terminals count here, not strip-placed devices; the terminals at the lowest and
            ' highest positions are compared.
            Dim rlo = Double.MaxValue, rhi = Double.MinValue
            For Each c In strip.Children
                If c.Record Is Nothing OrElse IsStripPlacement(c.Record) _
                    OrElse TerminalDesignation(c.Record) Is Nothing Then _
                    Continue For
                Dim r = RailPosition(c, res)
                If r < rlo Then
                    rlo = r : lo = c
                End If
                If r > rhi Then
                    rhi = r : hi = c
                End If
            Next

            ' If the designation at the low end sorts after the one at the high end, for example
            ' '10' at low and '1' at high, the axis is reversed so the strip lists 1 through 10.
            If lo IsNot Nothing AndAlso hi IsNot Nothing AndAlso
                lo IsNot hi AndAlso
                EplanProject.NaturalCompare(TerminalDesignation(lo.Record),
                                           TerminalDesignation(hi.Record)) > 0 _
                Then Return (-res)
            Return res
        End Function

        ''' <summary>
        ''' PlaceOnMountingPoint calls this again after changing a Local frame, so the moved panel
        ''' and its whole subtree get new World frames.
        ''' </summary>
        Private Shared Sub Place(p As Part3D, parent As Frame3)
            p.World = p.Local.PlacedIn(parent)
            For Each c In p.Children
                Place(c, p.World)
            Next
        End Sub

        Private Shared Function IsMountingPanel(p As Part3D) As Boolean
            ' Matches device parts (kind 180) of definition 15100 with second key 3 only.
            Return p.Kind = 180 AndAlso p.Record IsNot Nothing AndAlso
                p.Record.GetInt(61381, 0) = 15100 AndAlso
                p.Record.GetInt(61382, 0) = 3
        End Function

        ''' <summary>
        ''' A mounting point a part defines: its name, description and
        ''' position.
        ''' </summary>
        Public Class MountingPoint
            Public Property Name As String
            Public Property Description As String
            Public Property Position As Vec3
        End Class

        ''' <summary>
        ''' The mounting points a part defines.
        ''' </summary>
        Public Shared Function MountingPoints(r As EdbRecord) As List(Of MountingPoint)
            ' The value at 64024 must start with the CableKind byte. The entry count is at offset
            ' 11 and entries start at 15. Each entry needs 123 bytes and a fixed four-byte header,
            ' and its size at +8 gives its end se = p + 12 + size. The loop stops at the first
            ' entry that breaks a rule and keeps the entries read so far.
            Dim result As New List(Of MountingPoint)
            Dim b = TryCast(If(r Is Nothing, Nothing, r.GetValue(64024)), Byte())
            If b Is Nothing OrElse b.Length < 15 OrElse
                b(0) <> CableKind Then Return result

            Dim cnt = BitConverter.ToInt32(b, 11), p As Integer = 15
            For n = 1 To cnt
                ' every entry starts with the same header
                If p + 123 > b.Length OrElse
                    b(p) <> CableKind OrElse
                    b(p + 1) <> 7 OrElse
                    b(p + 2) <> 25 OrElse
                    b(p + 3) <> 1 Then Exit For

                Dim sz = BitConverter.ToInt32(b, p + 8), se = p + 12 + sz
                If sz < 0 OrElse se > b.Length Then Exit For

                ' The position is three doubles at +20 in the part's own coordinates;
                ' PlaceOnMountingPoint moves it into world space with that part's World.
                Dim pos As New Vec3(BitConverter.ToDouble(b, p + 20),
                             BitConverter.ToDouble(b, p + 28),
                             BitConverter.ToDouble(b, p + 36))

                ' the name, then the description after its "@"
                Dim o = p + 116 + 3
                ' The name is a length-prefixed UTF-16 text at +119. The description follows after
                ' the name's text and six more bytes, and only its part after the first '@' is
                ' kept, without trailing ';' and blanks. An entry without a readable name is
                ' skipped, but its size still moves p on.
                Dim name As String = Utf16(b, o, se)
                Dim descr As String = ""
                If name IsNot Nothing Then
                    o += 4 + 2 * name.Length + 6

                    descr = If(Utf16(b, o, se), "")
                    Dim at = descr.IndexOf("@"c)
                    If at >= 0 Then _
                        descr = descr.Substring(at + 1)
                    descr = descr.TrimEnd(";"c).Trim
                End If
                If Not String.IsNullOrEmpty(name) Then
                    result.Add(New MountingPoint With {
                        .Name = name, .Description = descr, .Position = pos})
                End If

                p = se
            Next
            Return result
        End Function

        Private Shared Function Utf16(b() As Byte, q As Integer,
                                      last As Integer) As String

            ' The 32-bit prefix counts UTF-16 code units. The prefix and the text must both end at
            ' or before last, otherwise Nothing is returned; a count of 5 needs 14 bytes from q.
            Dim n As Integer
            If q < 0 OrElse q + 4 > last Then Return Nothing
            n = BitConverter.ToInt32(b, q)

            If n < 0 OrElse q + 4 + 2 * n > last Then Return Nothing
            Return System.Text.Encoding.Unicode.GetString(b, q + 4, 2 * n)
        End Function

        Private Shared Function IsForMountingPanels(
                                mp As MountingPoint) As Boolean
            ' Matches by substring in the lower-cased description, either the English words or the
            ' 'montageplat' stem.
            Dim d = mp.Description.ToLowerInvariant
            Return d.Contains("mounting plate") OrElse
                   d.Contains("montageplat")
        End Function

        ''' <summary>
        ''' Moves a mounting panel along its mounting surface's axis
        ''' onto the enclosure's mounting point for mounting plates,
        ''' unless routed wires end on it or it names its own point.
        ''' </summary>
        Private Shared Sub PlaceOnMountingPoint(p As Part3D,
                                                wiredEnds As HashSet(Of Long))
            ' A panel stays as stored when it lies outside every enclosure, when a wire ends on it
            ' or on any of its descendants, or when it has no mounting surface of role 10003.
            Dim encl = EnclosureOf(p)
            If encl Is Nothing Then Return

            ' routed wires ending on it fix its place
            If p.SelfAndDescendants().Any(
                Function(d) d.Record IsNot Nothing AndAlso
                wiredEnds.Contains(d.Record.Ref.Key)) Then
                AppLog.Write("3D: mounting panel {0} stays as stored " &
                    "(routed wires end on it)", p.Record.Id)
                Return
            End If

            Dim target = p.Children.FirstOrDefault(
                Function(c) c.Kind = 170 AndAlso
                    c.Record.GetInt(62486, 0) = 10003)
            If target Is Nothing Then Return

            ' the first mounting point for mounting plates in the
            ' enclosure; a point of the panel's own name keeps it in place
            Dim name = p.Record.GetUser(36099, 0)
            ' The panel's own parts are skipped. If any other part in the enclosure defines a
            ' point named like the panel's 36099 text, the panel stays put, so the whole enclosure
            ' is scanned even after a target is found. Otherwise the first mounting-plate point in
            ' enclosure order is used.
            Dim skip = New HashSet(Of Part3D)(p.SelfAndDescendants())
            Dim depth As Vec3? = Nothing,
                nm As String = Nothing
            For Each d In encl.SelfAndDescendants()
                If skip.Contains(d) Then Continue For
                For Each mp In MountingPoints(d.Record)
                    If Not String.IsNullOrEmpty(name) AndAlso
                       String.Equals(mp.Name, name,
                                     StringComparison.OrdinalIgnoreCase) Then _
                        Return
                    If depth Is Nothing AndAlso
                       IsForMountingPanels(mp) Then
                        depth = d.World.Apply(mp.Position)
                        nm = mp.Name
                    End If
                Next
            Next
            If depth Is Nothing Then Return

            ' the distance along the mounting surface's axis
            Dim axis = target.World.AxisZ.Normalized,
                d0 = (depth.Value - target.World.Origin).Dot(axis)
            ' Only the distance along the mounting surface's Z axis is applied, so the panel
            ' slides square to its surface. Distances under 0.05 are ignored; a point 25 in front
            ' of the surface moves the panel 25 along that axis.
            If Math.Abs(d0) < 0.05 Then Return

            Dim pw = If(p.Parent Is Nothing, Frame3.Identity,
                        p.Parent.World),
                l = p.Local
            ' The world offset is turned into the parent's axes before it is added to
            ' Local.Origin; Place then recomputes World for the panel and its subtree.
            l.Origin += pw.InverseDir(axis * d0)
            p.Local = l
            Place(p, pw)
            AppLog.Write("3D: mounting panel {0} put on " &
                         "mounting point {1} ({2:0.##} mm)",
                         p.Record.Id, nm, d0)
        End Sub

        Private Shared Function Vec(r As EdbPropertySet,
                                    pid As Integer) As Vec3?
            ' Requires a Double array of at least three values. Anything else gives Nothing, so
            ' ReadFrame falls back to a default.
            Dim d = TryCast(r.GetValue(pid), Double())
            If d Is Nothing OrElse d.Length < 3 Then Return Nothing
            Return New Vec3(d(0), d(1), d(2))
        End Function

        Private Shared Function ReadFrame(r As EdbRecord) As Frame3
            ' Missing values default to the identity. X is normalised, Y is made square to X and
            ' normalised, and Z = X × Y. Example: X (2,0,0) and Y (1,1,0) give X (1,0,0), Y
            ' (0,1,0) and Z (0,0,1). A Y lying along X is replaced by world Z, or by world Y when
            ' X is near Z.
            Dim o = If(Vec(r, 62482), New Vec3(0, 0, 0))
            Dim x = If(Vec(r, 62483), New Vec3(1, 0, 0)).Normalized
            Dim y = If(Vec(r, 62484), New Vec3(0, 1, 0))
            If x.Length < 0.5 Then x = New Vec3(1, 0, 0)

            ' Y made square to X; a fallback axis if it lies along X
            y = y - x * x.Dot(y)
            y = y.Normalized
            If y.Length < 0.5 Then
                y = If(Math.Abs(x.Z) < 0.9, New Vec3(0, 0, 1),
                                     New Vec3(0, 1, 0))
                y = y - x * x.Dot(y)
                y = y.Normalized
            End If

            Return New Frame3 With {.AxisX = x, .AxisY = y, .AxisZ = x.Cross(y), .Origin = o}
        End Function

        ''' <summary>
        ''' Reads a stored shape as a mesh or a box.
        ''' </summary>
        Public Shared Function ParseShape(b() As Byte, lineRadius As Double) As Mesh3D

            ' The first four bytes choose the format: one header leads to ParseMesh, another to
            ' ParseBox. Any other data, or fewer than 16 bytes, gives Nothing.
            If b Is Nothing OrElse b.Length < 16 Then Return Nothing

            If b(0) = CableKind AndAlso b(1) = 2 AndAlso
                b(2) = 12 AndAlso b(3) = 1 Then Return ParseMesh(b, lineRadius)

            If b(0) = CableKind AndAlso b(1) = 5 AndAlso
                b(2) = 13 AndAlso b(3) = 1 Then Return ParseBox(b)

            Return Nothing
        End Function

        ''' <summary>
        ''' The centre of the circle through the points, from three of
        ''' them; nothing if the points do not lie on one circle.
        ''' </summary>
        Friend Shared Function CircleCentre(pts As List(Of Vec3)) _
                            As Vec3?

            ' Fewer than six points are never taken as a circle. The radius must lie between 0.2
            ' and 5000. Every point must lie within slack = 2% of the radius + 0.05 of both the
            ' circle and its plane, so radius 10 allows 0.25.
            Dim cnt = pts.Count
            If cnt < 6 Then Return Nothing

            ' the circle through the first point and those at one and
            ' two thirds
            Dim p1 = pts(0), p2 = pts(cnt \ 3), p3 = pts(2 * cnt \ 3)
            Dim u = p2 - p1, v = p3 - p1, n = u.Cross(v)
            Dim d As Double = n.Dot(n)
            If d < 0.000000000001 Then Return Nothing
            ' This is the circumcentre of the triangle p1, p2, p3: c = p1 + ((n × u)|v|² + (v ×
            ' n)|u|²) / (2|n|²), where u and v are the edges from p1 and n is their cross product.
            Dim c = p1 + (n.Cross(u) * v.Dot(v) + v.Cross(n) * u.Dot(u)) * (1.0 / (2 * d))
            Dim rad = (p1 - c).Length

            If rad < 0.2 OrElse rad > 5000 Then Return Nothing

            ' every point on the circle and in its plane
            n = n * (1.0 / Math.Sqrt(d))
            Dim slack = rad * 0.02 + 0.05
            For Each p In pts
                If Math.Abs((p - c).Length - rad) > slack Then Return Nothing
                If Math.Abs((p - c).Dot(n)) > slack Then Return Nothing
            Next

            Return c
        End Function

        ''' <summary>
        ''' Throws instead of reading past the data. Load catches the exception for each shape, so a
        ''' truncated mesh only leaves its parts without geometry.
        ''' </summary>
        Private Shared Function U32(b() As Byte, p As Integer) As Integer
            If p < 0 OrElse p + 4 > b.Length Then _
                Throw New IndexOutOfRangeException(
                    "mesh data ends at " & p)
            Return BitConverter.ToInt32(b, p)
        End Function

        Private Shared Function V3(b() As Byte, p As Integer) As Vec3
            If p < 0 OrElse p + 24 > b.Length Then _
                Throw New IndexOutOfRangeException(
                    "mesh data ends at " & p)
            Return New Vec3(BitConverter.ToDouble(b, p),
                            BitConverter.ToDouble(b, p + 8),
                            BitConverter.ToDouble(b, p + 16))
        End Function

        ' a mesh: vertices, then faces, each with its colour, triangles
        ' and edge loops; without faces its vertices are drawn as bars
        Private Shared Function ParseMesh(
                                b() As Byte,
                                lineRadius As Double) As Mesh3D

            ' Data starts at 32, or at 51 when byte 24 holds the CableKind value. The first value
            ' is read only so that data too short for it throws; the vertex count follows it.
            Dim p = 32
            If b.Length > 51 AndAlso b(24) = CableKind Then p = 51

            U32(b, p)

            Dim cnt = U32(b, p + 4)
            p += 8

            ' The size checks are computed as Long, so a huge count still compares correctly
            ' against the data length.
            If cnt < 0 OrElse p + 24L * cnt > b.Length Then Return Nothing
            Dim verts(cnt - 1) As Vec3
            For i = 0 To cnt - 1
                verts(i) = V3(b, p + 24 * i)
            Next
            p += 24 * cnt

            ' A block of ne 24-byte entries follows the vertices and is skipped.
            Dim ne = U32(b, p)
            If ne < 0 OrElse p + 4 + 24L * ne > b.Length Then Return Nothing
            p += 4 + 24 * ne

            Dim faceCount = U32(b, p)
            p += 4

            Dim bld As New Builder

            ' Each face must start with the marker byte checked here; a face without it ends the
            ' face loop and keeps the faces already read. The face colour is read five bytes in,
            ' and a block of ln bytes follows the 13-byte face header.
            For f = 0 To faceCount - 1

                If p >= b.Length OrElse b(p) <> 84 Then Exit For
                Dim col = FaceColour(b, p + 5)
                Dim ln = U32(b, p + 9)
                p += 13 + ln

                ' Triangles are stored as 24-byte records holding three vertex indexes at 0, 8 and
                ' 16. They are followed by a count and the same number of 24-byte normal records,
                ' which are skipped because normals are recomputed below.
                Dim ni = U32(b, p)
                p += 4
                If ni < 0 OrElse p + 24L * ni > b.Length Then Exit For
                Dim idx(ni * 3 - 1) As Integer
                For i = 0 To ni - 1
                    idx(3 * i) = U32(b, p + 24 * i)
                    idx(3 * i + 1) = U32(b, p + 24 * i + 8)
                    idx(3 * i + 2) = U32(b, p + 24 * i + 16)
                Next
                p += 24 * ni

                ' the stored normals are skipped
                p += 4 + 24 * ni

                ' Each edge loop holds a count rl at +4 and rl 32-bit vertex indexes from +8.
                ' Consecutive distinct in-range indexes become edges, and the loop's vertices are
                ' tested as a circle.
                Dim ec = U32(b, p)
                p += 4
                For k = 0 To ec - 1
                    Dim rl = U32(b, p + 4)
                    If rl < 0 OrElse p + 8 + 4L * rl > b.Length Then Exit For

                    ' the edges of the loop
                    Dim arc As New List(Of Vec3)
                    For s = 0 To rl - 2
                        Dim ca = U32(b, p + 8 + 4 * s),
                            cb = U32(b, p + 12 + 4 * s)
                        If ca >= 0 AndAlso cb >= 0 AndAlso
                            ca < cnt AndAlso cb < cnt AndAlso ca <> cb Then _
                            bld.AddEdge(verts(ca), verts(cb))
                        If ca >= 0 AndAlso ca < cnt Then _
                            arc.Add(verts(ca))
                    Next

                    ' a circular loop marks its centre
                    Dim ctr = CircleCentre(arc)
                    If ctr.HasValue Then bld.AddCentre(ctr.Value)

                    p += 8 + 4 * rl
                Next

                ' smooth normals where neighbouring triangles meet at a
                ' small angle
                Dim vSum As New Dictionary(Of Integer, Vec3)
                ' Vertex normals add up the unnormalised triangle normals within this face only,
                ' so larger triangles weigh more and neighbouring faces never smooth into each
                ' other. A corner takes the smoothed normal only when it lies within about 45.6°
                ' of the flat normal (dot product above 0.7), so hard edges stay sharp.
                Dim nrm(ni - 1) As Vec3
                Dim valid(ni - 1) As Boolean
                For i = 0 To ni - 1
                    Dim ia = idx(3 * i), ib = idx(3 * i + 1),
                        ic = idx(3 * i + 2)
                    ' A triangle with any index out of range is left out entirely.
                    If ia < 0 OrElse ib < 0 OrElse ic < 0 OrElse
                        ia >= cnt OrElse ib >= cnt OrElse ic >= cnt _
                        Then Continue For
                    valid(i) = True
                    Dim n = (verts(ib) - verts(ia)).Cross(verts(ic) - verts(ia))
                    nrm(i) = n.Normalized
                    For Each k In {ia, ib, ic}
                        Dim s As Vec3 = Nothing
                        vSum.TryGetValue(k, s)
                        vSum(k) = s + n
                    Next
                Next
                For i = 0 To ni - 1
                    If Not valid(i) Then Continue For
                    Dim nr(2) As Vec3
                    For j = 0 To 2
                        Dim v = vSum(idx(3 * i + j)).Normalized
                        nr(j) = If(v.Dot(nrm(i)) > 0.7, v, nrm(i))
                    Next
                    bld.Add(verts(idx(3 * i)), verts(idx(3 * i + 1)),
                            verts(idx(3 * i + 2)), nr(0), nr(1), nr(2), col)
                Next
            Next

            ' without faces: a thin bar between successive vertices
            If bld.Col.Count = 0 AndAlso cnt >= 2 Then
                ' A shape with vertices but no triangles is drawn as square bars of lineRadius
                ' between successive vertices, with colour 0.
                For i = 1 To cnt - 1
                    AddBar(bld, verts(i - 1), verts(i), lineRadius, 0)
                Next
            End If

            Return bld.ToMesh()
        End Function

        ' a square bar between two points
        Private Shared Sub AddBar(bld As Builder, a As Vec3, b As Vec3,
                                  r As Double, colour As Integer)
            ' Two vectors square to the bar, each of length r, give four corners t1±t2 at distance
            ' r·√2 from the axis, so the bar is 2r wide; its four sides are added as quads. A bar
            ' shorter than 0.001 adds nothing.
            Dim d = b - a
            If d.Length < 0.001 Then Return
            d = d.Normalized

            Dim t1 As Vec3, t2 As Vec3
            Dim o = If(Math.Abs(d.Z) < 0.9,
                d.Cross(New Vec3(0, 0, 1)),
                d.Cross(New Vec3(1, 0, 0)))
            t1 = o.Normalized * r
            o = d.Cross(t1)
            t2 = o.Normalized * r

            Dim c() As Vec3 = {t1 + t2, t1 - t2, -t1 - t2, -t1 + t2}
            For i = 0 To 3
                Dim u = c(i), v = c((i + 1) Mod 4)
                bld.Quad(a + u, a + v, b + v, b + u, colour)
            Next
        End Sub

        ''' <summary>
        ''' Whether the shape data is a box.
        ''' </summary>
        Private Shared Function IsBoxData(data() As Byte) As Boolean
            ' Checks the same four-byte header that ParseShape uses to choose ParseBox.
            Return data IsNot Nothing AndAlso data.Length >= 4 AndAlso
                data(0) = CableKind AndAlso data(1) = 5 AndAlso
                data(2) = 13 AndAlso data(3) = 1
        End Function

        ''' <summary>
        ''' A box may refer to a picture: it is laid on the box's top
        ''' face.
        ''' </summary>
        Private Shared Sub AttachPicture(m As Mesh3D, box As EdbRecord,
                                         blockTable As EdbTable,
                                         blockIndex As Dictionary(Of Integer, Integer))
            ' The box record's own 60009 reference must point to a type-161 block present in the
            ' index. A picture that reads as Nothing or throws is logged, and the mesh stays
            ' without one.
            If box Is Nothing OrElse blockTable Is Nothing Then Return
            Dim pic = box.GetRef(60009)
            If Not pic.HasValue Then Return
            Dim at As Integer
            If pic.Value.IsNull OrElse pic.Value.TypeId <> 161 OrElse
                Not blockIndex.TryGetValue(pic.Value.Id, at) Then Return
            Try
                Dim tx = ReadPicture(TryCast(blockTable.ReadAt(at)?.GetValue(62491),
                                Byte()))
                If tx Is Nothing Then
                    AppLog.Write("3D: picture {0} of a box " &
                        "could not be read", pic.Value.Id)
                    Return
                End If
                ' the top face of the box
                Dim lo = m.BoundsMin, hi = m.BoundsMax
                ' The picture lies on the top face in mesh coordinates. Its corners run
                ' counter-clockwise from (lo.X, lo.Y) at height hi.Z, facing +Z.
                tx.Corners = New Vec3() {New Vec3(lo.X, lo.Y, hi.Z),
                    New Vec3(hi.X, lo.Y, hi.Z),
                    New Vec3(hi.X, hi.Y, hi.Z),
                    New Vec3(lo.X, hi.Y, hi.Z)}
                tx.Normal = New Vec3(0, 0, 1)
                m.Picture = tx
            Catch ex As Exception
                AppLog.Write("3D: picture {0}: {1}", pic.Value.Id, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Reads picture data: raw 32-bit pixels with their size in
        ''' front, or an embedded PNG or JPEG. Sizes that are not powers
        ''' of two are scaled.
        ''' </summary>
        Friend Shared Function ReadPicture(data() As Byte) As BoxPicture
            If data Is Nothing OrElse data.Length < 32 Then Return Nothing

            ' raw pixels: width, height, stride and length in front of
            ' the pixels that fill the rest
            Dim last = Math.Min(data.Length - 8, 1024)
            For o = 16 To last
                Dim n = BitConverter.ToInt32(data, o)
                If n <= 0 OrElse o + 4L + n <> data.Length Then Continue For
                Dim s = BitConverter.ToInt32(data, o - 4),
                    w = BitConverter.ToInt32(data, o - 8),
                    h = BitConverter.ToInt32(data, o - 12)
                If w <= 0 OrElse h <= 0 OrElse
                    w > 8192 OrElse h > 8192 OrElse
                    s <> w * 4 OrElse CLng(s) * h <> n Then Continue For

                Dim raw(n - 1) As Byte
                Buffer.BlockCopy(data, o + 4, raw, 0, n)
                ' Power-of-two sizes up to 1024 are used directly. Other sizes are wrapped in a
                ' Bitmap over a pinned copy of the pixels and rescaled by PictureFrom, and the pin
                ' is released afterwards.
                If IsPowerOfTwo(w) AndAlso IsPowerOfTwo(h) AndAlso
                    w <= 1024 AndAlso h <= 1024 Then _
                    Return New BoxPicture With {
                        .Pixels = raw, .Width = w, .Height = h}

                Dim handle = Runtime.InteropServices.GCHandle.Alloc(
                    raw, Runtime.InteropServices.GCHandleType.Pinned)
                Try
                    Using src As New Drawing.Bitmap(w, h, s,
                        Drawing.Imaging.PixelFormat.Format32bppArgb,
                        handle.AddrOfPinnedObject)
                        Return PictureFrom(src)
                    End Using
                Finally
                    handle.Free()
                End Try
            Next

            ' an embedded PNG or JPEG
            For p = 0 To Math.Min(data.Length - 4, 1024)
                ' Otherwise the first PNG signature or JPEG start marker within the first 1024
                ' bytes is decoded with System.Drawing, from that offset to the end of the data.
                Dim png = data(p) = 137 AndAlso
                    data(p + 1) = 80 AndAlso data(p + 2) = 78 AndAlso
                    data(p + 3) = 71
                Dim jpg = data(p) = 255 AndAlso
                    data(p + 1) = 216 AndAlso data(p + 2) = 255
                If Not (png OrElse jpg) Then Continue For
                Using ms As New System.IO.MemoryStream(
                    data, p, data.Length - p, False)
                    Using src As New Drawing.Bitmap(ms)
                        Return PictureFrom(src)
                    End Using
                End Using
            Next
            Return Nothing
        End Function

        Private Shared Function IsPowerOfTwo(n As Integer) As Boolean
            ' n And (n − 1) clears the lowest set bit, leaving zero only for single-bit values: 64
            ' passes and 96 does not.
            Return n > 0 AndAlso (n And (n - 1)) = 0
        End Function

        ' the picture scaled to the nearest power of two in each
        ' direction, at most 1024
        Private Shared Function PictureFrom(src As Drawing.Bitmap) As BoxPicture
            ' fit doubles p until it reaches n or 1024, then halves it when the lower power is
            ' nearer. 300 gives 256 (212 above against 44 below), 400 gives 512 (112 above against
            ' 144 below), and any size above 1024 gives 1024.
            Dim fit = Function(n As Integer) As Integer
                          Dim p = 1
                          Do While p < n AndAlso p < 1024
                              p *= 2
                          Loop
                          If p > 1 AndAlso p - n > n - p \ 2 Then p \= 2
                          Return Math.Max(1, p)
                      End Function
            Dim w = fit(src.Width), h = fit(src.Height)

            ' The source is drawn into a new ARGB bitmap of the fitted size. Each row is then
            ' copied from its stride offset into a tightly packed array of width·4 bytes per row.
            Using bmp As New Drawing.Bitmap(w, h,
                    Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using g = Drawing.Graphics.FromImage(bmp)
                    g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
                    g.Clear(Drawing.Color.Transparent)
                    g.DrawImage(src, New Drawing.Rectangle(0, 0, w, h))
                End Using
                Dim bd = bmp.LockBits(New Drawing.Rectangle(0, 0, w, h),
                    Drawing.Imaging.ImageLockMode.ReadOnly,
                    Drawing.Imaging.PixelFormat.Format32bppArgb)
                Try
                    Dim raw(w * h * 4 - 1) As Byte
                    For y = 0 To h - 1
                        Runtime.InteropServices.Marshal.Copy(
                            IntPtr.Add(bd.Scan0, y * bd.Stride),
                            raw, y * w * 4, w * 4)
                    Next
                    Return New BoxPicture With {
                        .Pixels = raw, .Width = w, .Height = h}
                Finally
                    bmp.UnlockBits(bd)
                End Try
            End Using
        End Function

        ' the first place the pattern stands at, from start on; -1 if none
        Private Shared Function FindBytes(b() As Byte, pattern() As Byte,
                                         start As Integer) As Integer
            ' A plain forward scan from start; it returns -1 when the pattern is not found or does
            ' not fit.
            For p = Math.Max(0, start) To b.Length - pattern.Length
                Dim same = True
                For k = 0 To pattern.Length - 1
                    If b(p + k) <> pattern(k) Then
                        same = False : Exit For
                    End If
                Next
                If same Then Return p
            Next
            Return -1
        End Function

        ' the marker in front of the points of a box
        Private Shared ReadOnly BoxMarker() As Byte =
            {17, 0, 8, 0, 0, 0, 0, 16}

        ' a box: the bounds of the points stored every 52 bytes
        Private Shared Function ParseBox(b() As Byte) As Mesh3D
            ' Points are read from offset 157, or from 133 bytes after BoxMarker when the marker
            ' occurs from byte 16 on. A point at +4 is then read every 52 bytes until fewer than
            ' 52 bytes remain. Points that are not finite or reach 100000 in any coordinate are
            ' ignored, and if no point is valid there is no mesh.
            Dim p = 157
            Dim tail = FindBytes(b, BoxMarker, 16)
            If tail >= 0 Then p = tail + 133

            Dim ok As Boolean = False
            Dim lo As New Vec3(Double.MaxValue, Double.MaxValue,
                               Double.MaxValue),
                hi As New Vec3(Double.MinValue, Double.MinValue,
                               Double.MinValue)
            Do While p + 52 <= b.Length
                Dim v = V3(b, p + 4)
                If Not Double.IsNaN(v.X) AndAlso Not Double.IsInfinity(v.X) AndAlso Not Double.IsNaN(v.Y) AndAlso Not Double.IsInfinity(v.Y) AndAlso
                    Not Double.IsNaN(v.Z) AndAlso Not Double.IsInfinity(v.Z) AndAlso
                    Math.Abs(v.X) < 100000 AndAlso
                    Math.Abs(v.Y) < 100000 AndAlso
                    Math.Abs(v.Z) < 100000 Then
                    lo = Vec3.Min(lo, v)
                    hi = Vec3.Max(hi, v)
                    ok = True
                End If
                p += 52
            Loop
            If Not ok Then Return Nothing

            ' the six faces and twelve edges of the box
            Dim bld As New Builder,
                c(7) As Vec3
            ' Corner k takes X from bit 0, Y from bit 1 and Z from bit 2, so c(5) = (hi.X, lo.Y,
            ' hi.Z). The six quads and twelve edges below are listed by these indexes.
            For k = 0 To 7
                c(k) = New Vec3(If((k And 1) <> 0, hi.X, lo.X),
                                If((k And 2) <> 0, hi.Y, lo.Y),
                                If((k And 4) <> 0, hi.Z, lo.Z))
            Next
            bld.Quad(c(0), c(2), c(3), c(1), 0)
            bld.Quad(c(4), c(5), c(7), c(6), 0)
            bld.Quad(c(0), c(1), c(5), c(4), 0)
            bld.Quad(c(2), c(6), c(7), c(3), 0)
            bld.Quad(c(0), c(4), c(6), c(2), 0)
            bld.Quad(c(1), c(3), c(7), c(5), 0)
            For Each e In {(0, 1), (2, 3), (4, 5), (6, 7), (0, 2),
                            (1, 3), (4, 6), (5, 7), (0, 4), (1, 5),
                            (2, 6), (3, 7)}
                bld.AddEdge(c(e.Item1), c(e.Item2))
            Next
            Return bld.ToMesh()
        End Function

        ' collects the triangles, edges and circle centres of a mesh
        Private Class Builder
            ''' <summary>
            ''' Flat float lists: Pos and Nor hold nine values per triangle, Col one per triangle,
            ''' Edge six per edge and Centre three per circle centre. ToMesh copies them into the
            ''' mesh as arrays.
            ''' </summary>
            Public Pos As New List(Of Single)
            Public Nor As New List(Of Single)
            Public Col As New List(Of Integer)

            ' the edges, two points each
            Public Edge As New List(Of Single)

            ' the centres of circular edge loops
            Public Centre As New List(Of Single)

            ' adds a centre unless one lies at the same place
            Public Sub AddCentre(c As Vec3)
                ' Centres closer than 0.01 in every coordinate count as one, so a circle shared by
                ' several loops is marked once.
                For i = 0 To Centre.Count - 1 Step 3
                    If Math.Abs(Centre(i) - c.X) < 0.01 AndAlso Math.Abs(Centre(i + 1) - c.Y) < 0.01 AndAlso
                        Math.Abs(Centre(i + 2) - c.Z) < 0.01 Then _
                        Return
                Next
                Centre.Add(CSng(c.X)) : Centre.Add(CSng(c.Y)) : Centre.Add(CSng(c.Z))
            End Sub
            Public Sub AddEdge(a As Vec3, b As Vec3)
                Edge.Add(CSng(a.X)) : Edge.Add(CSng(a.Y)) : Edge.Add(CSng(a.Z))
                Edge.Add(CSng(b.X)) : Edge.Add(CSng(b.Y)) : Edge.Add(CSng(b.Z))
            End Sub

            ' a triangle with its vertex normals and colour
            Public Sub Add(a As Vec3, b As Vec3, c As Vec3,
                           na As Vec3, nb As Vec3, nc As Vec3,
                           colour As Integer)
                For Each v In New Vec3() {a, b, c}
                    Pos.Add(CSng(v.X)) : Pos.Add(CSng(v.Y)) : Pos.Add(CSng(v.Z))
                Next
                For Each n In New Vec3() {na, nb, nc}
                    Nor.Add(CSng(n.X)) : Nor.Add(CSng(n.Y)) : Nor.Add(CSng(n.Z))
                Next
                Col.Add(colour)
            End Sub

            ' a triangle with its face normal
            Public Sub AddFlat(a As Vec3, b As Vec3, c As Vec3, colour As Integer)
                ' The face normal follows the winding: the corners appear counter-clockwise when
                ' seen from the side the normal points to.
                Dim u = (b - a).Cross(c - a).Normalized
                Add(a, b, c, u, u, u, colour)
            End Sub

            ' a quadrilateral as two triangles
            Public Sub Quad(a As Vec3, b As Vec3, c As Vec3, d As Vec3,
                            colour As Integer)
                AddFlat(a, b, c, colour)
                AddFlat(a, c, d, colour)
            End Sub

            ' the mesh with its bounds; nothing without triangles
            Public Function ToMesh() As Mesh3D
                ' Bounds come from triangle positions only, not from edges or centres. A builder
                ' holding only edges or centres gives Nothing.
                If Col.Count = 0 Then Return Nothing
                Dim m As New Mesh3D With {
                    .Positions = Pos.ToArray, .Normals = Nor.ToArray,
                    .Colours = Col.ToArray, .TriangleCount = Col.Count,
                    .Edges = Edge.ToArray, .EdgeCount = Edge.Count \ 6,
                    .Centers = Centre.ToArray}
                Dim lo As New Vec3(Double.MaxValue, Double.MaxValue,
                                    Double.MaxValue),
                    hi As New Vec3(Double.MinValue, Double.MinValue,
                                    Double.MinValue)
                For i = 0 To m.Positions.Length - 1 Step 3
                    Dim v As New Vec3(m.Positions(i), m.Positions(i + 1),
                                      m.Positions(i + 2))
                    lo = Vec3.Min(lo, v)
                    hi = Vec3.Max(hi, v)
                Next
                m.BoundsMin = lo : m.BoundsMax = hi
                Return m
            End Function
        End Class
    End Class

End Namespace
