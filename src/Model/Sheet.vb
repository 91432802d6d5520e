Namespace Model
Public Class Sheet
    ''' <summary>Human-readable labels for the D108 "Pagina type" codes (0-62).
    ''' Unknown codes fall back to a generated "Type NN" label.</summary>
    Public Shared ReadOnly PageTypeNames As New Dictionary(Of Integer, String) From {
        {1, "Schematic multi-line"},
        {2, "Schematic single-line"},
        {3, "Overview"},
        {7, "Drawing"},
        {8, "Panel layout"},
        {9, "Terminal diagram"},
        {11, "Cable diagram"},
        {12, "Terminal assembly list"},
        {13, "Device tag list"},
        {14, "Table of contents"},
        {15, "Terminal-strip overview"},
        {17, "Title page / cover sheet"},
        {19, "Connection list"},
        {21, "Cable overview"},
        {22, "Parts list"},
        {24, "PLC diagram"},
        {29, "Enclosure legend"},
        {30, "Summarized parts list"},
        {31, "Structure identifier overview"},
        {34, "Fluid power schematic"},
        {38, "P&I drawing"},
        {40, "Model view"},
        {43, "Topology"},
        {46, "Topology: routed cables / connections"},
        {47, "Pipeline definition"},
        {50, "Pre-planning: Planning Object Overview"},
        {51, "Pre-planning: Planning Object Schema"},
        {54, "Pre-planning"},
        {55, "Product Group Overview"},
        {60, "Pre-planning: Pipe Class Overview"},
        {62, "Pre-planning: Substance overview"}
    }
    Public Property Kind As SheetKind
    Public Property Record As Edb.EdbRecord
    Public Property Name As String
    Public Property Description As String
    Public Property LayoutPath As String
    ''' <summary>
    ''' Starts empty, so a sheet with no levels has the StableKey "P/" followed by its Name.
    ''' </summary>
    Public Property Levels As New List(Of StructurePart)
    Public Property SortKey As Double
    Public Property PageType As Integer

    ''' <summary>Human-readable page-type name. Checked-in sheets use the D108
    ''' code to look up PageTypeNames; forms always return "Form". Uses Lang.GetText
    ''' so the page names translate and fall back to the English default.</summary>
    Public ReadOnly Property TypeText As String
        Get
            ' Forms skip the page-type lookup, so PageType is never read for them.
            If Kind = SheetKind.Form Then
                Return Lang.GetText("PageType.Form", "Form")
            End If
            Dim pageName As String = Nothing
            If PageTypeNames.TryGetValue(PageType, pageName) Then
                ' Invariant formatting keeps the text key as "PageType.7" under any culture; the
                ' table entry is the default text.
                Return Lang.GetText("PageType." & PageType.ToString(System.Globalization.CultureInfo.InvariantCulture), pageName)
            Else
                ' Codes missing from PageTypeNames, such as 5, are passed as the argument for the
                ' "Type {0}" text.
                Return Lang.GetText("PageType.Unknown", "Type {0}", PageType)
            End If
        End Get
    End Property

    ''' <summary>Key of the composite <see cref="Edb.EdbRecord.Ref"/> used as the
    ''' sheet filter owner.</summary>
    Public ReadOnly Property OwnerKey As Long
        Get
            ' Record must be set before this is read, or the access throws.
            Return Record.Ref.Key
        End Get
    End Property

    ''' <summary>Human-readable address for this sheet. Format:
    ''' <c>P/*level1/.../Name</c> for checked-in plans (one segment per level,
    ''' in the order of Levels); <c>F/Name</c> for forms.</summary>
    Public ReadOnly Property StableKey As String
        Get
            If Kind = SheetKind.Form Then
                ' Forms live at the project root, so the key is F/<name>.
                Return "F/" & Name
            Else
                ' Level full names are joined in Levels order with no separator between them;
                ' levels "==A" and "+L1" with Name "12" give "P==A+L1/12". Reordering Levels
                ' changes the key.
                Return "P" & String.Concat(Levels.Select(Function(l) l.FullName)) & "/" & Name
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Two spaces separate name and description; a Nothing or empty Description leaves the name
        ' alone.
        Return If(String.IsNullOrEmpty(Description), Name, Name & "  " & Description)
    End Function
End Class
End Namespace
