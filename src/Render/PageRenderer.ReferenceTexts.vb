Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer



    ''' <summary>I-point destination label, e.g. "=1GF7K1-A1-X1:13" (no type/plant prefix).</summary>
    Private Function IPointDestination(f As EdbRecord) As String
        Dim tSheet As Sheet = Nothing, tRec As EdbRecord = Nothing
        ' Only the resolved target record is used. An empty reference text or a missing record
        ' gives no label.
        If String.IsNullOrEmpty(CrossReference(24300, f, tSheet, tRec)) OrElse tRec Is Nothing Then Return Nothing
        Dim pt = 0
        Dim dev As EdbRecord = _project.FirstDeviceAt(tRec, pt)
        If dev Is Nothing Then Return Nothing
        Dim tag = EplanProject.DeviceTag(dev, _sheet)
        Dim [sub] = EplanProject.SubDeviceTag(dev)
        If [sub] IsNot Nothing Then tag = [sub]
        If String.IsNullOrEmpty(tag) Then Return Nothing
        ' A bare tag gets a leading "-", e.g. "K1" becomes "-K1". Tags already starting with "-",
        ' "=" or "+" are kept.
        If Not tag.StartsWith("-"c) AndAlso Not tag.StartsWith("="c) AndAlso Not tag.StartsWith("+"c) Then tag = "-" & tag
        ' The structure prefix is added only to tags not starting with "=" or "+", and only when
        ' the sheet has a record.
        If Not tag.StartsWith("="c) AndAlso Not tag.StartsWith("+"c) AndAlso _sheet IsNot Nothing AndAlso _sheet.Record IsNot Nothing Then tag = EplanProject.StructurePrefix(dev, _sheet.Record) & tag
        Dim fkt = dev.GetInt(61381, 0)
        If fkt = 100 OrElse fkt = 101 Then
            If Not String.IsNullOrEmpty(dev.GetUser(20030, 0)) Then tag &= ":" & dev.GetUser(20030, 0)
        End If
        Dim pdl = EplanProject.PointDesignation(dev, pt)
        Dim pdl2 = _project.PointGroup(dev)
        ' Point group and designation are joined only when both exist, e.g. "X1" and "13" give
        ' "X1:13". Without a designation, 20447 and 20406 are joined with no separator.
        If Not String.IsNullOrEmpty(pdl2) AndAlso Not String.IsNullOrEmpty(pdl) Then
            pdl = pdl2 & ":" & pdl
        ElseIf String.IsNullOrEmpty(pdl) AndAlso Not String.IsNullOrEmpty(dev.GetUser(20406, 0)) Then
            pdl = dev.GetUser(20447, 0) & dev.GetUser(20406, 0)
        End If
        Return tag & If(String.IsNullOrEmpty(pdl), "", ":" & pdl)
    End Function

    Private Shared Function IsFlaggedPlugPin(x As EdbRecord) As Boolean
        Dim fkt = x.GetInt(61381, 0)
        Return fkt >= 100 AndAlso fkt < 200 AndAlso
               x.GetInt(60195, 0) = 0 AndAlso
               (x.GetInt(60189, 0) And 1) <> 0 AndAlso
               x.GetInt(60147, 0) <> 248
    End Function

    ''' <summary>True when f has no chain partner among the other lines and none of the
    ''' other lines is left without a chain partner either.</summary>
    Private Function IsOpenChainEnd(f As EdbRecord, others As List(Of EdbRecord)) As Boolean
        ' An empty list never counts as an open chain end.
        If others.Count = 0 Then Return False
        ' The partner is already caught right at f's own end: a complete wire.
        If _project.ChainPartner(f, others) IsNot Nothing Then Return False
        ' f is in the pool, so f may serve as the partner of a lone other line.
        Return UnpairedChainEnds(f, others).Count = 0
    End Function

    ''' <summary>The other lines that have no chain partner among f and the other
    ''' lines.</summary>
    Private Function UnpairedChainEnds(f As EdbRecord, others As List(Of EdbRecord)) As List(Of EdbRecord)
        ' A copy, so adding f never changes the caller's list.
        Dim all = New List(Of EdbRecord)(others)
        all.Add(f)
        Return others.Where(Function(x) _project.ChainPartner(x, all) Is Nothing).ToList()
    End Function

    ''' <summary>True when x lies on the same page inside the footprint of box.
    ''' T_RECT points are box-local -- offset by the box symbol position.</summary>
    Private Function InsideBlackBox(box As EdbRecord, x As EdbRecord) As Boolean
        If _project.PageOf(x) IsNot _project.PageOf(box) Then Return False
        Dim bp = box.GetPointOrZero(PID_SYM_POS), xp = x.GetPointOrZero(PID_SYM_POS)
        For Each so In box.SubObjects
            If so.Kind <> T_RECT Then Continue For
            Dim p0 = so.GetPointOrZero(61651), p1 = so.GetPointOrZero(61652)
            ' Min/Max let the two corners be stored in either order. The rectangle is local to the
            ' box, so the box position is added.
            Dim l = bp.X + Math.Min(p0.X, p1.X), r = bp.X + Math.Max(p0.X, p1.X)
            Dim b = bp.Y + Math.Min(p0.Y, p1.Y), t = bp.Y + Math.Max(p0.Y, p1.Y)
            ' The 0.001 tolerance counts points lying on an edge as inside despite rounding.
            If xp.X >= l - 0.001 AndAlso xp.X <= r + 0.001 AndAlso
               xp.Y >= b - 0.001 AndAlso xp.Y <= t + 0.001 Then Return True
        Next
        Return False
    End Function

    Private Function BoxReferenceText(f As EdbRecord, ByRef target As Sheet, ByRef targetRec As EdbRecord) As String
        ' Cleared first so that every early return leaves both outputs Nothing.
        target = Nothing : targetRec = Nothing
        If f.GetInt(60147, 0) = 7 Then Return Nothing
        If f.GetInt(60147, 0) = 3 Then
            ' Contact repeat: the places of the normal representations with the same
            ' XRef number; with XrefJustOne only the first normal representation.
            If Not _project.XrefPlcPairOnOverview Then Return Nothing
            Dim r0 = _project.NormalRepresentation(f)
            If r0 Is Nothing Then Return Nothing
            Dim xrl = f.GetInt(61383, 0)
            ' A zero XRef number on either side counts as a match. The reference is dropped only
            ' when both numbers are non-zero and differ.
            If xrl <> 0 AndAlso r0.GetInt(61383, 0) <> 0 AndAlso r0.GetInt(61383, 0) <> xrl Then Return Nothing
            If Not _project.XrefJustOne Then Return ReferenceTo(_project.NormalRepresentations(f).Where(Function(x) xrl = 0 OrElse x.GetInt(61383) = 0 OrElse x.GetInt(61383) = xrl).ToList(), f, target, targetRec, False, True, True, False)
            Return ReferenceTo({r0}, f, target, targetRec, False, True, False, False)
        End If
        ' Overview representation: referenced when the XRef numbers agree.
        If _project.XrefPlcPairOnOverview AndAlso f.GetInt(61381, 0) = 300 Then
            Dim nonPars As Boolean
            Dim r = _project.OverviewRepresentation(f, nonPars)
            Dim xr = f.GetInt(61383, 0)
            If r IsNot Nothing AndAlso xr <> 0 AndAlso r.GetInt(61383, 0) <> 0 AndAlso r.GetInt(61383, 0) <> xr Then Return Nothing
            If r IsNot Nothing Then Return ReferenceTo({r}, f, target, targetRec, False, True, False, False)
            ' An overview with no representation but nonPars set gets no reference at all, instead
            ' of falling through to the box reference.
            If nonPars Then Return Nothing
        End If
        ' No box reference when a 301 part of the same function lies on this sheet.
        If (f.GetInt(60195, 0) And 1) <> 0 AndAlso f.GetInt(61381, 0) = 300 AndAlso _sheet IsNot Nothing AndAlso _project.OtherParts(f).Any(Function(x) x.GetInt(61381, 0) = 301 AndAlso _project.PageOf(x) Is _sheet) Then Return Nothing
        Return BoxReference(f, target, targetRec)
    End Function

    ''' <summary>Reference labels of the 301 parts belonging to f, one per line.</summary>
    Private Function BoxReference(f As EdbRecord, ByRef target As Sheet, ByRef targetRec As EdbRecord) As String
        Dim fa = f.GetUser(20406, 0)
        If Not String.IsNullOrEmpty(fa) AndAlso _sheet IsNot Nothing AndAlso _sheet.Kind = SheetKind.Page AndAlso
           _sheet.Record.GetInt(60047, 0) = 2 Then
            ' Every matching part is referenced, ordered by page and from top to bottom.
            Dim fixed = _project.OtherParts(f).Where(Function(x) x.GetInt(61381) = 301 AndAlso
                x.GetUser(20406) = fa AndAlso Not String.IsNullOrEmpty(x.GetUser(20100, 1)) AndAlso
                Not _project.HasStaleArticles(x)).OrderBy(Function(x) _project.Pages.IndexOf(_project.PageOf(x))).
                ThenByDescending(Function(x) x.GetPointOrZero(PID_SYM_POS).Y).ToList()
            If fixed.Count > 0 Then
                Dim parts = New List(Of String)()
                Dim firstTarget As Sheet = Nothing, firstRec As EdbRecord = Nothing
                For Each x In fixed
                    Dim tSheet As Sheet = Nothing, tRec As EdbRecord = Nothing
                    ' Each part is referenced on its own (all=False), so a part in f's own column
                    ' on this sheet yields Nothing and is left out, while the other parts still
                    ' appear.
                    Dim txt = ReferenceTo({x}, f, tSheet, tRec, True)
                    If Not String.IsNullOrEmpty(txt) Then
                        parts.Add(txt)
                        If firstTarget Is Nothing Then firstTarget = tSheet : firstRec = tRec
                    End If
                Next
                ' Target is the first part that produced text. If no part produced text, the
                ' general 301 lookup below is used instead.
                If parts.Count > 0 Then target = firstTarget : targetRec = firstRec : Return String.Join(vbLf, parts)
            End If
        End If
        Dim o = _project.OtherParts(f).Where(Function(x) x.GetInt(61381, 0) = 301).ToList()
        Dim fixedB = o.Where(Function(x) Not String.IsNullOrEmpty(x.GetUser(20100, 1)) AndAlso Not _project.HasStaleArticles(x)).ToList()
        ' Parts with 20100 and no stale articles are preferred. When there are none, every 301
        ' part is a candidate.
        If fixedB.Count > 0 Then o = fixedB
        Return ReferenceTo(o, f, target, targetRec, True)
    End Function

    ''' <summary>True for the connector text format that names the device a pin
    ''' is connected to.</summary>
    Private Shared Function IsConnectedDeviceFormat(fmt As String) As Boolean
        ' Ordinal prefix match, so culture settings never change the result. Empty or Nothing
        ' gives False.
        Return Not String.IsNullOrEmpty(fmt) AndAlso fmt.StartsWith("[20201<20404,", StringComparison.Ordinal)
    End Function

    ''' <summary>Full tag + point designation of the device a connector is wired to,
    ''' or Nothing for plug contacts (61383 = 1 or 6) and 300-functions.</summary>
    Private Function ConnectedDeviceText(f As EdbRecord) As String
        Dim pt = 0, ct = f.GetInt(61383, 0)
        If ct = 1 OrElse ct = 6 Then Return Nothing
        Dim t = _project.WiredTarget(f, 0, pt, True)
        If t Is Nothing Then Return Nothing
        Dim tft = t.GetInt(61381, 0)
        If tft = 300 Then Return Nothing
        ' Full structure tag at every level: on its own drawing just like elsewhere.
        Dim tag = EplanProject.FullDeviceTagAllLevels(t)
        If String.IsNullOrEmpty(tag) Then Return Nothing
        Dim dn As String
        If tft = 100 OrElse tft = 101 Then ' named pin of the plug/device
            dn = t.GetUser(20030, 0)
            If String.IsNullOrEmpty(dn) Then dn = t.GetString(PID_NAME)
        Else
            dn = EplanProject.PointDesignation(t, pt)
        End If
        Return tag & If(String.IsNullOrEmpty(dn), "", ":" & dn)
    End Function

    ''' <summary>Wired connection-point text: tag and point designation of the wired
    ''' target, else the point's own address.</summary>
    ''' <param name="noAddress">The point's own address is not shown.</param>
    ''' <param name="asDrawn">No redirection to the leftmost matching part.</param>
    Private Function WiredPointText(f As EdbRecord, Optional noAddress As Boolean = False, Optional asDrawn As Boolean = False) As String
        ' A literal text overrides everything else.
        Dim literal = f.GetUser(20402, 0)
        If Not String.IsNullOrEmpty(literal) Then Return literal
        ' Contact repeat: the text of its normal representation.
        If f.GetInt(60147, 0) = 3 Then
            Dim b As EdbRecord = _project.NormalRepresentation(f)
            If b Is Nothing Then Return Nothing
            ' Nothing when neither the repeat nor its normal representation has an address 20400.
            If String.IsNullOrEmpty(f.GetUser(20400, 0)) AndAlso String.IsNullOrEmpty(b.GetUser(20400, 0)) Then Return Nothing
            Return WiredPointText(b, noAddress)
        End If
        Dim ok = f.GetInt(61383, 0), inCable = f.GetInt(61381, 0) >= 300 AndAlso f.GetInt(61381, 0) < 400
        If inCable AndAlso Not asDrawn AndAlso Not String.IsNullOrEmpty(f.GetUser(20400, 0)) AndAlso _project.PageOf(f) IsNot Nothing Then
            ' Among the matching parts the one on the first page, leftmost, decides.
            Dim tb = f.GetString(PID_NAME)
            Dim cab = f.GetUser(20400, 0)
            ' Adding f itself keeps the sequence non-empty, so First cannot throw. OrderBy is
            ' stable, so parts with equal page and X keep their OtherParts order and f comes last.
            Dim least = _project.OtherParts(f).
                Where(Function(x) x.GetString(PID_NAME) = tb AndAlso x.GetUser(20400) = cab AndAlso x.GetInt(61383) = ok).
                Concat({f}).
                OrderBy(Function(x) _project.Pages.IndexOf(_project.PageOf(x))).
                ThenBy(Function(x) x.GetPointOrZero(PID_SYM_POS).X).First()
            ' Only a part other than f redirects. asDrawn=True on the recursive call keeps the
            ' chosen part from being redirected again.
            If Not ReferenceEquals(least, f) Then Return WiredPointText(least, noAddress, True)
        End If
        ' Order matters: a cable point without wires, or with 20438 = "1", yields Nothing before
        ' plug contacts (1 or 6) can fall back to their own address.
        If inCable AndAlso Not _project.HasWires(f) Then Return Nothing
        If inCable AndAlso f.GetUser(20438, 0) = "1" Then Return Nothing
        If inCable AndAlso (ok = 1 OrElse ok = 6) Then Return If(noAddress, Nothing, f.GetUser(20400, 0))
        If inCable AndAlso String.IsNullOrEmpty(f.GetUser(20400, 0)) Then Return Nothing
        Dim ind = 0
        ' A first wire that runs from a core to a terminal suppresses the text completely, the own
        ' address included.
        If _project.FirstWireIsCoreToTerminal(f) Then Return Nothing
        Dim t = _project.WiredTargetFirst(f, 0, ind, Not String.IsNullOrEmpty(f.GetUser(20400, 0)))
        Dim strip = False
        If t IsNot Nothing AndAlso t.GetInt(61381, 0) = 1302 Then
            ' Strip: the index counts only when all rows are named; with all rows
            ' unnamed the index is irrelevant.
            Dim rt As List(Of String) = t.GetStrings(PID_NAME)
            strip = rt.Count > 0 AndAlso rt.All(Function(x) Not String.IsNullOrEmpty(x)) AndAlso ind >= 0 AndAlso ind < rt.Count
            ' A strip whose rows are all unnamed is still referenced, with index -1 so no row
            ' designation is chosen. A strip with some named and some unnamed rows gets no tag and
            ' falls back to the point's own address.
            If Not strip AndAlso rt.All(Function(x) String.IsNullOrEmpty(x)) Then
                strip = True
                ind = -1
            End If
        End If
        If t IsNot Nothing AndAlso (t.GetInt(61381, 0) <> 1302 OrElse strip) Then
            Dim tg = EplanProject.DeviceTag(t, _sheet), [sub] = EplanProject.SubDeviceTag(t)
            Dim tgLa = If([sub] IsNot Nothing, "", (t.GetUser(20012, 0) & t.GetUser(20013, 0) & t.GetUser(20014, 0)).Trim())
            If [sub] IsNot Nothing Then tg = [sub]
            ' Puts a "-" in front of the 20012-20014 part inside the tag. For example, tg "=A1K1"
            ' with tgLa "K1" gives "=A1-K1". When that part is not found, "-" is put in front of
            ' the whole tag.
            If Not String.IsNullOrEmpty(tg) AndAlso tgLa.Length > 0 AndAlso Not tg.Contains("-" & tgLa) Then
                Dim ix = tg.IndexOf(tgLa, StringComparison.Ordinal)
                tg = If(ix >= 0, tg.Insert(ix, "-"), "-" & tg)
            End If
            ' Full tag, also on the own drawing.
            Dim own = If(_sheet IsNot Nothing AndAlso _sheet.Record IsNot Nothing, _sheet.Record, f)
            If Not String.IsNullOrEmpty(tg) AndAlso Not tg.StartsWith("="c) AndAlso Not tg.StartsWith("+"c) Then
                tg = EplanProject.StructurePrefix(t, own) & tg
            End If
            Dim td As String = EplanProject.PointDesignation(t, ind)
            ' For function 100 a non-empty 20030 always replaces the point designation. For 101 it
            ' is used only when the designation is empty.
            If String.IsNullOrEmpty(td) AndAlso (t.GetInt(61381, 0) = 100 OrElse t.GetInt(61381, 0) = 101) Then td = t.GetUser(20030, 0)
            If t.GetInt(61381, 0) = 100 AndAlso Not String.IsNullOrEmpty(t.GetUser(20030, 0)) Then td = t.GetUser(20030, 0)
            Dim tgr As String = If(t.GetInt(61381, 0) = 300 OrElse t.GetInt(61381, 0) = 1302, _project.PointGroup(t), Nothing)
            If Not String.IsNullOrEmpty(tgr) AndAlso Not String.IsNullOrEmpty(td) Then td = tgr & ":" & td
            If String.IsNullOrEmpty(td) AndAlso (t.GetInt(61381, 0) = 300 OrElse t.GetInt(61381, 0) = 1302) AndAlso Not String.IsNullOrEmpty(t.GetUser(20406, 0)) Then td = t.GetUser(20447, 0) & t.GetUser(20406, 0)
            If Not String.IsNullOrEmpty(tg) Then Return tg & If(String.IsNullOrEmpty(td), "", ":" & td)
        End If
        Return If(noAddress, Nothing, f.GetUser(20400, 0))
    End Function

    ''' <summary>Reference to the mating piece: its tag and point designation plus the
    ''' page and grid reference of its place.</summary>
    Private Function MateReference(f As EdbRecord, ByRef target As Sheet, ByRef targetRec As EdbRecord) As String
        target = Nothing : targetRec = Nothing
        If (f.GetInt(60195, 0) And 1) <> 0 Then Return Nothing
        If _sheet Is Nothing OrElse _sheet.Kind <> SheetKind.Page Then Return Nothing
        ' Only the first mating function of kind 101 is used, because the loop returns on it.
        For Each m In _project.MatingFunctions(f)
            If m.GetInt(61381, 0) <> 101 Then Continue For
            Dim mtg = _project.ResolveFunctionProperty(20010, 0, m, 0) ' possibly from the main function
            Dim mtd = m.GetUser(20030, 0)
            If String.IsNullOrEmpty(mtd) Then mtd = m.GetString(PID_NAME)
            Dim t = mtg & If(String.IsNullOrEmpty(mtd), "", ":" & mtd)
            Dim mtp = _project.PageOf(m)
            If mtp IsNot Nothing Then
                Dim mcol = RefColumn(m.GetPointOrZero(PID_SYM_POS).X, mtp)
                ' Target is set only when the mate has a page, so a label without a page reference
                ' has no navigation target.
                t &= " " & _project.PageReference(mtp, _sheet, False) & GridReference(mcol, m.GetPointOrZero(PID_SYM_POS).Y, mtp)
                target = mtp : targetRec = m
            End If
            Return If(t.Trim().Length = 0, Nothing, t.Trim())
        Next
        Return Nothing
    End Function

    ''' <summary>The box's X-centre in global coordinates.</summary>
    Private Shared Function BoxCentreX(r As EdbRecord) As Double
        Dim p = r.GetPointOrZero(PID_SYM_POS)
        Dim lo = r.GetPoint(60190), hi = r.GetPoint(60191)
        ' Falls back to the symbol position when either bound is missing.
        If Not lo.HasValue OrElse Not hi.HasValue Then Return p.X
        ' For example, symbol X 100 with bounds -10 and 30 gives a centre of 110.
        Return p.X + (lo.Value.X + hi.Value.X) / 2
    End Function

    ''' <summary>True when x is placed in the very same location as f.</summary>
    Private Function AtOwnPlace(f As EdbRecord, x As EdbRecord) As Boolean
        If _sheet Is Nothing OrElse _project.PageOf(x) IsNot _sheet Then Return False
        Dim fp = f.GetPointOrZero(PID_SYM_POS), xp = x.GetPointOrZero(PID_SYM_POS)
        ' Compares grid cells as text, so any two points in the same cell count as the same place.
        Return String.Equals(GridReference(RefColumn(fp.X, _sheet), fp.Y, _sheet), GridReference(RefColumn(xp.X, _sheet), xp.Y, _sheet), StringComparison.Ordinal)
    End Function

    ''' <summary>Page and grid reference of the candidates' places, one per line, or
    ''' Nothing.</summary>
    Private Function ReferenceTo(cand As IEnumerable(Of EdbRecord), f As EdbRecord, ByRef target As Sheet, ByRef targetRec As EdbRecord, Optional atBoxCentre As Boolean = False, Optional sameColumnToo As Boolean = False, Optional all As Boolean = False, Optional everyDrawing As Boolean = False) As String
        target = Nothing : targetRec = Nothing
        If _sheet Is Nothing OrElse _sheet.Kind <> SheetKind.Page Then Return Nothing
        ' Ordered by page, then by position, so the input order never determines
        ' the reference.
        Dim pairs = New List(Of (r As EdbRecord, pgIx As Integer, cx As Double))()
        For Each c In cand
            Dim tp = _project.PageOf(c)
            ' Candidates without a page are ignored.
            If tp IsNot Nothing Then pairs.Add((c, _project.Pages.IndexOf(tp), c.GetPointOrZero(PID_SYM_POS).X))
        Next
        If pairs.Count = 0 Then Return Nothing
        pairs = pairs.OrderBy(Function(o) o.pgIx).ThenBy(Function(o) o.cx).ToList()
        Dim texts = New List(Of String)()
        For Each q In pairs
            Dim c = q.r, tp = _project.Pages(q.pgIx)
            Dim tcol As String = RefColumn(If(atBoxCentre, BoxCentreX(c), c.GetPointOrZero(PID_SYM_POS).X), tp)
            ' No reference within the own column on the own sheet.
            If Not sameColumnToo AndAlso Not all AndAlso tp Is _sheet AndAlso tcol = RefColumn(f.GetPointOrZero(PID_SYM_POS).X, _sheet) Then Return Nothing
            Dim t = _project.PageReference(tp, _sheet, False) & GridReference(tcol, c.GetPointOrZero(PID_SYM_POS).Y, tp)
            ' A flagged f skips a target at its own place.
            If all AndAlso Not sameColumnToo AndAlso Not everyDrawing AndAlso tp Is _sheet AndAlso (f.GetInt(60189, 0) And 1) <> 0 AndAlso String.Equals(_project.PageReference(_sheet, _sheet, False) & GridReference(RefColumn(f.GetPointOrZero(PID_SYM_POS).X, _sheet), f.GetPointOrZero(PID_SYM_POS).Y, _sheet), t, StringComparison.Ordinal) Then Continue For
            ' Repeated page/grid texts are listed once unless everyDrawing is set.
            If Not texts.Contains(t) OrElse everyDrawing Then
                If target Is Nothing Then target = tp : targetRec = c
                texts.Add(t)
                If Not all Then Exit For
            End If
        Next
        Return If(texts.Count = 0, Nothing, String.Join(vbLf, texts))
    End Function

End Class
End Namespace
