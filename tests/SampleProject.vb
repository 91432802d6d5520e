Imports System.IO

''' <summary>
''' The common test project (the content of ../shared/edb/make_sample.py): structure =A1 (Location 7:501),
''' pages "1" (Page1) and "2" (Page2); on page 1 two lines, a circle, a text, a rectangle and a reference
''' to symbol 1 variant 0 of library TEST.sdb (a line and a circle); a line on page 2; device -K1 with
''' functions 17:201 (page 1, part number PN-001) and 17:202 (page 2); article 134:301 PN-001 and its
''' ArticleRef; layer 519, form FRAME1, project record. Build returns the unwritten writer, so a test
''' can add records before Write.
''' </summary>
Public Module SampleProject
    Public ReadOnly Page1 As New EdbRef(12, 1), Page2 As New EdbRef(12, 2)

    Public Function Pt(x As Double, y As Double) As PointD
        Return New PointD(x, y)
    End Function

    ''' <summary>A fresh empty folder under the temp folder.</summary>
    Public Function TempFolder() As String
        Dim d = Path.Combine(Path.GetTempPath(), "galrilia-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function Build(edbFolder As String) As EdbWriter
        Dim db As New EdbWriter(edbFolder)
        Dim loc = db.Add("Location", 7, 501, New Props From {{60081, 1100}, {60082, "A1"}, {60083, 1.0}, {1002, "Function A1"}})
        db.Add("Layer", 9, 601, New Props From {{61426, 519}, {61424, "EPLAN519"}, {61428, 1}, {61429, 0.35}, {60961, 3.0}})
        db.Add("Form", 11, 701, New Props From {{60902, "FRAME1"}, {18011, "Test frame"}})
        db.Add("Project", 14, 1, New Props From {{10000, "Sample project"}})
        ' Page 2 is stored first: the program sorts the pages.
        db.Add("Page", Page2.TypeId, Page2.Id, New Props From {{61101, "2"}, {60047, 1}, {60982, loc}, {11011, "Second page"}})
        db.Add("Page", Page1.TypeId, Page1.Id, New Props From {{61101, "1"}, {60047, 1}, {60982, loc}, {11011, "First page"}})
        db.Add("Instance", 31, 101, New Props From {{60402, Page1}, {60531, Pt(20, 20)}, {60532, Pt(120, 20)}, {60414, 0.5}})
        db.Add("Instance", 31, 102, New Props From {{60402, Page1}, {60531, Pt(20, 20)}, {60532, Pt(20, 100)}})
        db.Add("Instance", 32, 103, New Props From {{60402, Page1}, {60555, Pt(60, 60)}, {60556, Pt(15, 0)}})
        db.Add("Instance", 30, 104, New Props From {{60402, Page1}, {60501, Pt(30, 110)}, {60511, "Hello EDB"}, {60961, 3.5}, {60966, 7}})
        db.Add("Instance", 89, 105, New Props From {{60402, Page1}, {61651, Pt(100, 40)}, {61652, Pt(160, 80)}})
        db.Add("Instance", 42, 106, New Props From {{60402, Page1}, {60762, Pt(200, 60)}, {61261, 0}, {61262, 1}, {61263, 0}})
        db.Add("Instance", 31, 107, New Props From {{60402, Page2}, {60531, Pt(10, 10)}, {60532, Pt(50, 50)}})
        ' Device -K1: main function on page 1, second part on page 2, each with a property text (sub-object 60005 = 53).
        Dim k1 = db.Add("Function", 17, 201, New Props From {{60402, Page1}, {60762, Pt(200, 60)}, {61381, 201}, {60195, 2}, {60189, 1},
            {20012, ""}, {20013, "K"}, {20014, "1"}, {20011, "Motor contactor"}, {20027, "24 V DC"}, {20100, 1, "PN-001"},
            {60005, 53}, {60004, 1}, {60771, 24300}, {60501, Pt(0, -8)}})
        db.Add("Function", 17, 202, New Props From {{60402, Page2}, {60762, Pt(40, 40)}, {61381, 201}, {60195, 2},
            {20012, ""}, {20013, "K"}, {20014, "1"}, {60005, 53}, {60004, 1}, {60771, 24300}, {60501, Pt(0, -8)}})
        db.Add("Article", 134, 301, New Props From {{62041, "PN-001"}, {22001, "PN-001"}, {22004, "Contactor 3P 24V"},
            {22007, "ACME"}, {22002, "TYPE-1"}, {22003, "ORD-1"}})
        db.Add("ArticleRef", 136, 401, New Props From {{61271, k1}, {61273, "PN-001"}, {61272, 1}, {61275, 1}})
        ' Symbol library: symbol 1 -> variant 0 (45:10) -> a line and a circle in symbol coordinates.
        Dim symLib = db.SubDb("TEST.sdb")
        Dim sym = symLib.Add("Symbol", 44, 1, New Props From {{60242, 1}})
        Dim vari = symLib.Add("Variant", 45, 10, New Props From {{60821, sym}, {60822, 0}})
        symLib.Add("Instance", 31, 11, New Props From {{60401, vari}, {60531, Pt(-5, 0)}, {60532, Pt(5, 0)}})
        symLib.Add("Instance", 32, 12, New Props From {{60401, vari}, {60555, Pt(0, 0)}, {60556, Pt(5, 0)}})
        Return db
    End Function
End Module
