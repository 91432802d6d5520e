Imports System.Globalization
Imports System.Text.RegularExpressions
Imports GalriLia.Edb

Namespace Model
    Partial Public Class EplanProject
        Implements IDisposable


        ''' Format a project date / time value; value is Unix seconds.
        Public Function FormatDateTime(pid As Integer, v As String) As String
            Dim kind = DateKind(pid)
            If kind = 0 AndAlso _dateProps.Contains(pid) Then kind = 1       ' untyped date property
            If kind = 0 OrElse String.IsNullOrEmpty(v) Then Return v
            Dim sec As Long
            ' Strings shorter than nine characters are never read as timestamps and come back
            ' unchanged. The bounds are the Unix seconds of DateTimeOffset's minimum and maximum,
            ' so FromUnixTimeSeconds cannot throw.
            If v.Length < 9 OrElse Not Long.TryParse(v, sec) OrElse sec < -62135596800 OrElse sec > 253402300799 Then Return v
            ' The conversion uses the machine's local time zone, so the same stored value can
            ' print differently on different machines.
            Dim d = DateTimeOffset.FromUnixTimeSeconds(sec).LocalDateTime
            Dim dPart As String, tPart As String
            If Setting("Type", "0") = "0" Then                               ' culture-formatted
                Dim ci As CultureInfo
                ' useUserOverride False ignores the user's Control Panel customisations, matching
                ' LOCALE_NOUSEROVERRIDE below. An unknown culture name falls back to
                ' CurrentCulture, with its overrides.
                Try : ci = New CultureInfo(CultureInfo.CurrentCulture.Name, False)
                Catch ex As CultureNotFoundException : ci = CultureInfo.CurrentCulture : End Try
                Dim ft As String = WindowsDatePattern(LOCALE_SSHORTDATE)
                Dim tf As String = WindowsDatePattern(LOCALE_STIMEFORMAT)
                ' When the Windows pattern is unavailable, the .NET short-date "d" and long-time
                ' "T" patterns of the culture are used.
                dPart = If(ft Is Nothing, d.ToString("d", CType(ci, IFormatProvider)), d.ToString(ft, CType(ci, IFormatProvider)))
                tPart = If(tf Is Nothing, d.ToString("T", CType(ci, IFormatProvider)), d.ToString(tf, CType(ci, IFormatProvider)))
            Else                                                             ' explicit separators
                Dim s1 As String = Setting("Date.Separator1", ".")
                Dim s2 As String = Setting("Date.Separator2", ".")
                Dim st As String = Setting("Time.Separator", ":")
                ' Always day, month, year order with a 24-hour clock, whatever the culture. With
                ' the defaults this gives the pattern dd.MM.yyyy HH:mm:ss.
                dPart = d.ToString("dd") & s1 & d.ToString("MM") & s2 & d.ToString("yyyy")
                tPart = d.ToString("HH") & st & d.ToString("mm") & st & d.ToString("ss")
            End If
            ' Kind 1 is date only, 2 is time only, and any other non-zero kind is both.
            Select Case kind
                Case 1 : Return dPart
                Case 2 : Return tPart
                Case Else : Return dPart & " " & tPart
            End Select
        End Function

        ''' The Windows NLS short-date / time pattern, in .NET notation (Nothing if unavailable).
        Private Shared Function WindowsDatePattern(lcType As UInteger) As String
            ' The cache is shared by all projects, so lookup and insert happen under one lock.
            SyncLock _windowsPatterns
                Dim cached As String = Nothing
                If _windowsPatterns.TryGetValue(lcType, cached) Then Return cached
                Dim result As String = Nothing
                Try
                    Dim info = New System.Text.StringBuilder(128)
                    ' A Nothing locale name asks for the user default locale. A return above 0 is
                    ' the character count written, including the terminator.
                    If GetLocaleInfoEx(Nothing, lcType Or LOCALE_NOUSEROVERRIDE, info, info.Capacity) > 0 Then
                        ' Keep '-quoted literal text as it is, and quote date / time separator
                        ' characters (could otherwise be read as format specifiers).
                        Dim winFmt As String = info.ToString()
                        Dim c As New System.Text.StringBuilder()
                        Dim inLit As Boolean = False
                        For Each ch As Char In winFmt
                            If ch = "'"c Then
                                ' A quote toggles literal mode and is kept, since .NET also reads
                                ' '...' as literal text.
                                inLit = Not inLit
                                c.Append(ch)
                                Continue For
                            End If
                            ' Unquoted, .NET replaces "/" and ":" with the culture's separators
                            ' and reads "%" and "\" as escapes. For example, dd/MM/yyyy becomes
                            ' dd'/'MM'/'yyyy, which prints the slash as written.
                            If Not inLit AndAlso (ch = "/"c OrElse ch = ":"c OrElse ch = "%"c OrElse ch = "\"c) Then
                                c.Append("'"c).Append(ch).Append("'"c)
                                Continue For
                            End If
                            c.Append(ch)
                        Next
                        result = c.ToString()
                        ' A lone format specifier is the ambiguous "predefined format" string
                        ' ("d", "t"); make it an explicit one-symbol pattern.
                        If result.Length = 1 Then result = "%" & result
                        ' An effectively empty pattern falls back.
                        If result.Trim().Length = 0 Then result = Nothing
                    End If
                Catch ex As Exception
                    result = Nothing
                End Try
                ' Failures are cached as Nothing too, so a failed lookup is not retried.
                _windowsPatterns(lcType) = result
                Return result
            End SyncLock
        End Function

        Private Function Setting(key As String, def As String) As String
            Dim v As String = Nothing
            ' An empty setting counts as unset and yields the default.
            If DateTimeSettings.TryGetValue(key, v) AndAlso v.Length > 0 Then Return v
            Return def
        End Function

        ' -- Pick the project-language variant of a multi-language string.
        Public Function Text(s As String) As String
            Return MultiLang.Pick(s, Language, True)
        End Function
        ''' A page / form-name string in the project language.
        Public Function PageText(s As String) As String
            Return MultiLang.Pick(s, Language, False)
        End Function

        ' The page title of a page-scoped property set (60511): with flag 16 set, the
        ' variable-language variant; otherwise the page-language variant.
        Public Function PageTextOf(r As EdbPropertySet) As String
            Dim nm = r.GetString(60511)
            If (r.GetInt(60404, 0) And &H10) <> 0 AndAlso Not String.IsNullOrEmpty(VariableLanguage) Then
                ' The variable-language variant is used only when DisplayLanguage is unset or
                ' equals Language, ignoring case. Otherwise the page-language variant below
                ' applies.
                If String.Equals(Language, If(DisplayLanguage, Language), StringComparison.OrdinalIgnoreCase) Then Return MultiLang.Pick(nm, VariableLanguage, False)
            End If
            Dim v As String = PageText(nm)
            ' An empty page-language text falls back to the project-language variant when
            ' flag 64 is set and a display language of the form xx_YY is given.
            If String.IsNullOrEmpty(v) AndAlso Not String.IsNullOrEmpty(nm) _
               AndAlso Not String.IsNullOrEmpty(DisplayLanguage) _
               AndAlso (r.GetInt(60404, 0) And &H40) <> 0 _
               AndAlso Regex.IsMatch(DisplayLanguage, "^[A-Za-z]{2}_[A-Za-z]{2}$") Then
                Return MultiLang.Pick(nm, Language, True)
            End If
            Return v
        End Function

        Private Shared Function FirstLine(s As String) As String
            If s Is Nothing Then Return Nothing
            ' The string is cut at the first CR or LF. A string with no line break comes back
            ' whole.
            Dim i = s.IndexOfAny(New Char() {ChrW(13), ChrW(10)})
            Return If(i < 0, s, s.Substring(0, i))
        End Function

        Public Function ImageFolder() As String
            Return IO.Path.Combine(EdbFolder, "Images")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                ' Distinct releases a database listed both as a sub-database and as a symbol
                ' library only once. An exception ends the loop and is logged, and the clearing
                ' below still runs.
                For Each db As EdbDatabase In AllDatabases.Concat(SymbolLibraries).Where(Function(d) d IsNot Nothing).Distinct().ToList()
                    db.Release()
                Next
            Catch ex As Exception
                AppLog.WriteError("Release databases", ex)
            End Try
            SubDatabases.Clear()
            SymbolLibraries.Clear()
            Devices.Clear()
            Pages.Clear()
            Forms.Clear()
            _instances.Clear()
            _functionsBySheet.Clear()
            _texts.Clear()
            _connectionsBySheet.Clear()
            _sameDevice = Nothing
            _mates = Nothing
            _hoseLengths = Nothing
            _components = Nothing
            _pipeClasses = Nothing
            _carriers = Nothing
            _media = Nothing
            _pageByKey = Nothing
            _formsByName.Clear()
            _layers.Clear()
            _locations.Clear()
            _libCache.Clear()
            Main = Nothing
            _progress = Nothing
            _frame = Nothing
            _frameResolved = False
            _projectName = Nothing
            _projectInfoValues.Clear()
            _dateProps.Clear()
            _usedKinds = Nothing
            ' The clear is done under the same lock that guards these maps elsewhere.
            SyncLock _groupParent
                _groupParent.Clear()
                _groupSheets.Clear()
            End SyncLock
            _articleRefsByFunction = Nothing
            _templateSymbols = Nothing
            PropertyNames.ClearProjectNames()
            _tempHold?.Dispose()
            _tempHold = Nothing
            _overlay = Nothing
            _modelViewHold?.Dispose()
            _modelViewHold = Nothing
            If _deleteTempOnClose AndAlso _tempFolder IsNot Nothing AndAlso IO.Directory.Exists(_tempFolder) Then
                Try
                    ' Deletion errors are ignored so that closing always completes.
                    IO.Directory.Delete(_tempFolder, True)
                Catch ex As Exception
                End Try
            End If
            If _modelViewFolder IsNot Nothing Then
                ' A model-view folder whose path starts with the temp folder's path is left to the
                ' temp-folder rule above and is never deleted on its own.
                If _tempFolder Is Nothing OrElse Not _modelViewFolder.StartsWith(_tempFolder, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        If IO.Directory.Exists(_modelViewFolder) Then IO.Directory.Delete(_modelViewFolder, True)
                    Catch ex As Exception
                    End Try
                End If
            End If
            _modelViewFolder = Nothing
            SyncLock _modelViewFiles
                _modelViewFiles.Clear()
            End SyncLock
            _tempFolder = Nothing
        End Sub

        ' A function template — the reference source a property might have been copied from
        ' when project functions were instantiated.
        Public Class FunctionTemplate
            Public Definition As Integer                                   ' device-profile recid
            Public LibIndex As Integer                                     ' which device library owns the template; profile recids need not be unique across libraries
            Public Symbol As Integer                                       ' definition symbol recid
            Public VariantNo As Integer                                    ' variant
            Public Designations As New List(Of String)                     ' per function line; may be absent / fewer
            Public SymbolMissing As Boolean                                ' the template's symbol is missing
            Public Descriptions As New List(Of String)                     ' per function line; may be absent / fewer

            ' True if a PART record stands for this function instance — same definition profile
            ' and, where the template carries them, the same designation / description per
            ' function line.
            Public Function StandsFor(part As EdbRecord) As Boolean
                ' A part without a definition profile reads as -1 and never matches.
                If part.GetInt(61381, -1) <> Definition Then Return False
                Dim fc = part.GetStrings(60185)
                ' Only the first designation is compared, ignoring case.
                If Designations.Count > 0 AndAlso
                   Not String.Equals(Designations(0), fc.FirstOrDefault(), StringComparison.OrdinalIgnoreCase) Then Return False
                ' Descriptions are checked only if the template has a non-empty one. Missing part
                ' descriptions count as "", and part descriptions beyond the template's count are
                ' ignored.
                If Descriptions.Any(Function(d) Not String.IsNullOrEmpty(d)) Then
                    Dim pd = part.GetStrings(60186)
                    For i = 0 To Descriptions.Count - 1
                        Dim d = If(i < pd.Count, pd(i), "")
                        ' Appending "" turns Nothing into "", so Nothing and empty compare equal.
                        If Not String.Equals(Descriptions(i) & "", d & "", StringComparison.OrdinalIgnoreCase) Then Return False
                    Next
                End If
                Return True
            End Function
        End Class

        ' The planning ("characteristic") objects of a connection or a terminal-strip terminal: the object
        ' itself, then — recursively — the plannings of every object appended below it, in array order.
        Private Iterator Function PlanningSubtree(c As EdbRecord) As IEnumerable(Of EdbRecord)
            ' Depth-first order, with each object yielded before the objects below it. Iteration
            ' is lazy, so _compChildren is read while enumerating.
            Yield c
            Dim kids As List(Of EdbRecord) = Nothing
            If _compChildren.TryGetValue(c.Id, kids) Then
                For Each k In kids
                    For Each d In PlanningSubtree(k)
                        Yield d
                    Next
                Next
            End If
        End Function

    End Class
End Namespace
