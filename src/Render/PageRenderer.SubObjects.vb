' Draws the sub-objects of a placed record onto an IDrawSink: lines, circles, rectangles, rounded
' rectangles, polylines, location boxes and property texts. DrawSubObjects first collects
' connection point positions, then walks the sub-objects in their given order. Each property text
' gets its string from a branch chosen by its normalised property id, and its position from box,
' path, connection point or chain rules. It is then recorded in a per-call dictionary keyed by its
' text number, so later texts can chain to it. BlackBoxTexts builds one list of property-text
' sub-objects per arrangement and caches it in the shared _blackBoxTexts dictionary, and
' ChainRootFlags carries chain flags from an anchor to the texts chained after it.
Imports GalriLia.Model
Imports GalriLia.Edb
Imports GalriLia.Render
Imports System.Globalization

Namespace Render
Partial Public Class PageRenderer



    ''' <summary>
    ''' Returns True when every endpoint of every line in original, turned a quarter turn by (x, y)
    ''' -&gt; (-y, x), matches some line endpoint in turned after rounding to two decimals. For
    ''' example, (2, 1) must appear as (-1, 2). Only this one direction is checked, so extra
    ''' endpoints in turned do not matter.
    ''' </summary>
    Private Shared Function IsQuarterTurn(original As List(Of EdbRecord), turned As List(Of EdbRecord)) As Boolean
        ' Adding 0.0 turns a rounded negative zero into positive zero, so (0, 1) turned to (-0, 0)
        ' still produces the key "0.00;0.00" rather than one with a minus sign.
        Dim pointKey = Function(x As Double, y As Double) String.Format(CultureInfo.InvariantCulture,
                                                                        "{0:0.00};{1:0.00}",
                                                                        Math.Round(x, 2) + 0.0, Math.Round(y, 2) + 0.0)
        ' Holds the endpoint keys of turned; repeated endpoints collapse into one entry.
        Dim [set] As New HashSet(Of String)()
        For Each r As EdbRecord In turned
            If r.TypeId = T_LINE Then
                Dim p1 As PointD = r.GetPointOrZero(60531)
                Dim p2 As PointD = r.GetPointOrZero(60532)
                [set].Add(pointKey(p1.X, p1.Y))
                [set].Add(pointKey(p2.X, p2.Y))
            End If
        Next
        Dim total As Integer = 0
        ' Only T_LINE records are compared on both sides; other record kinds are ignored.
        For Each r As EdbRecord In original
            If r.TypeId = T_LINE Then
                For Each p As PointD In {r.GetPointOrZero(60531), r.GetPointOrZero(60532)}
                    total += 1
                    ' The first endpoint with no match ends the check with False.
                    If Not [set].Contains(pointKey(-p.Y, p.X)) Then Return False
                Next
            End If
        Next
        ' An original with no lines counts as no quarter turn, even though nothing failed to
        ' match.
        Return total > 0
    End Function

    ''' <summary>
    ''' Builds the property-text sub-objects used for a black box. Arrangements 2, 5 and 11 are
    ''' kept, and any other value is mapped to 1, so the cache holds at most four lists.
    ''' </summary>
    Private Shared Function BlackBoxTexts(arrangement As Integer) As List(Of EdbSubObject)
        Select Case arrangement
            Case 2, 5, 11 : Exit Select
            Case Else : arrangement = 1
        End Select
        ' The lock covers only the lookup and the later store, and the cached list instance itself
        ' is returned, so callers share it.
        SyncLock _blackBoxTexts
            Dim cached As List(Of EdbSubObject) = Nothing
            If _blackBoxTexts.TryGetValue(arrangement, cached) Then Return cached
        End SyncLock
        ' Each row is the displayed property id, the alignment and a value stored under 60411,
        ' which DrawSubObjects uses to look up the text's layer.
        Dim one() As (Prop As Integer, Align As Integer, Text As Integer) = {
            (20010, 0, 400), (20300, 0, 440), (20027, 0, 500), (20901, 1, 504),
            (20011, 0, 501), (20025, 0, 502), (20024, 0, 503)}
        Dim vertical As Boolean = arrangement = 2 OrElse arrangement = 5 OrElse arrangement = 11
        Dim reversed As Boolean = arrangement = 2
        ' Vertical arrangements reverse the rows, so (20024, 0, 503) becomes the first, absolutely
        ' placed entry.
        If vertical Then one = one.Reverse().ToArray()
        Dim result As New List(Of EdbSubObject)()
        For i As Integer = 0 To one.Length - 1
            ' Entry i gets text number i + 1 (60004). For i > 0 the reference at 60502 uses SubId
            ' i, which is the text number of the previous entry, so each text chains to the one
            ' before it.
            Dim t As New EdbSubObject With {.Index = i, .MarkerPid = 60005, .Kind = T_PROPTEXT}
            t.Add(New EdbProp With {.Pid = 60004, .TypeCode = 3, .Value = i + 1})
            t.Add(New EdbProp With {.Pid = 60411, .TypeCode = 3, .Value = one(i).Text})
            t.Add(New EdbProp With {.Pid = 60966, .TypeCode = 3,
                .Value = If(arrangement = 11, 8, If(arrangement = 5, 7, If(Not reversed, 3, 9)))})
            ' Only arrangement 2 gets an explicit angle of a quarter turn (pi/2).
            If reversed Then t.Add(New EdbProp With {.Pid = 60962, .TypeCode = 6, .Value = Math.PI / 2})
            t.Add(New EdbProp With {.Pid = 60771, .TypeCode = 3, .Value = one(i).Prop})
            t.Add(New EdbProp With {.Pid = 60772, .TypeCode = 3, .Value = one(i).Align})
            ' Only the first entry has its own offset (60501). Arrangement 2 is tested first, so
            ' it gets the same offset as arrangement 1, and 5 and 11 get (0, 1.5).
            If i = 0 Then
                t.Add(New EdbProp With {.Pid = 60501, .TypeCode = 7,
                    .Value = If(reversed, New PointD(-1.5, -0.5),
                             If(vertical, New PointD(0, 1.5), New PointD(-1.5, -0.5)))})
                t.Add(New EdbProp With {.Pid = 60503, .TypeCode = 3, .Value = If(vertical, 20, 4)})
            Else
                ' The chained entries carry 60503 value 14 or 22, which holds bit 8 or bit 16.
                ' DrawSubObjects reads these bits as the chain mode it passes to ChainPosition.
                t.Add(New EdbProp With {.Pid = 60502, .TypeCode = 15, .Value = New EdbRef(45, 0, i)})
                t.Add(New EdbProp With {.Pid = 60503, .TypeCode = 3, .Value = If(vertical, 22, 14)})
            End If
            result.Add(t)
        Next
        SyncLock _blackBoxTexts
            _blackBoxTexts(arrangement) = result
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' owner is used only to pick the arrangement for variant-hosted text, while f supplies the
    ''' properties and positions. Because placed is filled in iteration order, a text can chain only
    ''' to an anchor that appears earlier in subObjects.
    ''' </summary>
    Private Sub DrawSubObjects(owner As EdbRecord, subObjects As IEnumerable(Of EdbSubObject),
                               f As EdbRecord, sink As IDrawSink, fromVariant As Boolean)
        ' Keyed by each text's 60004 number; chained texts look up their anchor here by the SubId
        ' of their 60502 reference.
        Dim placed As New Dictionary(Of Integer, PlacedText)()
        ' Variant-hosted text is kept only in the chosen arrangement (else -1)
        Dim arrangementId As Integer = If(fromVariant AndAlso owner IsNot Nothing,
            SelectedArrangement(owner, f), -1)
        ' 60861 -> connection point position, for connection-point-relative text
        Dim cpOwner As New Dictionary(Of Integer, PointD)()
        ' Connection points are read from subObjects itself, or from the symbol variant when
        ' subObjects has none.
        Dim beforeEps As IEnumerable(Of EdbSubObject) = subObjects
        ' Without own connection points the symbol variant's connection points are used
        If Not subObjects.Any(Function(o) o.MarkerPid = 60823) AndAlso HasSymbol(f) Then
            Dim symVariant As EdbRecord = _project.SymbolVariant(f.GetInt(PID_SYM_LIB, 0), f.GetInt(PID_SYM_SYMBOL, 0), f.GetInt(PID_SYM_VARIANT, 0))
            If symVariant IsNot Nothing Then beforeEps = symVariant.SubObjects
        End If
        ' For a repeated 60861 key the first position seen is kept.
        For Each q As EdbSubObject In beforeEps
            If q.MarkerPid = 60823 Then
                Dim cpKey As Integer = q.GetInt(60861, 0)
                If Not cpOwner.ContainsKey(cpKey) Then cpOwner(cpKey) = q.GetPointOrZero(PID_CP_POS)
            End If
        Next
        ' The owner's own connection point position takes precedence
        If f IsNot Nothing AndAlso f.Has(PID_CP_POS) AndAlso cpOwner.ContainsKey(f.GetInt(60861, 0)) Then
            ' The owner's position replaces only a key already collected from the sub-objects or
            ' the symbol variant; it never adds a new one.
            cpOwner(f.GetInt(60861, 0)) = f.GetPointOrZero(PID_CP_POS)
        End If
        For Each so As EdbSubObject In subObjects
            Dim ly As EdbRecord = _project.Layer(so.GetInt(60411, -1))
            Dim hide As Boolean = Not IsVisible(so) OrElse Not LayerVisible(ly)
            ' Hidden property texts are not skipped: they still go through placement with no
            ' string, so they register as invisible anchors for texts chained to them.
            If hide AndAlso so.Kind <> T_PROPTEXT Then Continue For
            Dim layer As String = LayerNameOf(ly)
            Select Case so.Kind
                ' Location box: drawn as a box for the owner when possible, else as a rectangle
                Case 89
                    ' DrawLocationBox is tried only for a type-88 owner outside a variant; when it
                    ' returns False the sub-object falls back to a plain rectangle.
                    If f.TypeId = 88 AndAlso Not fromVariant AndAlso DrawLocationBox(so, f, ly, layer, sink) Then Continue For
                    DrawRectObject(so, LineWidth(so, ly), SubObjectLineType(so, ly, fromVariant), GraphicColorOf(so, ly), layer, sink)
                Case T_LINE
                    Dim p1 As PointD = so.GetPointOrZero(60531)
                    Dim p2 As PointD = so.GetPointOrZero(60532)
                    sink.DrawLine(p1.X, p1.Y, p2.X, p2.Y, LineWidth(so, ly), SubObjectLineType(so, ly, fromVariant), GraphicColorOf(so, ly), layer)
                Case T_CIRCLE
                    DrawCircleObject(so, LineWidth(so, ly), SubObjectLineType(so, ly, fromVariant), GraphicColorOf(so, ly), layer, sink)
                Case 90
                    DrawRoundedRect(so, LineWidth(so, ly), SubObjectLineType(so, ly, fromVariant), GraphicColorOf(so, ly), layer, sink)
                Case 34
                    ' The same type-88, non-variant condition used for location boxes is passed on
                    ' to the polyline drawer.
                    DrawPolylineObject(so, LineWidth(so, ly), SubObjectLineType(so, ly, fromVariant), GraphicColorOf(so, ly), layer, sink, f.TypeId = 88 AndAlso Not fromVariant)
                Case T_PROPTEXT
                    ' --- Property texts: variant-hosted text only together with
                    '     its defining arrangement ("60952").
                    If fromVariant AndAlso (arrangementId = NoSymbolTexts OrElse
                       (so.Has(60952) AndAlso so.GetInt(60952, 0) <> arrangementId)) Then Continue For
                    ' All property id comparisons below use this normalised id.
                    Dim pid As Integer = EplanProject.NormalizePid(so.GetInt(60771, 0))
                    Dim tal As Integer = so.GetInt(60772, 0)
                    Dim textMode As Boolean = (pid = 20037 AndAlso PlcAddressText(f))
                    ' When bit value 1 of 60195 is set, device tag texts (20010, 20003, and 20037
                    ' outside the 60147 = 3 and PLC address cases) get no string and register only
                    ' as invisible anchors.
                    Dim selfHosting As Boolean = (pid = 20010 OrElse pid = 20003 OrElse
                        (pid = 20037 AndAlso f.GetInt(60147, 0) <> 3 AndAlso Not textMode)) AndAlso
                        (f.GetInt(60195, 0) And 1) <> 0
                    ' The reference helpers below may fill tpage and titem; when tpage is set, a
                    ' link is added after the text is drawn.
                    Dim tpage As Sheet = Nothing
                    Dim titem As EdbRecord = Nothing
                    Dim ltxt As String
                    If selfHosting OrElse hide Then
                        ltxt = Nothing
                    ElseIf pid = 24351 Then
                        ltxt = IPointDestination(f)
                    ElseIf pid = 24300 OrElse pid = 24350 OrElse pid = 24301 Then
                        Dim ctt As String = CrossReference(24300, f, tpage, titem)
                        ' For 24350 the text is never the reference itself, only "/" or nothing.
                        If pid = 24350 Then
                            ' An empty cross reference still shows the "/" sentinel in these cases
                            Dim sentinelSafe As Boolean = f.GetInt(60047, 0) = 0 AndAlso
                                _sheet IsNot Nothing AndAlso _sheet.Record.GetInt(60047, 0) = 38
                            Dim isIPoint As Boolean = f.Table IsNot Nothing AndAlso
                                String.Equals(f.Table.Name, "IPoint", StringComparison.OrdinalIgnoreCase)
                            Dim open As List(Of EdbRecord)
                            If Not isIPoint Then
                                open = Nothing
                            Else
                                open = _project.OtherParts(f).Where(Function(o) o.TypeId = 88 AndAlso o.GetInt(60047, 0) <> 4 AndAlso o.GetInt(60047, 0) <> 0).ToList()
                            End If
                            ' open is evaluated only when isIPoint is True, and AndAlso stops
                            ' before open.Count otherwise.
                            Dim skipXref As Boolean = isIPoint AndAlso (open.Count = 0 OrElse IsOpenChainEnd(f, open))
                            ' Gives "/" whenever ctt is non-empty. An empty ctt gives "/" only if
                            ' sentinelSafe or skipXref holds, and Nothing otherwise.
                            ltxt = If(String.IsNullOrEmpty(ctt) AndAlso Not sentinelSafe AndAlso Not skipXref,
                                      Nothing, "/")
                        ElseIf ctt IsNot Nothing AndAlso ctt.StartsWith("/"c) Then
                            ' For 24300 and 24301 a leading "/" is dropped, so "/3.2" is shown as
                            ' "3.2".
                            ltxt = ctt.Substring(1)
                        Else
                            ltxt = ctt
                        End If
                    ElseIf pid = 20300 OrElse pid = 20306 Then
                        ltxt = CrossReference(20300, f, tpage, titem)
                    ElseIf pid = 20301 Then
                        ltxt = BoxReferenceText(f, tpage, titem)
                    ElseIf pid = 20304 Then
                        ltxt = MateReference(f, tpage, titem)
                    ElseIf pid = 20045 Then
                        ' Shown only when a box reference text is chained to this subobject
                        Dim srcSub As Integer = so.GetInt(60004, -1)
                        Dim srcRef As String = Nothing
                        For Each m As EdbSubObject In subObjects
                            Dim mr As EdbRef? = m.GetRef(60502)
                            If m.Kind = T_PROPTEXT AndAlso
                               EplanProject.NormalizePid(m.GetInt(60771, 0)) = 20301 AndAlso
                               mr.HasValue AndAlso Not mr.Value.IsNull AndAlso mr.Value.SubId = srcSub Then
                                srcRef = BoxReferenceText(f, Nothing, Nothing)
                                Exit For
                            End If
                        Next
                        ltxt = If(String.IsNullOrEmpty(srcRef), Nothing,
                                  _project.ResolveFunctionProperty(pid, tal, f,
                                      so.GetInt(60773, 0)))
                    ElseIf pid = 20404 Then
                        ' PLC address mode applies to the wired point text only when a visible
                        ' 20037 text is among the siblings.
                        Dim ptm As Boolean = PlcAddressText(f) AndAlso subObjects.Any(Function(o) o.Kind = T_PROPTEXT AndAlso EplanProject.NormalizePid(o.GetInt(60771, 0)) = 20037 AndAlso IsVisible(o))
                        ltxt = WiredPointText(f, ptm, False)
                    ElseIf pid = 20010 OrElse pid = 20003 Then
                        ltxt = EplanProject.DeviceTag(f, _sheet)
                        ' For 20003 a leading "-" is removed, so "-K1" is shown as "K1".
                        If pid = 20003 AndAlso ltxt IsNot Nothing AndAlso ltxt.StartsWith("-", StringComparison.Ordinal) Then
                            ltxt = ltxt.Substring(1)
                        End If
                    ElseIf pid = 20037 Then
                        ' Here the text is user property 20400; it is dropped when empty or when
                        ' the sub-object is hidden.
                        If f.GetInt(60147, 0) = 3 OrElse textMode Then
                            Dim lid As String = f.GetUser(20400, 0)
                            ltxt = If(String.IsNullOrEmpty(lid) OrElse hide, Nothing, lid)
                        Else
                            ' Device tag followed by ":"
                            Dim dt As String = EplanProject.DeviceTag(f, _sheet)
                            ' An empty device tag gives no text, not a lone ":".
                            ltxt = If(String.IsNullOrEmpty(dt), Nothing, dt & ":")
                        End If
                    ElseIf pid = 20201 AndAlso IsConnectedDeviceFormat(f.GetUser(20202, tal)) Then
                        ltxt = ConnectedDeviceText(f)
                    Else
                        ' 60773 selects the resolver: 20190 gives article reference text, and
                        ' 20193 or 20191 resolve with index 60774 (default 1) in place of the
                        ' alignment value tal.
                        If so.GetInt(60773, 0) = 20190 Then
                            ltxt = _project.ArticleRefText(f, pid, so.GetInt(60774, 1))
                        ElseIf so.GetInt(60773, 0) = 20193 OrElse so.GetInt(60773, 0) = 20191 Then
                            ltxt = _project.ResolveFunctionProperty(pid, so.GetInt(60774, 1), f, so.GetInt(60773, 0))
                        ElseIf pid = 20100 AndAlso _project.HasStaleArticles(f) Then
                            ltxt = Nothing
                        Else
                            ltxt = _project.ResolveFunctionProperty(pid, tal, f, so.GetInt(60773, 0))
                        End If
                        ' Value formatted for display by the subobject's unit format :64013
                        Dim unitFormat As Integer = so.GetInt(64013, 0)
                        If unitFormat <> 0 Then ltxt = EplanProject.UnitFormat(ltxt, unitFormat)
                    End If
                    Dim th As Double = TextHeight(so, ly)
                    ' 64000 is a line height in percent, so 150 gives a factor of 1.5; a zero or
                    ' negative value leaves the factor at 1.
                    Dim lineFactor As Double = 1
                    If so.Has(64000) Then
                        Dim lh As Double = so.GetDouble(64000, 100)
                        If lh > 0 Then lineFactor = lh / 100
                    End If
                    Dim lt As PointD? = so.GetPoint(60501)
                    ' lt records whether the text has its own offset; without one the offset
                    ' starts at the origin.
                    Dim tp As PointD = If(lt, New PointD(0, 0))
                    Dim tref As EdbRef? = so.GetRef(60502)
                    Dim tnoRef As Boolean = Not tref.HasValue OrElse tref.Value.IsNull
                    ' 60954 = 9 places the text relative to the size box centre,
                    ' other 60954 values relative to the box reference point.
                    Dim boxPlaced As Boolean = False
                    ' Box centre placement applies only when the text has its own offset, or when
                    ' it has no chain reference and does not come from a variant.
                    If lt IsNot Nothing OrElse (tnoRef AndAlso Not fromVariant) Then
                        If so.GetInt(60954, 0) = 9 Then
                            boxPlaced = True
                            Dim boxCenter As PointD? = SizeBoxCentre(f)
                            ' Without a size box centre the raw offset stays in place, but
                            ' boxPlaced is still True, so the box reference step below is skipped.
                            If boxCenter IsNot Nothing Then
                                tp = New PointD(boxCenter.Value.X + tp.X, boxCenter.Value.Y + tp.Y)
                                lt = tp
                            End If
                        End If
                    End If
                    If Not boxPlaced AndAlso Not fromVariant Then
                        ' Without its own offset, an unchained text still uses the box reference
                        ' point when it carries 60954.
                        If lt IsNot Nothing OrElse (tnoRef AndAlso so.Has(60954)) Then
                            Dim basePos As PointD? = BoxReferencePoint(f, so.GetInt(60954, 0))
                            If basePos IsNot Nothing Then
                                tp = New PointD(basePos.Value.X + tp.X, basePos.Value.Y + tp.Y)
                                lt = tp
                            End If
                        End If
                    End If
                    ' Path-placed text (:60955 bit 2): the Y position comes from the path on the sheet
                    If (so.GetInt(60955, 0) And 2) <> 0 AndAlso _sheet IsNot Nothing Then
                        Dim symPosP As PointD = f.GetPointOrZero(PID_SYM_POS)
                        ' PathTextY is asked at the text's absolute X, and the returned sheet Y is
                        ' made relative again by subtracting the symbol's Y.
                        Dim pathY As Double? = _project.PathTextY(_sheet, symPosP.X + tp.X)
                        If pathY IsNot Nothing Then
                            Dim numLines As Integer = If(String.IsNullOrEmpty(ltxt), 1, TextLayout.LineCount(ltxt))
                            ' With 60503 bit 16 set, a multi-line text is moved down by its extra
                            ' lines. For example, 3 lines of height 2.5 with factor 1 give (3 - 1)
                            ' * 1.5 * 2.5 * 1 = 7.5.
                            Dim fallShift As Double = If((so.GetInt(60503, 0) And 16) <> 0,
                                (numLines - 1) * 1.5 * th * lineFactor, 0)
                            tp = New PointD(tp.X, pathY.Value - symPosP.Y - fallShift)
                            lt = tp
                        End If
                    End If
                    ' Connection point dependent text 60953: 1 = shown when connected, 2 = when not connected
                    If so.Has(60953) Then
                        Dim cpMode As Integer = so.GetInt(60953, 0)
                        ' The render option overrides the project setting when it has a value.
                        If Not If(Options.ConnectedTextPlacement, _project.ConnectedTextPlacement) Then
                            ' Feature disabled: only texts for the connected state are suppressed
                            If cpMode = 1 Then Continue For
                        Else
                            ' Coordinate texts with tal > 0 test connection point tal - 1 only;
                            ' every other text tests whether any connection point is connected.
                            Dim connected As Boolean = If(
                                (pid = 20028 OrElse pid = 20029) AndAlso tal > 0,
                                IsConnected(f, tal - 1), IsAnyConnected(f))
                            ' A connected part of the same device on this sheet also counts
                            If Not connected AndAlso (f.GetInt(60195, 0) And 1) <> 0 AndAlso _sheet IsNot Nothing Then
                                connected = _project.OtherParts(f).Any(Function(o) _project.PageOf(o) Is _sheet AndAlso IsAnyConnected(o))
                            End If
                            Dim actualCp As Integer = If(connected, 1, 2)
                            ' A mismatching mode-2 text is always dropped. A mismatching mode-1
                            ' text is kept only outside a variant and only when no sibling carries
                            ' 93950.
                            If cpMode <> actualCp AndAlso (fromVariant OrElse cpMode <> 1 OrElse
                               subObjects.Any(Function(o) o.Has(93950))) Then Continue For
                        End If
                    End If
                    ' Connection-point-relative text (20028 = X / 20029 = Y)
                    If pid = 20028 OrElse pid = 20029 Then
                        Dim cpPos As PointD
                        ' tal is one-based against the 60861 keys, so tal 2 uses the position
                        ' stored under key 1.
                        If tal > 0 AndAlso CpRelativeText(so) AndAlso cpOwner.TryGetValue(tal - 1, cpPos) Then
                            tp = New PointD(cpPos.X + tp.X, cpPos.Y + tp.Y)
                            lt = tp
                        End If
                    End If
                    Dim just As Integer = JustificationOf(so, ly)
                    ' With no justification set, the default is 5 when the text is box-placed or
                    ' has chain flags, and otherwise the layer's 60966 value or 7.
                    If just = 0 Then just = If(so.Has(60954) OrElse so.GetInt(60503, 0) <> 0, 5,
                        If(ly Is Nothing, 7, ly.GetInt(60966, 7)))
                    Dim hasText As Boolean = Not String.IsNullOrEmpty(ltxt)
                    ' Chained text: anchored by the text number (60502) of an already placed text,
                    ' inheriting its justification.
                    Dim cRef As EdbRef? = so.GetRef(60502)
                    Dim cMode As Integer = so.GetInt(60503, 0)
                    Dim backLink As Integer = 0
                    Dim chainTarget As PlacedText = Nothing
                    ' The anchor must already be in placed, so a reference to a later or unknown
                    ' text number falls through to the unchained branch.
                    If cRef.HasValue AndAlso Not cRef.Value.IsNull AndAlso
                       placed.TryGetValue(cRef.Value.SubId, chainTarget) Then
                        just = chainTarget.J   ' anchored subobjects inherit the justification of the anchor
                        If Not chainTarget.Visible Then
                            ' An invisible anchor: the chained text takes its position
                            tp = chainTarget.Pos
                        ElseIf (cMode And 120) <> 0 Then
                            ' Bits 8 and 16 (24) and bits 32 and 64 (96) are chain directions. A
                            ' chain root with only one of the two groups replaces all of this
                            ' text's 120 bits with that group. For example, cMode 8 under root
                            ' flags 16 becomes mode 16.
                            Dim chainMode As Integer = cMode
                            If (cMode And 24) <> 0 AndAlso (chainTarget.RootFlags And 24) <> 0 Then
                                chainMode = (cMode And Not 24) Or (chainTarget.RootFlags And 24)
                            End If
                            If (chainTarget.RootFlags And 96) <> 0 AndAlso (chainTarget.RootFlags And 24) = 0 Then
                                chainMode = (cMode And Not 120) Or (chainTarget.RootFlags And 96)
                            End If
                            If (chainTarget.RootFlags And 24) <> 0 AndAlso (chainTarget.RootFlags And 96) = 0 Then
                                chainMode = (cMode And Not 120) Or (chainTarget.RootFlags And 24)
                            End If
                            ' If neither the root nor the mode has a 96 bit and the root has no
                            ' 120 bits, bit 16 is turned into bit 8.
                            If (chainTarget.RootFlags And 120) = 0 AndAlso (chainMode And 96) = 0 AndAlso
                               (chainMode And 16) <> 0 Then
                                chainMode = (chainMode And Not 16) Or 8
                            End If
                            ' A 96-group mode falls back to plain 8 when 60965 has bit 16 and
                            ' 60967 is positive; clearing 112 also removes bit 16.
                            If (chainMode And 96) <> 0 AndAlso (so.GetInt(60965, 0) And 16) <> 0 AndAlso
                               so.GetDouble(60967, 0) > 0 Then
                                chainMode = (chainMode And Not 112) Or 8
                            End If
                            tp = ChainPosition(chainTarget, chainMode, ltxt, th, just, lineFactor,
                                               so.GetDouble(64001, 0))
                            ' The final mode is kept so the capsule flag can be set just before
                            ' drawing.
                            backLink = chainMode
                        ElseIf lt IsNot Nothing AndAlso
                               Math.Abs(lt.Value.X - chainTarget.Pos.X) < 0.001 AndAlso
                               Math.Abs(lt.Value.Y - chainTarget.Pos.Y) < 0.001 Then
                            ' Own :60501 equal to the anchor position
                            tp = ChainPosition(chainTarget, If((chainTarget.RootFlags And 24) = 16, 16, 8),
                                               ltxt, th, just, 1, 0)
                        ElseIf lt IsNot Nothing Then
                            ' A differing own :60501 keeps its position
                        Else
                            ' A chained text with no own offset and no chain flags is placed by
                            ' mode 8.
                            tp = ChainPosition(chainTarget, 8, ltxt, th, just, lineFactor, 0)
                        End If
                    Else
                        chainTarget = Nothing
                        ' Centre the text together with the visible texts chained to it
                        If hasText AndAlso (cMode And 128) <> 0 AndAlso (cMode And 32) <> 0 Then
                            Select Case just
                                Case 2, 5, 8, 11
                                    Dim parSpacing As Double = 0
                                    Dim parSeen As New HashSet(Of Integer) From {so.GetInt(60004, -1)}
                                    ' Passes repeat until one adds no new text number, so chains
                                    ' are found whatever their order in subObjects; parSeen stops
                                    ' cycles.
                                    Dim parLoop As Boolean = True
                                    While parLoop
                                        parLoop = False
                                        For Each x As EdbSubObject In subObjects
                                            Dim nref As EdbRef? = x.GetRef(60502)
                                            If x.Kind = T_PROPTEXT AndAlso nref.HasValue AndAlso
                                               Not nref.Value.IsNull AndAlso parSeen.Contains(nref.Value.SubId) Then
                                                Dim nk As Integer = x.GetInt(60004, -1)
                                                If parSeen.Add(nk) Then
                                                    parLoop = True
                                                    Dim nly As EdbRecord = _project.Layer(x.GetInt(60411, -1))
                                                    If IsVisible(x) AndAlso LayerVisible(nly) Then
                                                        Dim txt As String = ChainedPropertyText(x, f)
                                                        If Not String.IsNullOrEmpty(txt) Then parSpacing += ChainGap +
                                                               Math.Max(0, x.GetDouble(64001, 0)) + TextLayout.Measure(txt, TextHeight(x, nly), FontStyle.Regular)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End While
                                    Dim pAngle As Double = TextAngle(so)
                                    ' The text moves back by half the summed length along its
                                    ' angle. For example, two chained texts of width 10 with gaps
                                    ' of 1 give a sum of 22 and a shift of 11.
                                    tp = New PointD(tp.X - parSpacing / 2 * Math.Cos(pAngle),
                                                    tp.Y - parSpacing / 2 * Math.Sin(pAngle))
                            End Select
                        End If
                    End If
                    Dim trecNr As Integer = so.GetInt(60004, -1)
                    Dim tAngle As Double = TextAngle(so)
                    ' Chained text takes the anchor's angle unless it has its own direction :60962
                    Dim chainFlip As Double = 0
                    Dim crossTabPid As Boolean = (pid = 24300 OrElse pid = 24350 OrElse pid = 24301) AndAlso
                        f.Table IsNot Nothing AndAlso String.Equals(f.Table.Name, "IPoint", StringComparison.OrdinalIgnoreCase)
                    ' An explicit 60962 angle of zero counts as no own direction, so the text
                    ' still inherits the anchor's angle.
                    Dim vendorSuppressed As Boolean =
                        so.Has(60962) AndAlso Math.Abs(so.GetDouble(60962, 0)) < 0.000001
                    If chainTarget IsNot Nothing Then
                        If Not so.Has(60962) OrElse vendorSuppressed OrElse crossTabPid OrElse Not chainTarget.Visible Then
                            ' chainFlip is the difference in degrees; an anchor at pi/2 and an own
                            ' angle of 0 give 90.
                            chainFlip = (chainTarget.Angle - tAngle) * 180 / Math.PI
                            tAngle = chainTarget.Angle
                        End If
                    End If
                    ' Empty text still serves as an anchor and is registered; an empty chained
                    ' text registers its anchor.
                    If hasText OrElse chainTarget Is Nothing Then
                        placed(trecNr) = New PlacedText With {.Pos = tp, .Visible = hasText,
                        .Height = th, .Width = If(hasText, TextLayout.Measure(ltxt, th, FontStyle.Regular), 0),
                        .J = just, .Angle = tAngle, .Lines = If(hasText, TextLayout.LineCount(ltxt), 1),
                         .LineFactor = lineFactor, .RootFlags = ChainRootFlags(chainTarget, cMode),
                        .After = If(hasText, Math.Max(0, so.GetDouble(64001, 0)), 0)}
                    Else
                        placed(trecNr) = chainTarget
                    End If
                    If hasText Then
                        Dim tPos As PointD = tp
                        ' The label flag on the tag extents is set only for tag property ids and
                        ' is cleared in Finally even if drawing throws.
                        Dim tagExt As SymbolExtents = If(TagPids.Contains(pid), _tagExtents, Nothing)
                        If tagExt IsNot Nothing Then tagExt.InLabel = True
                        Try
                            ' _capsuleInRow is shared instance state set before each draw; it is
                            ' True only when the final chain mode used a 96 bit and no 24 bit.
                            _capsuleInRow = (backLink And 96) <> 0 AndAlso (backLink And 24) = 0
                            DrawTextObject(so, ly, tPos, ltxt, ColorOf(so, ly), layer, sink,
                                chainFlip, just)
                        Finally
                            If tagExt IsNot Nothing Then tagExt.InLabel = False
                        End Try
                        ' Link positions are absolute: the symbol position plus the text offset,
                        ' with the angle turned into degrees.
                        Dim sym As PointD = f.GetPointOrZero(PID_SYM_POS)
                        Dim rot As Double = tAngle * 180 / Math.PI
                        If tpage IsNot Nothing Then
                            ' titem is read whenever tpage is set, so any branch that fills tpage
                            ' is expected to fill titem too.
                            AddLink(sym.X + tPos.X, sym.Y + tPos.Y, ltxt, th, rot, just, tpage, titem.GetPointOrZero(PID_SYM_POS), _project.ResolveFunctionProperty(20010, 0, titem, 0) & " on " & tpage.ToString())
                        ElseIf pid = 1003 AndAlso so.GetInt(60773, 0) <> 0 Then
                            AddStructureLink(sym.X + tPos.X, sym.Y + tPos.Y, ltxt, th, rot, just, so.GetInt(60773, 0), _project.StructureOf(f))
                        End If
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' A text with no anchor becomes its own chain root with its flags. Under an anchor that
    ''' already has any of the 120 bits, the anchor's root flags pass through unchanged. Otherwise
    ''' this text's 120 bits are added, so root 4 with flags 14 gives 12.
    ''' </summary>
    Private Shared Function ChainRootFlags(ap As PlacedText, flags As Integer) As Integer
        If ap Is Nothing Then Return flags
        Dim rp As Integer = 120
        If (ap.RootFlags And rp) <> 0 Then Return ap.RootFlags
        Return ap.RootFlags Or (flags And rp)
    End Function

End Class
End Namespace
