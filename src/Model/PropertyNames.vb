' Turns numeric property ids into readable names, and for ids 11037 and 60047 also turns coded
' values into labels. The built-in tables are fixed when the module initializes. A second table is
' filled while a project is loaded through AddProjectName and emptied through ClearProjectNames.
' Name looks in the built-in table first and then in the project table, and FormatValue, Suffix
' and Caption all build their display text from Name. Only the project table changes after
' initialization, so only that table is locked.
Namespace Model

    ''' <summary>
    ''' Mapping of EPLAN property ids to readable names.
    ''' </summary>
    Public Module PropertyNames

        ''' <summary>
        ''' The collection initializer calls Add for each pair, so a repeated id would throw while
        ''' the module initializes. Keys here take priority over any name a project adds under the
        ''' same id.
        ''' </summary>
        Private ReadOnly _names As New Dictionary(Of Integer, String) From {
            {10000, "Project name"},
            {10011, "Project description"},
            {10013, "Job number"},
            {3010, "Last modifier: name"},
            {3012, "Telefoon"},
            {3013, "Last modifier: e-mail"},
            {10015, "Bedrijfsnaam"},
            {10016, "Bedrijfsadres 1"},
            {10017, "Bedrijfsadres 2"},
            {10021, "Aanmaakdatum"},
            {10022, "Last modifier: logon name"},
            {10028, "Project start date"},
            {10037, "Beveiligingsgraad"},
            {10041, "Eindklant: telefax"},
            {10042, "Bouwjaar"},
            {10043, "EPLAN version"},
            {10046, "Aanmaaktijd"},
            {10100, "Customer"},
            {10109, "Customer country"},
            {10130, "Eindklant: korte naam"},
            {10131, "Eindklant: aanhef"},
            {10132, "Eindklant: naam 1"},
            {10133, "Eindklant: naam 2"},
            {10134, "Eindklant: naam 3"},
            {10136, "Eindklant: postbus"},
            {10137, "Eindklant: postcode (plaats)"},
            {10138, "Eindklant: plaats"},
            {10139, "Eindklant: land"},
            {10142, "Eindklant: e-mail"},
            {10144, "Eindklant: straat/regio"},
            {10146, "Eindklant: klantnummer"},
            {10147, "Eindklant: beschrijving"},
            {10185, "Licence number (old)"},
            {10510, "Backup: full backup"},
            {10512, "Backup: add images"},
            {10517, "Backup: directory"},
            {11000, "Page name"},
            {11001, "Page change time (automatic)"},
            {11002, "Page creation time"},
            {11011, "Page description"},
            {11015, "Formuliernaam"},
            {11016, "Plotkadernaam"},
            {11020, "Engineer"},
            {11021, "Page creation date"},
            {11024, "Page change date (automatic)"},
            {11037, "Bereik"},
            {11048, "Page scale"},
            {11050, "Automatische pagina gewijzigd"},
            {11043, "Page count"},
            {18011, "Form description"},
            {20010, "Device tag"},
            {20011, "Function text"},
            {20012, "Device tag prefix"},
            {20013, "Device letter"},
            {20014, "Device number"},
            {20027, "Technical data"},
            {20100, "Part number (device)"},
            {22001, "Article number"},
            {22002, "Article type number"},
            {22003, "Article order code"},
            {22004, "Article description 1"},
            {22005, "Article description 2"},
            {22006, "Article description 3"},
            {22007, "Manufacturer"},
            {22008, "Supplier"},
            {22009, "Description"},
            {22010, "Graphical macro (3D)"},
            {22011, "Default ODC"},
            {22012, "Height"},
            {22013, "Width"},
            {22014, "Depth"},
            {22017, "Technical value"},
            {22022, "Mounting surface"},
            {22023, "Record type"},
            {22024, "Variant"},
            {22033, "Voltage"},
            {22045, "Image file"},
            {22046, "Weight"},
            {22047, "Mounting space (mm²)"},
            {22070, "Voltage type"},
            {22071, "Current"},
            {22072, "Switching power"},
            {22074, "Max. power loss"},
            {22145, "2D macro"},
            {22211, "Clip-on height"},
            {22215, "Middle offset"},
            {22268, "Installation depth"},
            {22980, "Last modified by"},
            {22981, "Last modified on"},
            {22982, "Created by"},
            {22983, "Created on"},
            {60047, "Page type"},
            {60762, "Symbol position"},
            {61101, "Page name"},
            {61261, "Symbol library"},
            {61262, "Symbol number"},
            {61263, "Symbol variant"},
            {61271, "Article ref: function"},
            {61273, "Article ref: part number"},
            {60001, "Self"},
            {60002, "Created by"},
            {60006, "Changed by"},
            {60011, "User properties"},
            {60081, "Structure kind"},
            {60082, "Structure name"},
            {60401, "Parent"},
            {60402, "Sheet"},
            {60411, "Layer"},
            {60414, "Line width"},
            {60501, "Text position"},
            {60511, "Text"},
            {60531, "Line start"},
            {60532, "Line end"},
            {60555, "Circle center"},
            {60556, "Circle radius"},
            {60771, "Placeholder property"},
            {60902, "Form name"},
            {60961, "Text height"},
            {60962, "Text angle"},
            {60966, "Text justification"},
            {61424, "Layer name"},
            {61428, "Layer color"},
            {61429, "Layer line width"},
            {61651, "Corner 1"},
            {61652, "Corner 2"},
            {61671, "Image file"}
        }


        ' Known property values
        Private ReadOnly _values As New Dictionary(Of Integer, Dictionary(Of String, String)) From {
            {11037, New Dictionary(Of String, String) From {
                {"0", "Elektrotechniek"},
                {"1", "Mechanica"},
                {"2", "Hydraulica"},
                {"3", "Pneumatiek"},
                {"4", "Koeling"},
                {"5", "Smering"},
                {"6", "Proces engineering"},
                {"7", "Fluid algemeen"},
                {"99", "Algemeen"}
            }},
            {60047, New Dictionary(Of String, String) From {
                {"1", "Schema meerpolig"},
                {"2", "Schema enkelpolig"},
                {"3", "Overzicht"},
                {"8", "Montageopbouw"},
                {"9", "Klemmenaansluitlijst"},
                {"11", "Kabelaansluitlijst"},
                {"13", "Onderdelenlijst"},
                {"14", "Inhoudsopgave"},
                {"15", "Klemmenstrookoverzicht"},
                {"17", "Titelblad / voorblad"},
                {"19", "Verbindingslijst"},
                {"21", "Kabeloverzicht"},
                {"24", "PLC-diagram"},
                {"29", "Schakelkastlegenda"},
                {"30", "Artikellijstoverzicht"},
                {"31", "Structuurcodeoverzicht"},
                {"34", "Fluid schema"},
                {"40", "Modelaanzicht"},
                {"43", "Topologie"},
                {"46", "Topologie: gerouteerde kabels / verbindingen"},
                {"47", "Buisleidingdefinitie"}
            }}
        }


        ' Names added by the loaded project. Thread-safe
        Private ReadOnly _projectNames As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Overwrites any earlier entry for the same pid. A non-Nothing identName is appended in
        ''' brackets: name "Cabinet" with identName "X1" is stored as "Cabinet [X1]". With identName
        ''' Nothing, only "Cabinet" is stored.
        ''' </summary>
        Public Sub AddProjectName(pid As Integer, name As String, identName As String)
            SyncLock _projectNames
                _projectNames(pid) = If(identName Is Nothing, name, name + " [" + identName + "]")
            End SyncLock
        End Sub


        ''' <summary>
        ''' Call this when another project is loaded, so that names from the previous project stop
        ''' resolving. The built-in names are not affected.
        ''' </summary>
        Public Sub ClearProjectNames()
            SyncLock _projectNames
                _projectNames.Clear()
            End SyncLock
        End Sub


        ''' <summary>
        ''' Returns the value unchanged unless a label is found, and returns "" for Nothing. The
        ''' trimmed value is used for lookups, but the original untrimmed text is what gets returned
        ''' with the label appended.
        ''' </summary>
        Public Function FormatValue(pid As Integer, value As String) As String
            If (value Is Nothing) Then Return ""

            ' The value of a placeholder property is itself a pid. It is normalized through
            ' EplanProject.NormalizePid and then named. If normalization changes 5 into 7, the
            ' result is "5 = 7", followed by " (name)" when 7 has a name. If 20010 is left
            ' unchanged, the result is "20010 (Device tag)". Text that is not an integer, or an
            ' unchanged pid that has no name, is returned as it was given.
            If pid = 60771 Then
                Dim n As Integer
                If Integer.TryParse(value.Trim(), n) Then
                    Dim norm As Integer = EplanProject.NormalizePid(n)
                    Dim normName As String = Model.PropertyNames.Name(norm)
                    If norm <> n Then Return value & " = " & norm & If(normName Is Nothing, "", " (" & normName & ")")
                    If normName IsNot Nothing Then Return value & " (" & normName & ")"
                End If

                Return value

            Else
                Dim map As Dictionary(Of String, String) = Nothing
                Dim v As String = Nothing

                ' Only the ids that have a value table get a label. For example, pid 11037 with
                ' value "3" gives "3 (Pneumatiek)", while an unknown code such as "42" is returned
                ' without a label.
                If _values.TryGetValue(pid, map) AndAlso map.TryGetValue(value.Trim(), v) Then
                    Return value & " (" & v & ")"
                End If
            End If

            Return value
        End Function


        ''' <summary>
        ''' Returns Nothing when neither table knows the pid. Because the built-in table is checked
        ''' first and without a lock, a project name can never replace a built-in one.
        ''' </summary>
        Public Function Name(pid As Integer) As String
            Dim n As String = Nothing

            If _names.TryGetValue(pid, n) Then Return n

            SyncLock _projectNames
                _projectNames.TryGetValue(pid, n)
            End SyncLock

            Return n
        End Function


        ''' <summary>
        ''' Useful for appending a name after a pid in text: an unknown pid gives "", and 20010
        ''' gives " (Device tag)".
        ''' </summary>
        Public Function Suffix(pid As Integer) As String
            Dim n As String = Name(pid)

            If n Is Nothing Then Return ""

            Return " (" & n & ")"
        End Function


        ''' <summary>
        ''' Always returns text: an unknown pid such as 12345 falls back to its digits, "12345".
        ''' </summary>
        Public Function Caption(pid As Integer) As String
            Dim n As String = Name(pid)

            If n Is Nothing Then Return pid.ToString()

            Return n
        End Function
    End Module
End Namespace
