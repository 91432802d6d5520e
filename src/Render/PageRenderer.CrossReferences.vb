' Builds the cross-reference text for one anchor record on the current page sheet, and also
' reports which sheet and record the reference points at. It starts from the project's other parts
' as candidates and narrows them with checks chosen from the anchor's properties. The chosen
' records end up in context.Excluded, or in a single hand-picked list, which is passed to
' ReferenceTo. Small filter objects carry parameters into predicates passed by AddressOf. Several
' of them hold the shared ChainRenderContext, so Candidates must be settled before a filter that
' reads it runs.
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer

    ''' <summary>
    ''' Returns Nothing when no reference applies. Otherwise it returns the text from ReferenceTo,
    ''' possibly several lines joined by LF, and fills target and targetRec through ByRef.
    ''' </summary>
    Private Function CrossReference(pid As Integer, f As Edb.EdbRecord,
            ByRef target As Model.Sheet, ByRef targetRec As Edb.EdbRecord) As String
        ' The context is created before the page check. Renderer and Anchor are set so that
        ' context methods bound by AddressOf below can reach this renderer and the anchor record.
        Dim context As New ChainRenderContext(Nothing)
        context.Renderer = Me
        context.Anchor = f
        ' Both outputs are cleared before any early return, so every Nothing result leaves them
        ' Nothing. The multi-line paths below also rely on target starting as Nothing to keep only
        ' the first hit.
        target = Nothing : targetRec = Nothing
        If _sheet Is Nothing OrElse _sheet.Kind <> SheetKind.Page Then Return Nothing

        ' Candidates is reassigned rather than changed in place at each step, so a list captured
        ' earlier, such as mainOthers, keeps its old contents.
        context.Candidates = _project.OtherParts(f)
        ' When 61381 is 100, only candidates accepted by UserFilter for the anchor's user value
        ' 20030 stay. A missing user value is matched as an empty string.
        If f.GetInt(61381, 0) = 100 Then
            Dim user As New UserFilter(Nothing)
            user.UserName = If(f.GetUser(20030, 0), "")
            context.Candidates = context.Candidates.Where(AddressOf user.MatchesUser).ToList
        End If
        ' For pid 24300, candidates are first limited to the anchor's sub-device. A found chain
        ' partner becomes the only referenced record; otherwise the unpaired chain ends are used.
        If pid = 24300 Then
            context.Candidates = context.Candidates.Where(AddressOf context.IsSameSubDeviceAsAnchor).ToList
            Dim partner = _project.ChainPartner(f, context.Candidates)
            If partner IsNot Nothing Then
                context.Excluded = New List(Of Edb.EdbRecord) From {partner}
            Else
                Dim loose = UnpairedChainEnds(f, context.Candidates)
                ' With no partner and no loose chain ends, nothing can be referenced.
                If loose.Count = 0 Then Return Nothing
                ' Loose ends in a different group are preferred. If that filter leaves none, all
                ' loose ends are used, so the list is never empty here.
                context.Excluded = loose.Where(AddressOf context.HasDifferentGroup).ToList
                If context.Excluded.Count = 0 Then context.Excluded = loose
            End If
        Else
            ' Anchors whose 60147 is 7, 38, 2 or, further down, 8 never get a reference.
            If f.GetInt(60147, 0) = 7 Then Return Nothing
            If f.GetInt(60147, 0) = 38 Then Return Nothing
            If f.GetInt(60147, 0) = 2 Then Return Nothing
            Dim fEt = f.GetInt(61381, 0)
            ' For 253, the range check matters. An anchor with 61381 = 1200 returns Nothing when
            ' every candidate has 60147 of 253 or 248. One with 61381 = 1350 skips this test.
            If f.GetInt(60147, 0) = 253 Then
                If fEt < 1300 OrElse fEt >= 1400 Then
                    If Not (context.Candidates.Any(
                            Function(x) Not (x.GetInt(60147, 0) = 253 OrElse
                                                x.GetInt(60147, 0) = 248))) Then
                        Return Nothing
                    End If
                End If
            End If
            If f.GetInt(60147, 0) = 8 Then Return Nothing
            ' Candidates with 60147 = 8 are always dropped, and those with 253 are dropped unless
            ' the anchor itself is 253.
            context.Candidates = context.Candidates.Where(Function(x) x.GetInt(60147, 0) <> 8).ToList
            If f.GetInt(60147, 0) <> 253 Then
                context.Candidates = context.Candidates.Where(Function(x) x.GetInt(60147, 0) <> 253).ToList
            End If
            ' mainOthers keeps the list as it is before records with 60147 = 7 are removed. The
            ' 1100 lookup further down searches for exactly those records.
            Dim mainOthers = context.Candidates
            context.Candidates = context.Candidates.Where(Function(x) x.GetInt(60147, 0) <> 7).ToList
            Dim partKind = f.GetInt(60195, 0)
            Dim flagged As List(Of Edb.EdbRecord)
            ' For a partKind-2 anchor with 60147 = 254 and code 1100, a second normal
            ' representation, when present, is the whole answer.
            If partKind = 2 AndAlso f.GetInt(60147, 0) = 254 AndAlso f.GetInt(61381, 0) = 1100 Then
                Dim second = _project.SecondRepresentationNormal(f)
                If second IsNot Nothing Then
                    Return ReferenceTo(New List(Of Edb.EdbRecord) From {second}, f, target, targetRec, False, False, False, False)
                End If
            End If
            ' flagged holds the partKind-2 candidates whose 60189 has bit 0 set and whose 60147 is
            ' not 248. For example, 60189 = 3 passes and 2 does not.
            flagged = context.Candidates.Where(Function(x) x.GetInt(60195, 0) = 2 AndAlso
                (x.GetInt(60189, 0) And 1) <> 0 AndAlso x.GetInt(60147, 0) <> 248).ToList
            ' A partKind-3 anchor with 60147 = 254 references the candidates with the same name
            ' and code. Any other partKind-3 anchor gets nothing.
            If partKind = 3 AndAlso f.GetInt(60147, 0) = 254 Then
                Dim named As New NamedKindFilter(Nothing)
                named.Name = f.GetString(PID_NAME)
                named.Code = f.GetInt(61381, 0)
                context.Excluded = context.Candidates.Where(AddressOf named.MatchesNameAndCode).ToList
            Else
                If partKind = 3 Then Return Nothing
                If partKind = 2 AndAlso HasPathContactImage(f) Then Return Nothing
                ' For a main-reference-kind anchor without 60189, when flagged records exist,
                ' named sub-device matches are used if any exist and the anchor has a name. Their
                ' owners are resolved and repeats removed.
                If partKind = 2 AndAlso Not f.Has(60189) AndAlso IsMainReferenceKind(f) AndAlso flagged.Count > 0 Then
                    Dim labelGroup As New LabelGroupContext(Nothing)
                    labelGroup.Context = context
                    labelGroup.Name = f.GetString(PID_NAME)
                    labelGroup.Code = f.GetInt(61381, 0)
                    Dim stack = context.Candidates.Where(AddressOf labelGroup.MatchesNamedSubDevice).ToList
                    If stack.Count > 0 AndAlso Not String.IsNullOrEmpty(labelGroup.Name) Then
                        context.Excluded = stack.Select(AddressOf context.ResolveOwner).Distinct().ToList
                    Else
                        ' Otherwise, flagged records matching both refs 60982 and 60984 are
                        ' preferred, falling back to all flagged ones. Either list is then limited
                        ' to the anchor's device.
                        Dim refPair As New RefPairFilter(Nothing)
                        refPair.FromRef = f.GetRef(60982)
                        refPair.ToRef = f.GetRef(60984)
                        Dim co = flagged.Where(AddressOf refPair.MatchesRefPair).ToList
                        context.Excluded = If(co.Count > 0, co, flagged)
                        context.Excluded = context.Excluded.Where(AddressOf context.IsWithinAnchorDevice).ToList
                    End If
                ElseIf partKind = 2 AndAlso Not f.Has(60189) AndAlso
                        (f.GetInt(61381, 0) = FluidDeviceDefinition OrElse f.GetInt(61381, 0) = 301) AndAlso
                        context.Candidates.Any(Function(x) x.GetInt(60195, 0) = 2 AndAlso (x.GetInt(60189, 0) And 1) <> 0) Then
                    ' All candidates with partKind 2 and bit 0 of 60189 set are taken, including
                    ' 248 ones. If any of them has 60147 = 3, only those are kept.
                    context.Excluded = context.Candidates.Where(
                        Function(x) x.GetInt(60195, 0) = 2 AndAlso (x.GetInt(60189, 0) And 1) <> 0).ToList
                    If context.Excluded.Any(Function(x) x.GetInt(60147, 0) = 3) Then
                        context.Excluded = context.Excluded.Where(Function(x) x.GetInt(60147, 0) = 3).ToList
                    End If
                ElseIf partKind = 2 AndAlso f.GetInt(61381, 0) = 301 AndAlso
                        (f.GetInt(60189, 0) And 1) <> 0 Then
                    ' An anchor with code 301 and bit 0 set starts from the unflagged partKind-2
                    ' candidates with code 301 or FluidDeviceDefinition.
                    context.Excluded = context.Candidates.Where(Function(x) x.GetInt(60195, 0) = 2 AndAlso
                        (x.GetInt(61381, 0) = 301 OrElse x.GetInt(61381, 0) = FluidDeviceDefinition) AndAlso
                        (x.GetInt(60189, 0) And 1) = 0).ToList
                    If f.GetInt(60147, 0) <> 3 Then
                        context.Excluded.AddRange(context.Candidates.Where(
                            Function(x) x.GetInt(60195, 0) = 2 AndAlso
                                x.GetInt(61381, 0) = 301 AndAlso
                                (x.GetInt(60189, 0) And 1) <> 0 AndAlso
                                x.GetInt(60147, 0) = 3))
                        context.Excluded.AddRange(context.Candidates.Where(AddressOf context.IsActiveKind301Link))
                        ' InsertRange at index 0 puts cross-page 300 records ahead of everything
                        ' collected so far, so they come first in the list given to ReferenceTo.
                        context.Excluded.InsertRange(0, context.Candidates.Where(AddressOf context.IsCrossPageKind300))
                    ElseIf Not context.Candidates.Any(AddressOf context.IsActiveKind301) Then
                        Dim pagesFilter As New PagesFilter(Nothing)
                        pagesFilter.Context = context
                        pagesFilter.Pages = context.Excluded.Where(
                            Function(x) x.GetInt(60147, 0) = 0).Select(
                            Function(x) _project.PageOf(x)).Where(Function(bp) bp IsNot Nothing).ToList
                        context.Excluded.AddRange(context.Candidates.Where(AddressOf pagesFilter.IsOnListedPage))
                    End If
                Else
                    If partKind = 2 AndAlso HasPathContactImage(f) Then Return Nothing
                    ' This branch needs 60189 to equal exactly 1, not just have bit 0 set.
                    ' Excluded starts empty here, and codes 200 to 299 first add unbound
                    ' candidates with the same code.
                    If partKind = 2 AndAlso f.GetInt(60189, 0) = 1 Then
                        Dim scope As New ExclusionScope(Nothing)
                        scope.Context = context
                        context.Excluded = New List(Of Edb.EdbRecord)
                        scope.Code = f.GetInt(61381, 0)
                        If scope.Code >= 200 AndAlso scope.Code < 300 Then
                            context.Excluded.AddRange(context.Candidates.Where(AddressOf scope.IsUnboundWithCode))
                        End If
                        Dim unbound As List(Of Edb.EdbRecord)
                        If f.GetInt(61381, 0) = 1100 Then
                            ' Code 1100 picks among mainOthers records with 60147 = 7, 61381 =
                            ' 5103 and 61382 = 2. They are sorted by page position, then by symbol
                            ' X, with a missing position counting as 0.
                            Dim ordered = mainOthers.Where(Function(x) x.GetInt(60147, 0) = 7 AndAlso
                                    x.GetInt(61381, 0) = 5103 AndAlso x.GetInt(61382, 0) = 2).OrderBy(
                                Function(x) _project.Pages.IndexOf(_project.PageOf(x))).ThenBy(
                                Function(x) x.GetPointOrZero(PID_SYM_POS).X).ToList
                            If ordered.Count > 0 Then
                                Dim index As Integer
                                ' User value 20018 is a 1-based index. "3" with five records picks
                                ' the third one; "7", "0" or text that is not a number falls back
                                ' to the first.
                                If Not Integer.TryParse(f.GetUser(20018, 0), index) OrElse index < 1 OrElse index > ordered.Count Then
                                    index = 1
                                End If
                                Return ReferenceTo(New List(Of Edb.EdbRecord) From {ordered(index - 1)}, f, target, targetRec, False, False, False, False)
                            End If
                        End If
                        ' This branch always returns. If any candidate sits on a page before the
                        ' anchor's page, the result is Nothing.
                        If f.GetInt(61381, 0) = 400 AndAlso Not _project.XrefJustOne Then
                            Dim earlier As New EarlierPageFilter(Nothing)
                            earlier.Filter = scope
                            earlier.MaxIndex = _project.Pages.IndexOf(_project.PageOf(f))
                            If context.Candidates.Any(AddressOf earlier.IsOnEarlierPage) Then Return Nothing
                            Dim lines As New List(Of String)
                            Dim pageGroup As PageGroupContext = Nothing
                            ' Each PageGroupContext wraps the previous one and is given the next
                            ' code in turn: 400, 401, 15, then 0.
                            For Each code In New Integer() {400, 401, 15, 0}
                                pageGroup = New PageGroupContext(pageGroup)
                                pageGroup.Filter = earlier
                                pageGroup.Code = code
                                Dim pins = context.Candidates.Where(AddressOf pageGroup.MatchesPinOfCode).ToList
                                If pins.Count <> 0 Then
                                    Dim groups As List(Of List(Of Edb.EdbRecord))
                                    ' A nonzero code forms one group. Code 0 splits its pins by
                                    ' 61381, so each kind is referenced separately.
                                    If pageGroup.Code <> 0 Then
                                        groups = New List(Of List(Of Edb.EdbRecord))
                                        groups.Add(pins)
                                    Else
                                        groups = pins.GroupBy(Function(x) x.GetInt(61381, 0)).Select(
                                            Function(g) g.ToList).ToList
                                    End If
                                    ' seen is a snapshot of the lines gathered before this code.
                                    ' Only code-0 lines are checked against it, and lines added
                                    ' within code 0 are not, so repeats across code-0 groups stay.
                                    Dim seen As New HashSet(Of String)(lines)
                                    For Each group In groups
                                        Dim candidates As List(Of Edb.EdbRecord)
                                        If pageGroup.Code <> 400 Then
                                            candidates = group
                                        Else
                                            ' Only code-400 pins are filtered by IsNotAtOwnPlace.
                                            candidates = group.Where(AddressOf context.IsNotAtOwnPlace).ToList
                                        End If
                                        If candidates.Count <> 0 Then
                                            Dim page As Model.Sheet = Nothing
                                            Dim rec As Edb.EdbRecord = Nothing
                                            Dim text = ReferenceTo(candidates, f, page, rec, False, True, True, pageGroup.Code <> 0)
                                            If Not String.IsNullOrEmpty(text) Then
                                                For Each line In text.Split(ControlChars.Lf)
                                                    If pageGroup.Code <> 0 OrElse Not seen.Contains(line) Then
                                                        lines.Add(line)
                                                    End If
                                                Next
                                                ' The outputs take the page and record of the first
                                                ' group that produced text; later groups add lines
                                                ' only.
                                                If target Is Nothing Then
                                                    target = page
                                                    targetRec = rec
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                            Return If(lines.Count = 0, Nothing, String.Join(vbLf, lines))
                        End If
                        ' This is reached for code 400 only when XrefJustOne is set, since the
                        ' branch above always returns. Candidates matching both refs replace the
                        ' empty Excluded list.
                        If f.GetInt(61381, 0) = 400 Then
                            Dim pairFilter As New RefPairFilter(Nothing)
                            pairFilter.FromRef = f.GetRef(60982)
                            pairFilter.ToRef = f.GetRef(60984)
                            Dim pair = context.Candidates.Where(AddressOf pairFilter.MatchesRefPair).ToList
                            If pair.Count > 0 Then
                                context.Excluded = pair
                            Else
                                ' Without a full ref-pair match, a match on the ToRef side alone
                                ' is returned at once. After that, partKind-2 candidates of code
                                ' 401 are tried.
                                Dim toOnly = context.Candidates.Where(AddressOf pairFilter.MatchesToRef).ToList
                                If toOnly.Count > 0 Then
                                    Return ReferenceTo(toOnly, f, target, targetRec, False, True, False, False)
                                End If
                                Dim kind401 = context.Candidates.Where(
                                    Function(x) x.GetInt(60195, 0) = 2 AndAlso x.GetInt(61381, 0) = 401).ToList
                                If kind401.Count > 0 Then
                                    Return ReferenceTo(kind401, f, target, targetRec, False, True, Not _project.XrefJustOne, False)
                                End If
                            End If
                        End If
                        ' Keys join name and code, so name "K1" with code 500 becomes "K1|500",
                        ' for every candidate with 60147 = 254.
                        scope.KeySet = New HashSet(Of String)(context.Candidates.Where(
                            Function(x) x.GetInt(60147, 0) = 254).Select(
                            Function(x) x.GetString(PID_NAME) & "|" & CStr(x.GetInt(61381, 0))))
                        unbound = context.Candidates.Where(AddressOf scope.IsUnlistedUnbound).ToList
                        ' Unbound records are added for codes 500 to 599 only when neither the
                        ' anchor nor any bit-0 candidate has a component contact image.
                        If f.GetInt(61381, 0) >= 500 AndAlso f.GetInt(61381, 0) < 600 AndAlso unbound.Count > 0 AndAlso
                                Not HasComponentContactImage(f) AndAlso
                                Not context.Candidates.Any(Function(x) (x.GetInt(60189, 0) And 1) <> 0 AndAlso HasComponentContactImage(x)) Then
                            context.Excluded.AddRange(unbound)
                        End If
                        If f.GetInt(61381, 0) = FluidDeviceDefinition Then
                            context.Excluded.AddRange(context.Candidates.Where(
                                Function(x) x.GetInt(60195, 0) = 2 AndAlso Not x.Has(60189) AndAlso
                                            x.GetInt(61381, 0) = FluidDeviceDefinition))
                        End If
                        ' FurtherDeviceDefinition records without 60189 are added whatever the
                        ' anchor's code is. FluidDeviceDefinition records are added only for an
                        ' anchor of that code.
                        context.Excluded.AddRange(context.Candidates.Where(
                            Function(x) x.GetInt(60195, 0) = 2 AndAlso Not x.Has(60189) AndAlso
                                        x.GetInt(61381, 0) = FurtherDeviceDefinition))
                        If Not _project.XrefJustOne Then
                            Dim image As New ComponentImageContext(Nothing)
                            image.Scope = scope
                            image.Kind = f.GetInt(61381, 0)
                            ' IsStrict becomes true when the anchor or any bit-0 candidate has a
                            ' component contact image.
                            image.IsStrict = HasComponentContactImage(f) OrElse
                                context.Candidates.Any(Function(x) (x.GetInt(60189, 0) And 1) <> 0 AndAlso HasComponentContactImage(x))
                            context.Excluded.AddRange(context.Candidates.Where(AddressOf image.IsUnlistedOtherKind).ToList)
                            context.Excluded.AddRange(context.Candidates.Where(AddressOf image.IsUnexcludedKind).ToList)
                            Dim unlisted = context.Candidates.Where(AddressOf context.IsUnlistedKind16).ToList
                            ' When kind-16 records are not yet listed, the Excluded lines come
                            ' first and those records' lines follow. The outputs come from the
                            ' first call, or from the second if the first left target Nothing.
                            ' Otherwise control falls through to the final call.
                            If unlisted.Count > 0 Then
                                Dim lines As New List(Of String)
                                Dim text = ReferenceTo(context.Excluded, f, target, targetRec, False, False, True, False)
                                If Not String.IsNullOrEmpty(text) Then
                                    lines.AddRange(text.Split(ControlChars.Lf))
                                End If
                                Dim page As Model.Sheet = Nothing
                                Dim rec As Edb.EdbRecord = Nothing
                                Dim more = ReferenceTo(unlisted, f, page, rec, False, False, True, True)
                                If Not String.IsNullOrEmpty(more) Then
                                    lines.AddRange(more.Split(ControlChars.Lf))
                                End If
                                If target Is Nothing Then
                                    target = page
                                    targetRec = rec
                                End If
                                Return If(lines.Count = 0, Nothing, String.Join(vbLf, lines))
                            End If
                        End If
                    ElseIf partKind = 2 Then
                        ' Any other partKind-2 anchor references sub-devices from other groups.
                        ' With root group 0, only those outside a black box stay, and KeySet stays
                        ' empty.
                        Dim kindLabels As New KindLabelSet(Nothing)
                        kindLabels.Context = context
                        kindLabels.GroupCode = _project.RootGroup(f)
                        context.Excluded = context.Candidates.Where(AddressOf kindLabels.MatchesOtherGroupSubDevice).ToList
                        If kindLabels.GroupCode = 0 Then
                            context.Excluded = context.Excluded.Where(AddressOf context.IsOutsideBlackBox).ToList
                        End If
                        kindLabels.KeySet = New HashSet(Of String)
                        If kindLabels.GroupCode <> 0 Then
                            ' KeySet gets a "name|code" key for each candidate with 60147 = 254 in
                            ' the anchor's root group.
                            For Each other In context.Candidates
                                If other.GetInt(60147, 0) = 254 AndAlso _project.RootGroup(other) = kindLabels.GroupCode Then
                                    kindLabels.KeySet.Add(other.GetString(PID_NAME) & "|" & CStr(other.GetInt(61381, 0)))
                                End If
                            Next
                        End If
                        context.Excluded = context.Excluded.Where(AddressOf kindLabels.IsUnexcluded).ToList
                        ' A 301 anchor drops code-300 records, and codes 500 to 599 drop records
                        ' with 60147 = 254.
                        If f.GetInt(61381, 0) = 301 Then
                            context.Excluded = context.Excluded.Where(Function(x) x.GetInt(61381, 0) <> 300).ToList
                        End If
                        If f.GetInt(61381, 0) >= 500 AndAlso f.GetInt(61381, 0) < 600 Then
                            context.Excluded = context.Excluded.Where(Function(x) x.GetInt(60147, 0) <> 254).ToList
                        End If
                        ' Records are mapped to their group owners, and Distinct removes owners
                        ' reached more than once.
                        context.Excluded = context.Excluded.Select(AddressOf context.ResolveGroupOwner).Distinct().ToList
                        If Not _project.XrefJustOne Then
                            context.Excluded.AddRange(flagged.Where(AddressOf context.IsNotExcludedOnDevice).ToList)
                        End If
                    ElseIf IsFlaggedPlugPin(f) Then
                        ' A flagged plug pin references flagged records accepted by
                        ' IsKind400OnDevice. Any anchor left unmatched by the branches above gets
                        ' nothing.
                        context.Excluded = flagged.Where(AddressOf context.IsKind400OnDevice).ToList
                    Else
                        Return Nothing
                    End If
                End If
            End If
        End If
        ' Both the chain path and the filtered paths end here. The seventh argument is True only
        ' outside the pid 24300 path and when XrefJustOne is off.
        Return ReferenceTo(context.Excluded, f, target, targetRec,
                False, False, pid <> 24300 AndAlso Not _project.XrefJustOne, False)
    End Function
End Class
End Namespace
