' Assigns a colour index, line type, layer, width and hidden flag to the drawn line segments of a
' sheet, and records colours and line types for symbol-reference nodes. Segment endpoints are
' joined into a key graph. Connections between junction groups are routed along shortest segment
' paths, and their properties are written onto those segments, with precedence rules for
' conflicts. Segments still uncoloured then take colours from function points, from propagation
' across paired points and symbol references, and from point names. Groups at busy symbol
' references that reach no live function point are then cleared, and intermediate state lives in a
' ColorGroupData object whose arrays its delegates read.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
  Partial Public Class PageRenderer

    ' -- colouring connected lines from their connections, symbols and line groups -------
    Private Sub ColorSegments(sheet As Sheet, segs As List(Of Segment))
      ' The data object is later read through delegates such as ResolveChainKey, IsFreeLane and
      ' GetColor, so the arrays they need are filled in before those delegates run.
      Dim data = New ColorGroupData(Nothing)
      data.Renderer = Me
      data.Segs = segs
      ' With no segments nothing is allocated; every later array is sized by the segment count.
      If segs.Count = 0 Then Return
      Dim connAdj = ConnectionIndex()
      Dim n = segs.Count
      data.IsMarked = New Boolean(n - 1) {}
      data.IsHidden = New Boolean(n - 1) {}

      ' build points-graph for line connectivity
      data.ChainsByKey = New Dictionary(Of Long, List(Of (Integer, Long)))
      ' ChainsByKey maps each endpoint key to (segment index, opposite key) pairs, one per end, so
      ' every segment can be reached from both of its ends.
      For i = 0 To n - 1
        Dim ka = EndKey(segs(i).A), kb = EndKey(segs(i).B)
        AddAdj(data.ChainsByKey, ka, (i, kb)) : AddAdj(data.ChainsByKey, kb, (i, ka))
      Next

      ' line graph entries (including aliased points)
      Dim groupOf As New KeySelector(Of Long, Long)(AddressOf data.ResolveChainKey)
      ' Graph nodes are the non-negative endpoint keys plus the aliased touch keys that
      ' HasAliasedKey accepts; Distinct keeps a key found in both lists from being visited twice.
      Dim lineGraphIds = data.ChainsByKey.Keys.Where(Function(k) k >= 0).Concat(
          _touchAlias.Keys.Where(AddressOf data.HasAliasedKey)
          ).Distinct.ToList
      Dim graphIdSet As New HashSet(Of Long)(lineGraphIds)

      ' build list of all edges in the line-graph
      Dim touchGraphEdges = New List(Of (Integer, Long, Long, ConnEnd, Boolean))
      Dim edgeAdded As New HashSet(Of Integer)
      For Each id In lineGraphIds
        Dim ends As List(Of ConnEnd) = Nothing
        If Not connAdj.TryGetValue(id, ends) Then Continue For
        For Each e In ends
          If Not graphIdSet.Contains(e.Other) Then Continue For
          ' Both ends are mapped to junction groups; Long.MinValue means no group, and a
          ' connection whose ends share one group needs no path.
          Dim ga = groupOf(id), gb = groupOf(e.Other)
          If ga = Long.MinValue OrElse gb = Long.MinValue OrElse ga = gb Then Continue For
          ' A connection is direct when both keys are non-negative and share the bits above the
          ' low 16, which is where the owner sits (later split off with >> 16).
          Dim direct = id >= 0 AndAlso e.Other >= 0 _
            AndAlso (id >> 16) = (e.Other >> 16)
          ' Each connection id is listed once, although it is reached from both of its ends.
          If edgeAdded.Add(e.Id) Then touchGraphEdges.Add(
            (e.Id, ga, gb, e, direct))
        Next
      Next

      data.IsDone = New Boolean(n - 1) {}
      Dim conA = New Integer(n - 1) {}
      Dim conDirect = New Boolean(n - 1) {}
      Dim conPiece = New Boolean(n - 1) {}
      Dim conPageless = New Boolean(n - 1) {}
      Dim conCore = New Boolean(n - 1) {}
      data.IsOverride = New Boolean(n - 1) {}
      Dim conLT = New Boolean(n - 1) {}
      data.IsOpen = New Boolean(n - 1) {}
      data.EndIndex = New Integer(n - 1) {}
      data.StartIndex = New Integer(n - 1) {}
      data.Rank = New Integer(n - 1) {}
      For i = 0 To n - 1 : data.StartIndex(i) = -1 : Next

      ' Non-piece connections are applied first, then by ascending id; the conflict rules below
      ' compare against what an earlier connection left, so this order decides which claim wins.
      For Each edge In touchGraphEdges.OrderBy(Function(x) If(x.Item4.Piece, 1, 0) _
                                                ).ThenBy(Function(x) x.Item1)
        If Not edge.Item4.HasProps Then Continue For

        ' shortest path from one junction node to the other
        Dim prev As New Dictionary(Of Long, (Long, Integer))
        ' Breadth-first search between the two group keys; prev stores each reached key's
        ' predecessor and the segment used, and -1 marks the start so the walk back knows where to
        ' stop.
        prev(edge.Item2) = (Long.MinValue, -1)
        Dim q As New Queue(Of Long)
        q.Enqueue(edge.Item2)
        Dim found = False
        While q.Count > 0 AndAlso Not found
          Dim u = q.Dequeue()
          For Each nb In data.ChainsByKey(u)
            If Not prev.ContainsKey(nb.Item2) Then
              prev(nb.Item2) = (u, nb.Item1)
              If nb.Item2 = edge.Item3 Then found = True : Exit While
              ' Only negative keys are expanded, so a path may pass through bare line junctions
              ' but never through another non-negative point.
              If nb.Item2 < 0 Then q.Enqueue(nb.Item2)
            End If
          Next
        End While
        If Not found Then Continue For

        ' traverse again, writing colour/type on each line.
        Dim x = edge.Item3
        ' Walking prev back from the target visits each segment of the shortest path once.
        Do While prev(x).Item2 >= 0
          Dim px = prev(x)
          Dim shouldLeave As Boolean = False
          ' An external non-piece connection leaves a segment alone if it was claimed by a plain
          ' connection, one that is not core, piece, routed or pageless.
          If data.IsMarked(px.Item2) AndAlso Not edge.Item4.Piece _
                                  AndAlso edge.Item4.External _
                                  AndAlso conLT(px.Item2) Then
            shouldLeave = True
          ElseIf data.IsMarked(px.Item2) AndAlso Not edge.Item4.Piece Then
            ' Between non-piece claims, a pageless claim beats a non-pageless one; with equal
            ' flags the earlier claim stays only if the routed flags differ and its id is lower,
            ' e.g. earlier non-routed id 4 against routed id 9 keeps 4.
            If conPageless(px.Item2) <> edge.Item4.Pageless Then
              shouldLeave = conPageless(px.Item2)
            Else
              shouldLeave = (conDirect(px.Item2) <> edge.Item4.Routed AndAlso
                            conA(px.Item2) < edge.Item1)
            End If
          ElseIf data.IsMarked(px.Item2) AndAlso edge.Item4.Piece AndAlso
                 Not conPiece(px.Item2) Then
            ' A piece connection gives way to a non-piece claim only when that claim was core.
            shouldLeave = conCore(px.Item2)
          End If
          If shouldLeave Then
            If edge.Item4.Piece Then
              ' A piece connection that gives way still marks the segment open and stores its
              ' colour in EndIndex.
              data.IsOpen(px.Item2) = True : data.EndIndex(px.Item2) = edge.Item4.Color
            Else
              If edge.Item4.External AndAlso conLT(px.Item2) Then
                ' In the external-over-plain case, the shown colour and a line type go into
                ' StartIndex and Rank; a zero line type falls back to the one the line layer gives
                ' a T_LINE object.
                data.StartIndex(px.Item2) = ShownColorIndex(edge.Item4.Color, edge.Item4.LineLayer)
                Dim xlt = edge.Item4.LineType
                If xlt = 0 AndAlso edge.Item4.LineLayer > 0 Then
                  Dim li = _project.Layer(edge.Item4.LineLayer)
                  If li IsNot Nothing Then xlt = LineType(
                    New EdbSubObject With {.Kind = T_LINE}, li)
                End If
                data.Rank(px.Item2) = xlt
                If xlt <> 0 Then segs(px.Item2).OwnLineType = xlt
              End If
            End If
            If Options.Trace Then
              TraceLine("  connection {0}{1} leaves line {2} - {3} to the earlier {4}",
                edge.Item1, If(edge.Item4.Routed, " (wire / route)", ""),
                 CpText(segs(px.Item2).A), CpText(segs(px.Item2).B), conA(px.Item2))
            End If
            ' The earlier properties stay, and the walk moves on to the next segment of the path.
            x = px.Item1 : Continue Do
          End If

          ' set the pin
          conA(px.Item2) = edge.Item1 : conDirect(px.Item2) = edge.Item4.Routed
          conPageless(px.Item2) = edge.Item4.Pageless
          conCore(px.Item2) = edge.Item4.Core
          conLT(px.Item2) = Not edge.Item4.Core AndAlso Not edge.Item4.Piece _
                            AndAlso Not edge.Item4.Routed AndAlso Not edge.Item4.Pageless
          ' apply colour/line type
          If Options.Trace Then
            TraceLine("  connection {0}{1} -> line {2} - {3}: colour index {4}, line type {5}",
              edge.Item1, If(edge.Item4.Routed, " (wire / route)", ""),
              CpText(segs(px.Item2).A), CpText(segs(px.Item2).B),
              edge.Item4.Color, edge.Item4.LineType)
          End If
          ' A zero line type only applies to an unmarked segment, so it never erases a positive
          ' type set earlier.
          If edge.Item4.LineType > 0 OrElse Not data.IsMarked(px.Item2) Then
            segs(px.Item2).OwnLineType = edge.Item4.LineType
          End If
          ' pin and stash other properties
          data.IsMarked(px.Item2) = True : conPiece(px.Item2) = edge.Item4.Piece
          data.IsDone(px.Item2) = edge.Item5
          segs(px.Item2).ColorIndex = edge.Item4.Color
          data.IsOverride(px.Item2) = edge.Item4.LayerColor
          segs(px.Item2).LineLayer = edge.Item4.LineLayer
          segs(px.Item2).Width = edge.Item4.Width
          data.IsHidden(px.Item2) = (edge.Item4.Color < 0)
          x = px.Item1
        Loop
      Next

      ' lines joining a function point without a connection take the point's own colour
      For i = 0 To n - 1
        If data.IsMarked(i) Then Continue For
        For Each p In New ConnPoint() {segs(i).A, segs(i).B}
          If Not p.IsFunction Then Continue For
          Dim ends As List(Of ConnEnd) = Nothing
          If Not connAdj.TryGetValue(CpKey(p.Owner, p.Index), ends) Then Continue For
          ' tied is the first non-negative colour among this function point's connections, or -1
          ' if there is none.
          Dim tied = CInt(ends.Where(Function(x) x.Color >= 0) _
                       .Select(Function(x) x.Color).DefaultIfEmpty(-1).First)
          Dim innerOnly = ends.Where(Function(x) x.HasProps).ToList
          ' Several pageless connections with props that disagree on colour leave no colour at
          ' all, e.g. colours 3 and 5.
          If tied >= 0 AndAlso innerOnly.Count > 1 AndAlso
             innerOnly.All(Function(x) x.Pageless) _
             AndAlso innerOnly.Select(Function(x) x.Color).Distinct.Count > 1 Then
            tied = -1
          End If
          If tied >= 0 AndAlso segs(i).ColorIndex < 0 Then _
            segs(i).ColorIndex = tied
          ' claim the point's line type
          Dim lt = CInt(ends.Where(Function(x) x.LineType > 0) _
                       .Select(Function(x) x.LineType).DefaultIfEmpty(0).First)
          If lt > 0 AndAlso segs(i).OwnLineType = 0 Then segs(i).OwnLineType = lt
          ' Props without a usable colour hide the segment instead of leaving it with no colour.
          If tied < 0 AndAlso ends.Any(Function(x) x.HasProps) Then
            data.IsHidden(i) = True
          End If
        Next
      Next

      Dim typeByInstance As New Dictionary(Of Integer, Integer)
      For Each rec In _project.InstancesOf(sheet)
        typeByInstance(rec.Id) = rec.TypeId
      Next
      ' build symbols graph, symref-instance-id to connections
      Dim connAdjBySymbol As New Dictionary(Of Long, List(Of Integer))
      Dim connAdjBySymref As New Dictionary(Of Integer, List(Of Integer))
      ' A segment is indexed under every function point it touches and under every
      ' symbol-reference owner at its ends, so it may sit in several lists.
      For i = 0 To n - 1
        For Each p In New ConnPoint() {segs(i).A, segs(i).B}
          Dim tid As Integer
          If p.IsFunction Then
            AddIdx(connAdjBySymbol, CpKey(p.Owner, p.Index), i)
          ElseIf typeByInstance.TryGetValue(p.Owner, tid) AndAlso tid = T_SYMBOLREF Then
            Dim lstSymref As List(Of Integer) = Nothing
            If Not connAdjBySymref.TryGetValue(p.Owner, lstSymref) Then
              lstSymref = New List(Of Integer) : connAdjBySymref(p.Owner) = lstSymref
            End If
            lstSymref.Add(i)
          End If
        Next
      Next

      ' seed the resultant colour array with author colours
      data.Lanes = New Integer(n - 1) {}
      ' Segments coloured by layer start at -1 in Lanes, the working colour array of the
      ' propagation.
      For i = 0 To n - 1 : data.Lanes(i) = If(data.IsOverride(i), -1, segs(i).ColorIndex) : Next

      ' propagate effective colours indirectly
      Dim touched As New IndexSelector(Of Integer, Boolean)(AddressOf data.IsFreeLane)
      Dim any = True, iter = 0
      ' Passes repeat while any segment is assigned, capped at 1000 so repeated reassignment
      ' cannot run forever.
      While any AndAlso iter < 1000
        any = False : iter += 1
        ' ... off a connected instance / symbolref
        For Each kv In connAdjBySymbol
          ' Keys keep the owner above bit 16 and the point index in the low 16; index Xor 1 picks
          ' the paired point, e.g. 4 pairs with 5, so a colour crosses to the other side.
          Dim owner = CInt(kv.Key >> 16), idx = CInt(kv.Key And &HFFFFL)
          Dim backer As List(Of Integer) = Nothing
          If connAdjBySymbol.TryGetValue(CpKey(owner, idx Xor 1), backer) Then
            ' The first non-negative colour on the paired point's segments is copied onto this
            ' point's segments that IsFreeLane accepts.
            Dim back = CInt(backer.Where(AddressOf data.IsNotSkipped _
                                    ).Select(AddressOf data.GetColor _
                                    ).Where(Function(c) c >= 0).DefaultIfEmpty(-1).First)
            If back >= 0 Then
              For Each i In kv.Value
                If touched(i) Then data.Lanes(i) = back : any = True
              Next
            End If
          End If
        Next
        For Each kv In connAdjBySymref
          ' Free segments at one symbol reference all take the first colour found among its active
          ' segments.
          Dim back = CInt(kv.Value.Where(AddressOf data.IsActive _
                                    ).Select(AddressOf data.GetColorIndex _
                                    ).Where(Function(c) c >= 0).DefaultIfEmpty(-1).First)
          If back >= 0 Then
            For Each i In kv.Value
              If touched(i) Then data.Lanes(i) = back : any = True
            Next
          End If
        Next
      End While
      ' lines still without a colour take the propagated one
      For i = 0 To n - 1
        ' Propagated colours only fill segments that have no colour and are neither hidden nor
        ' claimed by a connection.
        If segs(i).ColorIndex < 0 AndAlso Not data.IsHidden(i) AndAlso
           Not data.IsMarked(i) AndAlso data.Lanes(i) >= 0 Then segs(i).ColorIndex = data.Lanes(i)
      Next

      ' colour and width by the name of the connected points
      Dim nameColors = PotentialColorsByName()
      Dim nameWidth = PotentialWidthsByName()
      If nameColors.Count > 0 OrElse nameWidth.Count > 0 Then
        Dim done As Boolean() = New Boolean(n - 1) {}
        For i As Integer = 0 To n - 1
          If done(i) Then Continue For
          ' A coloured start is skipped unless widths may still apply; flooded segments are marked
          ' done and never start a chain again.
          If segs(i).ColorIndex >= 0 AndAlso nameWidth.Count = 0 Then Continue For
          Dim chain As New List(Of Integer), chainNodes As New List(Of ConnPoint)
          Dim work As New Stack(Of Integer) : work.Push(i) : done(i) = True
          While work.Count > 0
            Dim w = work.Pop() : chain.Add(w)
            For Each p As ConnPoint In {segs(w).A, segs(w).B}
              ' Function points end the flood and are collected for the name lookup.
              If p.IsFunction Then chainNodes.Add(p) : Continue For
              Dim nbors As List(Of (Integer, Long)) = Nothing
              If data.ChainsByKey.TryGetValue(EndKey(p), nbors) Then
                For Each nb In nbors
                  If Not done(nb.Item1) Then done(nb.Item1) = True : work.Push(nb.Item1)
                Next
              End If
            Next
          End While
          ' Every function point must carry tag 1 in the top four bits of its owner; the lower 28
          ' bits give the id whose name is looked up.
          If chainNodes.Count = 0 OrElse Not chainNodes.All(Function(x) _
                                    (x.Owner >> 28) = 1) Then Continue For
          Dim names = New List(Of String)(chainNodes.Select(Function(x) IPointName(x.Owner And &HFFFFFFF) _
                          ).Distinct(StringComparer.OrdinalIgnoreCase))
          ' A rule applies only when all points of the chain share one non-empty name, compared
          ' without case.
          If names.Count <> 1 OrElse String.IsNullOrEmpty(names(0)) Then Continue For
          Dim tc As Integer : Dim width As Double
          If nameWidth.TryGetValue(names(0), width) Then
            For Each idx In chain
              If segs(idx).Width < 0 Then segs(idx).Width = width
            Next
          End If
          ' The name colour covers the whole chain only if no segment already shows a colour and
          ' at least one is anchored.
          If Not chain.Any(AddressOf data.HasShownColor) AndAlso nameColors.TryGetValue(names(0), tc) Then
            If chain.Any(AddressOf data.IsAnchored) Then
              For Each idx In chain : segs(idx).ColorIndex = tc : Next
            End If
          End If
        Next
      End If

      data.LeadsNowhereCache = New Dictionary(Of Integer, Boolean)
      Dim dishMap As New IpIdResolver(Of Integer, Boolean)(AddressOf data.IsCachedDeadEnd)
      For Each kv3 In connAdjBySymref

        ' symrefs that bind 3 or more connections
        If kv3.Value.Count < 3 Then Continue For
        ' Keys equal to dish are skipped, so the flood never passes through this symbol reference;
        ' owner 7 gives -8.
        Dim dish = -(kv3.Key + 1L)
        For Each co In kv3.Value
          If segs(co).ColorIndex < 0 Then Continue For
          Dim grp As New List(Of Integer), seen As New HashSet(Of Integer) From {co}
          Dim work As New Stack(Of Integer) : work.Push(co) : Dim litBy = False
          ' Segments are collected until a function point is reached; points tagged 1 whose id
          ' dishMap reports as a dead end do not count.
          While work.Count > 0 AndAlso Not litBy
            Dim w = work.Pop() : grp.Add(w)
            For Each p As ConnPoint In {segs(w).A, segs(w).B}
              Dim k = EndKey(p) : If k = dish Then Continue For
              If p.IsFunction Then
                If (p.Owner >> 28) = 1 AndAlso dishMap(p.Owner And &HFFFFFFF) Then Continue For
                litBy = True : Exit While
              End If
              Dim nbors As List(Of (Integer, Long)) = Nothing
              If data.ChainsByKey.TryGetValue(k, nbors) Then
                For Each nb In nbors
                  If seen.Add(nb.Item1) Then work.Push(nb.Item1)
                Next
              End If
            Next
          End While

          If Not litBy Then
            For Each c In grp
              ' A group reaching no live function point loses its colour, except segments claimed
              ' by a non-piece connection.
              If Not data.IsMarked(c) OrElse conPiece(c) Then segs(c).ColorIndex = -1
            Next
          End If
        Next
      Next

      ' colour and line type of the symref nodes
      Dim nodeState As ColorNodeState = Nothing
      For Each kv4 In connAdjBySymref
        ' Each node state receives the previous one through its constructor.
        nodeState = New ColorNodeState(nodeState)
        nodeState.Data = data
        nodeState.Owner = kv4.Key
        Dim coNos = kv4.Value.Where(AddressOf nodeState.ConnectsToOwnerEndpoint).ToList
        ' Every owner is added to _nodesOnTop, including those skipped below.
        _nodesOnTop.Add(nodeState.Owner)
        If coNos.Where(AddressOf data.IsOpenStart).ToList.Count > 0 Then _
          Continue For
        ' A StartIndex wins first, and the first non-zero Rank becomes the node's line type.
        Dim clr = CInt(coNos.Select(AddressOf data.GetStartIndex _
                    ).Where(Function(c) c >= 0).DefaultIfEmpty(-1).First)
        If clr >= 0 Then
          _nodeColor(nodeState.Owner) = clr
          Dim bt = CInt(coNos.Select(AddressOf data.GetRank _
                      ).Where(Function(t) t <> 0).DefaultIfEmpty(0).First)
          If bt <> 0 Then _nodeLineType(nodeState.Owner) = bt
          Continue For
        End If
        If coNos.Count > 0 Then
          ' Next the first shown colour of the owner-end segments is used; a hidden anchored
          ' segment blocks the fallback.
          clr = CInt(coNos.Select(AddressOf data.GetShownColor _
                    ).Where(Function(c) c >= 0).DefaultIfEmpty(-1).First)
          If clr >= 0 Then _nodeColor(nodeState.Owner) = clr : Continue For
          If coNos.Any(AddressOf data.IsHiddenAnchored) Then Continue For
        End If
        ' Last, any segment of the symbol reference may supply its display colour.
        clr = CInt(kv4.Value.Select(AddressOf data.GetDisplayColor _
                    ).Where(Function(c) c >= 0).DefaultIfEmpty(-1).First)
        If clr >= 0 Then _nodeColor(nodeState.Owner) = clr
      Next
    End Sub
  End Class

End Namespace
