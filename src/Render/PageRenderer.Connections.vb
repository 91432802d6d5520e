' ConnectionIndex builds, once per renderer, a map from connection-point key to the line ends that
' meet there, and each end carries the display values of its connection. Every complete connection
' that is not a cable mating adds two ends, one at each point, and each end names the other point.
' Before computing layer, width, line type and color, it picks the record that supplies the
' properties: the connection itself if it has user properties in 31000..31999, else its routing
' source, else a propertied connection between the same two points, else the single piece leading
' towards an external end. ConnectionColor and HasOwnColorIndex apply the same own-color test, and
' PotentialLayersOn switches the potential-layer fallbacks in both ConnectionColor and the
' line-layer choice. AddEnd writes into the _connAt cache, so it is only usable once
' ConnectionIndex has created it.
Imports GalriLia.Config
Imports GalriLia.Edb
Imports GalriLia.Model
Imports System.Globalization

Namespace Render

    Partial Public Class PageRenderer


        ''' <summary>Builds (once) the line ends of all connections, keyed
        ''' by connection point.</summary>
        Private Function ConnectionIndex() As Dictionary(Of Long, List(Of ConnEnd))
            ' Once built, the cached map is returned as is, so all the work below runs only on the
            ' first call.
            If _connAt IsNot Nothing Then Return _connAt
            ' The map must exist before the loops, because AddEnd adds to _connAt directly.
            _connAt = New Dictionary(Of Long, List(Of ConnEnd))

            ' An end counts as external when its owner key, shifted right by 28 bits, equals 1.
            Dim isExt = Function(x As EdbRef) OwnerKeyOf(x) >> 28 = 1

            ' Both end keys of a connection, smaller first.
            Dim epKey = Function(x As EdbRecord) As (Long, Long)
                                ' Ordering the pair makes A-B and B-A equal; for example, end keys
                                ' 7 and 3 both give (3, 7).
                                Dim ea = x.GetRef(60203), eo = x.GetRef(60206)
                                If ea IsNot Nothing AndAlso Not ea.Value.IsNull AndAlso eo IsNot Nothing AndAlso Not eo.Value.IsNull Then
                                    Dim ca = CpKey(OwnerKeyOf(ea.Value), x.GetInt(60204, 0)), eo2 = CpKey(OwnerKeyOf(eo.Value), x.GetInt(60207, 0))
                                    Return If(ca <= eo2, (ca, eo2), (eo2, ca))
                                End If
                                ' Every connection missing an end gets this same sentinel pair, so
                                ' such connections all compare equal here.
                                Return (Long.MinValue, Long.MinValue)
                            End Function
            ' Connections with their own properties, by end key.
            Dim byKey As New Dictionary(Of Long, List(Of EdbRecord))
            ' End pairs of drawn connections.
            Dim drawnKeys = New HashSet(Of (Long, Long))()
            ' These pairs are used below to tell whether a connection without a drawn line lies on
            ' the same two points as a drawn one.
            For Each cL In _project.AllConnections()
                If IsDrawnConnection(cL) Then drawnKeys.Add(epKey(cL))
            Next
            For Each p In _project.AllConnections()
                ' Only connections that are not drawn, not cable matings, and have a user property
                ' in 31000..31999 can lend their properties to other connections.
                If IsDrawnConnection(p) OrElse Not p.UserProps.Any(Function(pr) pr.Pid >= 31000 AndAlso pr.Pid < 32000) OrElse IsCableMating(p) Then Continue For
                Dim ea = p.GetRef(60203), eo = p.GetRef(60206)
                If ea Is Nothing OrElse ea.Value.IsNull OrElse eo Is Nothing OrElse eo.Value.IsNull Then Continue For
                Dim keys = New Long() {CpKey(OwnerKeyOf(ea.Value), p.GetInt(60204, 0)),
                          CpKey(OwnerKeyOf(eo.Value), p.GetInt(60207, 0))}
                ' Each candidate is listed under both of its end keys, so a lookup from either
                ' point finds it.
                For Each k In keys
                    Dim list As List(Of EdbRecord) = Nothing
                    If Not byKey.TryGetValue(k, list) Then
                        list = New List(Of EdbRecord)()
                        byKey(k) = list
                    End If
                    list.Add(p)
                Next
            Next

            For Each p In _project.AllConnections()
                Dim ea = p.GetRef(60203), eo = p.GetRef(60206)
                ' Connections missing an end, and cable matings, add no ends at all.
                If ea Is Nothing OrElse ea.Value.IsNull OrElse eo Is Nothing OrElse eo.Value.IsNull OrElse IsCableMating(p) Then Continue For
                Dim hasProps = p.UserProps.Any(Function(pr) pr.Pid >= 31000 AndAlso pr.Pid < 32000)
                ' From here on, rec supplies the display properties, while p still supplies the id
                ' and the two end keys.
                Dim rec = p
                Dim routed = False
                Dim fromSource = False
                ' Without own properties: take them from the routing source.
                If Not hasProps Then
                    Dim source = _project.RouteSource(p)
                    ' A routing source that is itself a cable mating is ignored, and the
                    ' connection stays without properties.
                    If source IsNot Nothing AndAlso Not IsCableMating(source) Then
                        rec = source
                        hasProps = True
                        routed = True
                        fromSource = True
                    End If
                End If
                ' A drawn line: take them from a connection between the same two points.
                If Not hasProps AndAlso IsDrawnConnection(p) Then
                    Dim firstKey = CpKey(OwnerKeyOf(ea.Value), p.GetInt(60204, 0))
                    Dim secondKey = CpKey(OwnerKeyOf(eo.Value), p.GetInt(60207, 0))
                    Dim candidates As List(Of EdbRecord) = Nothing
                    ' Only the first end key is looked up, and the match is accepted in either
                    ' orientation.
                    If byKey.TryGetValue(firstKey, candidates) Then
                        Dim match = candidates.FirstOrDefault(
                            Function(c)
                                Dim ca = c.GetRef(60203), co = c.GetRef(60206)
                                If ca Is Nothing OrElse ca.Value.IsNull OrElse co Is Nothing OrElse co.Value.IsNull Then Return False
                                Dim ka = CpKey(OwnerKeyOf(ca.Value), c.GetInt(60204, 0)), ko = CpKey(OwnerKeyOf(co.Value), c.GetInt(60207, 0))
                                Return (ka = firstKey AndAlso ko = secondKey) OrElse (ka = secondKey AndAlso ko = firstKey)
                            End Function)
                        If match IsNot Nothing Then
                            rec = match
                            hasProps = True
                            routed = True
                        End If
                    End If
                End If
                Dim pageless = False
                ' A drawn line with one external end: the piece that leads
                ' from its local end towards the external one.
                If Not hasProps AndAlso IsDrawnConnection(p) Then
                    ' Long.MinValue marks "no piece": it stays there when both ends are local or
                    ' both are external.
                    Dim pagelessP = Long.MinValue, pagelessEp As EdbRef? = Nothing
                    If isExt(ea.Value) AndAlso Not isExt(eo.Value) Then
                        pagelessP = CpKey(OwnerKeyOf(eo.Value), p.GetInt(60207, 0))
                        pagelessEp = ea.Value
                    ElseIf isExt(eo.Value) AndAlso Not isExt(ea.Value) Then
                        pagelessP = CpKey(OwnerKeyOf(ea.Value), p.GetInt(60204, 0))
                        pagelessEp = eo.Value
                    End If
                    ' An external end for which LeadsNowhere holds gets no piece.
                    If pagelessP <> Long.MinValue AndAlso pagelessEp IsNot Nothing AndAlso LeadsNowhere(pagelessEp.Value.Id) Then pagelessP = Long.MinValue
                    Dim pagelessList As List(Of EdbRecord) = Nothing
                    If pagelessP <> Long.MinValue AndAlso pagelessEp IsNot Nothing AndAlso byKey.TryGetValue(pagelessP, pagelessList) Then
                        ' ownerCirc is the local end key shifted right by 16.
                        Dim awayId = pagelessEp.Value.Id, ownerCirc = CInt(pagelessP >> 16)
                        ' A lone candidate is taken unfiltered but still has to pass LeadsTowards
                        ' below; with several, only connections without a drawn line that lead
                        ' towards the external end remain, and exactly one must be left, otherwise
                        ' the line stays without properties.
                        Dim pagelessPieces = If(pagelessList.Count = 1, pagelessList,
                            pagelessList.Where(Function(c) Not IsDrawnConnection(c) AndAlso LeadsTowards(awayId, c, ownerCirc)).ToList())
                        If pagelessPieces.Count = 1 AndAlso LeadsTowards(awayId, pagelessPieces(0), ownerCirc) Then
                            rec = pagelessPieces(0)
                            hasProps = True : pageless = True
                        End If
                    End If
                End If
                ' A connection without a drawn line that has properties, its own included, always
                ' counts as routed.
                If hasProps AndAlso Not IsDrawnConnection(p) Then routed = True
                ' For a drawn line, this holds only when its properties came from a routing source
                ' with the same end pair. Without a drawn line, it holds when some drawn
                ' connection joins the same two points.
                Dim drawnLinePath = If(IsDrawnConnection(p), fromSource AndAlso epKey(p).Equals(epKey(rec)), drawnKeys.Contains(epKey(p)))
                ' AndAlso binds tighter than OrElse, so this reads as (own properties on an
                ' undrawn connection, or properties from the source) and not on a drawn path. The
                ' value goes to .Pageless, while the piece flag goes to .Piece.
                Dim prolonged = (hasProps AndAlso Not IsDrawnConnection(p) AndAlso rec Is p OrElse fromSource) AndAlso Not drawnLinePath
                Dim externalId As String = If(hasProps, rec.GetUser(31015, 0), Nothing)
                ' The external treatment needs potential layers off, rec marked "1" in 31142 and
                ' 31015 not "0".
                Dim skipFallback = hasProps AndAlso Not PotentialLayersOn AndAlso rec.GetUser(31142, 0) = "1" AndAlso externalId <> "0"
                Dim ownColorIdx = If(hasProps, ConnectionColor(rec, skipFallback), -1)
                ' Line layer: the connection's own layer, else the external
                ' connection layer.
                Dim lineLayer As Integer = -1
                Dim ownLy As Integer
                ' The connection's own layer is used only if it parses, differs from
                ' LAYER_CONNECTIONS and is defined in the project.
                If hasProps AndAlso Integer.TryParse(rec.GetUser(31017, 0), ownLy) _
                        AndAlso ownLy <> LAYER_CONNECTIONS AndAlso _project.Layer(ownLy) IsNot Nothing Then
                    lineLayer = ownLy
                End If
                ' The newer external connection layer wins over the old one when both exist.
                If skipFallback AndAlso lineLayer < 0 AndAlso _project.Layer(LAYER_EXTERNAL_CONNECTIONS) IsNot Nothing Then
                    lineLayer = LAYER_EXTERNAL_CONNECTIONS
                ElseIf skipFallback AndAlso lineLayer < 0 AndAlso _project.Layer(LAYER_EXTERNAL_CONNECTIONS_OLD) IsNot Nothing Then
                    lineLayer = LAYER_EXTERNAL_CONNECTIONS_OLD
                End If
                ' Potential-type layers 540..547.
                If PotentialLayersOn AndAlso lineLayer < 0 Then
                    If hasProps AndAlso Not skipFallback Then
                        Dim planParam As Integer
                        ' Values 1..8 map to layers 540..547, so 3 gives 542, and that layer is
                        ' used only if its 61427 value is non-zero.
                        If Integer.TryParse(rec.GetUser(31006, 0), planParam) AndAlso planParam >= 1 AndAlso planParam <= 8 Then
                            Dim lNum = 539 + planParam, ln = _project.Layer(lNum)
                            If ln IsNot Nothing AndAlso ln.GetInt(61427, 0) <> 0 Then
                                lineLayer = lNum
                            End If
                        End If
                    End If
                End If
                ' Line width [mm].
                Dim lineWidth As Double = -1.0R
                Dim wStr = rec.GetUser(31016, 0)
                Dim wVal As Double
                ' A decimal comma is accepted, so "0,35" gives 0.35; values outside the open range
                ' 0..50 leave the width at -1.
                If hasProps AndAlso Not String.IsNullOrEmpty(wStr) AndAlso Double.TryParse(wStr.Replace(","c, "."c),
                        NumberStyles.Float, CultureInfo.InvariantCulture, wVal) AndAlso wVal > 0.0R AndAlso wVal < 50.0R Then
                    lineWidth = wVal
                End If
                ' Line type with its scale.
                Dim styleCode As Integer = 0
                If hasProps Then
                    Dim lt As Integer
                    If Integer.TryParse(rec.GetUser(31015, 0), lt) AndAlso lt > 0 AndAlso lt < 100 Then
                        Dim sclStr = rec.GetUser(31018, 0), scl As Double
                        ' The scale falls back to 4.0 when it is empty, unreadable, zero or larger
                        ' than 1000 in magnitude; a negative scale keeps its size, so "-2,5"
                        ' encodes as 2.5.
                        If String.IsNullOrEmpty(sclStr) OrElse Not Double.TryParse(sclStr.Replace(","c, "."c),
                                NumberStyles.Float, CultureInfo.InvariantCulture, scl) OrElse scl = 0.0R OrElse Math.Abs(scl) > 1000 Then
                            scl = 4.0
                        End If
                        styleCode = LineStyles.Encode(lt, Math.Abs(scl))
                    End If
                End If
                ' External connections without their own line type take the
                ' one of the external connection layer.
                If skipFallback AndAlso styleCode = 0 AndAlso lineLayer > 0 _
                        AndAlso lineLayer <> LAYER_EXTERNAL_CONNECTIONS _
                        AndAlso lineLayer <> LAYER_EXTERNAL_CONNECTIONS_OLD _
                        AndAlso (lineLayer < 540 OrElse lineLayer > 547) Then
                    ' If with two arguments takes the newer layer, else the old one.
                    Dim l200 = If(_project.Layer(LAYER_EXTERNAL_CONNECTIONS), _project.Layer(LAYER_EXTERNAL_CONNECTIONS_OLD))
                    If l200 IsNot Nothing Then styleCode = LineType(New EdbSubObject With {.Kind = T_LINE}, l200)
                End If
                ' A layer the project does not define: plain line.
                If hasProps AndAlso Integer.TryParse(rec.GetUser(31017, 0), ownLy) AndAlso ownLy > 0 AndAlso ownLy <> LAYER_CONNECTIONS AndAlso _project.Layer(ownLy) Is Nothing Then
                    If lineWidth < 0 Then lineWidth = UnknownLayerWidth
                    styleCode = 0
                End If

                ' The core mark is read from p itself, not from rec, and pieces are never cores.
                Dim isCore = (Not pageless) AndAlso p.GetUser(31142, 0) = "1"
                ' The color comes from the connection's layer, not its own index.
                Dim layerColor = (ownColorIdx >= 0) AndAlso Not HasOwnColorIndex(rec, skipFallback) _
                    AndAlso Integer.TryParse(rec.GetUser(31017, 0), ownLy) AndAlso ownLy <> LAYER_CONNECTIONS _
                    AndAlso _project.Layer(ownLy) IsNot Nothing

                Dim endA = CpKey(OwnerKeyOf(ea.Value), p.GetInt(60204, 0))
                Dim other As Long = CpKey(OwnerKeyOf(eo.Value), p.GetInt(60207, 0))
                ' Both ends receive the same values and differ only in which point they point back
                ' to through Other.
                AddEnd(endA, New ConnEnd With {.HasProps = hasProps, .Color = ownColorIdx,
                    .Other = other, .Id = p.Id, .LineLayer = lineLayer, .Width = lineWidth,
                    .LineType = styleCode, .Piece = pageless, .Routed = routed, .Pageless = prolonged,
                    .Core = isCore, .LayerColor = layerColor,
                    .External = If(skipFallback, isCore, False)})
                AddEnd(other, New ConnEnd With {.HasProps = hasProps, .Color = ownColorIdx,
                                         .Other = endA, .Id = p.Id,
                                         .LineLayer = lineLayer, .Width = lineWidth,
                                         .LineType = styleCode, .Piece = pageless,
                                         .Routed = routed, .Pageless = prolonged,
                                         .Core = isCore, .LayerColor = layerColor,
                                         .External = If(skipFallback, isCore, False)})
            Next

            Return _connAt
        End Function

        ''' <summary>Whether potential-type layers apply: the render
        ''' option, else the project setting.</summary>
        Private ReadOnly Property PotentialLayersOn As Boolean
            Get
                ' A set render option overrides the project setting, including an explicit False.
                Return If(Options.PotentialTypeLayers, _project.ConnectionLinesShowProperties)
            End Get
        End Property

        ''' <summary>A cable/plug mating (info type 10) marked as such.</summary>
        Private Shared Function IsCableMating(c As EdbRecord) As Boolean
            ' Only info type 10 qualifies, and its 31142 mark must be non-empty and not "0".
            If c.GetInt(61383, 0) <> 10 Then Return False
            Dim mark = c.GetUser(31142, 0)
            Return Not String.IsNullOrEmpty(mark) AndAlso mark <> "0"
        End Function

        ''' <summary>A connection that has a drawn line.</summary>
        Private Shared Function IsDrawnConnection(c As EdbRecord) As Boolean
            Dim line = c.GetRef(60402)
            Return line.HasValue AndAlso Not line.Value.IsNull
        End Function

        ''' <summary>
        ''' Ends are appended without any check for duplicates, so a connection with both ends on
        ''' one key appears twice in that list.
        ''' </summary>
        Private Sub AddEnd(key As Long, e As ConnEnd)
            Dim list As List(Of ConnEnd) = Nothing
            If Not _connAt.TryGetValue(key, list) Then
                list = New List(Of ConnEnd)()
                _connAt(key) = list
            End If
            list.Add(e)
        End Sub

        ''' <summary>The connection carries a usable color index of its own.</summary>
        Private Shared Function HasOwnColorIndex(c As EdbRecord, external As Boolean) As Boolean
            Dim colorStr = c.GetUser(31005, 0)
            ' For external connections, "0" means no own color, matching ConnectionColor.
            If external AndAlso colorStr = "0" Then Return False
            Dim idx As Integer
            ' This is the same test ConnectionColor applies first, so the two agree on when the
            ' layer supplies the color.
            Return Not String.IsNullOrEmpty(colorStr) AndAlso colorStr <> "-16002" AndAlso Integer.TryParse(colorStr, idx)
        End Function

        ''' <summary>Color index of a connection: its own, else that of its
        ''' layer; <c>-1</c> if none.</summary>
        Private Function ConnectionColor(c As EdbRecord, Optional external As Boolean = False) As Integer
            Dim colorStr = c.GetUser(31005, 0)
            If external AndAlso colorStr = "0" Then colorStr = Nothing
            Dim idx As Integer
            If Not String.IsNullOrEmpty(colorStr) AndAlso colorStr <> "-16002" AndAlso Integer.TryParse(colorStr, idx) Then Return idx
            Dim ly As Integer
            Dim layer As EdbRecord = Nothing
            If Integer.TryParse(c.GetUser(31017, 0), ly) AndAlso ly <> LAYER_CONNECTIONS Then
                layer = _project.Layer(ly)
            End If
            ' External connections without a defined own layer get no color, skipping the
            ' potential-layer fallback.
            If layer Is Nothing AndAlso external Then Return -1
            Dim plan As Integer
            If layer Is Nothing AndAlso PotentialLayersOn AndAlso Integer.TryParse(c.GetUser(31006, 0), plan) AndAlso plan >= 1 AndAlso plan <= 8 Then
                layer = _project.Layer(539 + plan)
            End If
            If layer Is Nothing Then Return -1
            ' The color index is the layer's 61428 value, and 0 when that is missing.
            Return layer.GetInt(61428, 0)
        End Function

        ''' <summary>Key of a connection point: its <c>cpKey</c> for a
        ''' function, else the negative owner key.</summary>
        Private Shared Function EndKey(e As ConnPoint) As Long
            ' Ends that are not functions get the owner key negated and offset by one, so owner 5
            ' gives -6 and owner 0 gives -1.
            If Not e.IsFunction Then Return -(e.Owner + 1L)
            Return CpKey(e.Owner, e.Index)
        End Function

    End Class
End Namespace
