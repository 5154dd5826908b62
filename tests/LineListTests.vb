Imports TORTERIO.TalriVan

''' <summary>Line list export (LineListXLS_DwgToXlsx) and import (LineListXLS_XlsxToDwg) in both modules.</summary>
Public Class LineListTests

    ''' <summary>A line-list workbook: headings in row 10 (one only in row 9), old content below.</summary>
    Private Shared Function LineList(s As Session, sheet As String) As String
        ' Headings go into row 10 from column A, one letter per index, so A is Size and O is
        ' Density. The empty 13th entry leaves M10 blank, since M's heading, Holding Temperature,
        ' sits in row 9. This letter arithmetic holds only for up to 26 headings.
        Dim headings As String() = {"Size", "Fluid Code", "Unit", "Section", "Line Number", "Pipe Class", "Insul. Class & Type", "Insul. Thickn.", "PID", "From", "To", "Heating Type", "", "Fluid Name", "Density"}
        ' Design Min and Design Max appear twice, in V and W and again in AA and AB, so the column
        ' tells which quantity each holds. C17 and E17 stand for old content that an export must
        ' clear.
        Dim cells As New List(Of String()) From {New String() {sheet, "M9", "Holding Temperature"}, New String() {sheet, "C17", "old row"}, New String() {sheet, "E17", "old"},
                                                 New String() {sheet, "V10", "Design Min"}, New String() {sheet, "W10", "Design Max"},
                                                 New String() {sheet, "AA10", "Design Min"}, New String() {sheet, "AB10", "Design Max"}, New String() {sheet, "AF10", "Base Material"}, New String() {sheet, "AG10", "Remarks"}}
        For i As Integer = 0 To headings.Length - 1
            If headings(i) <> "" Then cells.Add(New String() {sheet, ChrW(AscW("A"c) + i) & "10", headings(i)})
        Next
        Return MakeWorkbook(IO.Path.Combine(s.Folder, "linelist.xlsx"), cells.ToArray)
    End Function

    ''' <summary>Two objects of line W-10-A-001 and one of S-20-B-002; gives the handles.</summary>
    Private Shared Function Drawing(s As Session, moduleName As String) As String()
        ' h(0) and h(1) share line W-10-A-001 but differ in size, PID and layer; h(2) is line
        ' S-20-B-002.
        Dim h As String() = {s.Add("LINE 0,0 1000,0 PIPE"), s.Add("LINE 0,0 0,500 PIPE2"), s.Add("LINE 0,0 9,9 PIPE")}
        ' Only ObjectProperties2_LTG gets temperature, pressure, hold-temperature and
        ' base-material values; for the other module v2 is empty.
        Dim v2 As String = If(moduleName = "ObjectProperties2_LTG", ";POE_TempData_DesignTempMin=-10;POE_PressureData_DesignPressureMin=0.5;POE_HEATTRAC_HoldTemp=40;POE_Div3_BaseMaterial=1.4571", "")
        s.Run("OPSET " & moduleName & " " & h(0) & " POE_DN=100;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1;POE_INSUL_TYPE=H;POE_INSUL_THK=50;POE_PID=P1;POE_FROM=P-101;POE_TO=T-1" & v2)
        s.Run("OPSET " & moduleName & " " & h(1) & " POE_DN=50;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1;POE_INSUL_TYPE=H;POE_INSUL_THK=50;POE_PID=P2;POE_FROM=P-101;POE_TO=T-1" & v2)
        s.Run("OPSET " & moduleName & " " & h(2) & " POE_DN=80;POE_FLUID=S;POE_UNIT=20;POE_SECTION=B;POE_NO=002;POE_PIPE_CLASS=B2;POE_INSUL_TYPE=N;POE_INSUL_THK=0;POE_PID=P3;POE_FROM=E-1;POE_TO=E-2" & v2)
        Return h
    End Function

    <Fact>
    Public Sub V2ExportWritesOneRowPerLine()
        Using s As New Session
            Dim h As String() = Drawing(s, "ObjectProperties2_LTG")
            Dim file As String = LineList(s, "POE_LINE_LIST")
            s.RunChoosing("OPRUN ObjectProperties2_LTG LineListXLS_DwgToXlsx", file)
            Assert.Contains("Excel export finished successfully.", s.Output)
            ' Rows are read from row 13 and 52 cells wide, one per line id, so the two W-10-A-001
            ' objects make a single row.
            Dim rows = ReadRows(file, "POE_LINE_LIST", 13, 52)
            Assert.Equal(2, rows.Count)
            ' The first row holds line S-20-B-002 with its own values unchanged.
            Assert.Equal({"80", "S", "20", "B", "002", "B2", "N", "0", "P3", "E-1", "E-2"}, rows(0).Take(11))
            ' Largest size first; the heading in row 9 is used; temperatures in columns 22 to 26, pressures from 27.
            Assert.Equal({"100", "W", "10", "A", "001", "A1", "H", "50", "P1/P2", "P-101", "T-1", "", "40"}, rows(1).Take(13))
            ' Zero-based, index 21 is V, 22 is W, 26 is AA, 27 is AB and 31 is AF. The minimums
            ' -10 and 0.5 are filled, the maximums stay empty, and AF gets the base material. The
            ' merged row also joins the PIDs as P1/P2.
            Assert.Equal({"-10", "", "0.5", "", "1.4571"}, {rows(1)(21), rows(1)(22), rows(1)(26), rows(1)(27), rows(1)(31)})
            ' Cells 50 to 52 (AX to AZ) hold the drawing name, the handles joined by ";" and the
            ' layers joined the same way.
            Assert.Equal({Program.Doc.Name, h(0) & ";" & h(1), "PIPE;PIPE2"}, rows(1).Skip(49))
            ' The old content of row 17 is gone after the export.
            Assert.Equal({"", ""}, {CellText(file, "POE_LINE_LIST", "C17"), CellText(file, "POE_LINE_LIST", "E17")})
            ' Exported again into the same workbook, the handles cell stays as it is.
            s.RunChoosing("OPRUN ObjectProperties2_LTG LineListXLS_DwgToXlsx", file)
            ' AY14 is the handles cell of the W-10-A-001 row.
            Assert.Equal(h(0) & ";" & h(1), CellText(file, "POE_LINE_LIST", "AY14"))
        End Using
    End Sub

    <Fact>
    Public Sub V1ExportFillsTheFirstSheet()
        Using s As New Session
            Dim h As String() = Drawing(s, "ObjectProperties_LTG")
            Dim file As String = LineList(s, "Lines")
            s.RunChoosing("OPRUN ObjectProperties_LTG LineListXLS_DwgToXlsx", file)
            ' V1 fills the first sheet whatever its name, 47 cells wide.
            Dim rows = ReadRows(file, 1, 13, 47)
            Assert.Equal(2, rows.Count)
            ' V1 merges the W line the same way, with size 100 and PIDs P1/P2.
            Assert.Equal({"100", "W", "10", "A", "001", "A1", "H", "50", "P1/P2", "P-101", "T-1"}, rows(1).Take(11))
            ' In V1 the name, handles and layers move to cells 45 to 47.
            Assert.Equal({Program.Doc.Name, h(0) & ";" & h(1), "PIPE;PIPE2"}, rows(1).Skip(44))
        End Using
    End Sub

    <Fact>
    Public Sub V2ImportUpdatesTheMatchedLines()
        Using s As New Session
            Dim h As String() = Drawing(s, "ObjectProperties2_LTG")
            ' Row 13 names w-10-a-001 in lower case and still matches. Row 14 names X-1-A-9, which
            ' is no line, and row 15 lacks the section. The import still succeeds with H10 given
            ' Nothing.
            Dim file As String = MakeWorkbook(LineList(s, "POE_LINE_LIST"),
                {"POE_LINE_LIST", "A13", "150"}, {"POE_LINE_LIST", "B13", "w"}, {"POE_LINE_LIST", "C13", "10"}, {"POE_LINE_LIST", "D13", "a"}, {"POE_LINE_LIST", "E13", "001"},
                {"POE_LINE_LIST", "J13", "P-200"}, {"POE_LINE_LIST", "O13", "1,5"}, {"POE_LINE_LIST", "W13", "150"}, {"POE_LINE_LIST", "AB13", "16"}, {"POE_LINE_LIST", "AG13", "checked"},
                {"POE_LINE_LIST", "B14", "X"}, {"POE_LINE_LIST", "C14", "1"}, {"POE_LINE_LIST", "D14", "A"}, {"POE_LINE_LIST", "E14", "9"},
                {"POE_LINE_LIST", "H10", Nothing}, {"POE_LINE_LIST", "B15", "W"}, {"POE_LINE_LIST", "C15", "10"}, {"POE_LINE_LIST", "E15", "001"})
            s.RunChoosing("OPRUN ObjectProperties2_LTG LineListXLS_XlsxToDwg", file)
            Assert.Contains("Excel import finished successfully.", s.Output)
            For Each handle In {h(0), h(1)}
                Dim d = s.Data(Of ObjectProperties2_LTG)(handle)
                ' Blank cells in row 13, such as V13 and AA13, keep -10 and 0.5, while filled
                ' cells overwrite. Both objects of the line get the same values.
                Assert.Equal({"P-200", "150", "-10", "0.5", "checked"}, {d.POE_FROM, d.POE_TempData_DesignTempMax, d.POE_TempData_DesignTempMin, d.POE_PressureData_DesignPressureMin, d.POE_Div5_Remarks})
                ' The cell text "1,5" arrives as the number 1.5.
                Assert.Equal(1.5, d.POE_Div2_Density)
                Assert.Equal("16", d.POE_PressureData_DesignPressureMax)
            Next
            ' The size column is not taken over; the other line is untouched.
            Assert.Equal("100", s.Data(Of ObjectProperties2_LTG)(h(0)).POE_DN)
            Assert.Equal("E-1", s.Data(Of ObjectProperties2_LTG)(h(2)).POE_FROM)
            ' Column AR reports per row: GeomUpdated for the matched row and "Geom not found" for
            ' rows 14 and 15.
            Assert.Equal({"GeomUpdated", "Geom not found", "Geom not found"}, {"AR13", "AR14", "AR15"}.Select(Function(a) CellText(file, "POE_LINE_LIST", a)))
        End Using
    End Sub

    <Fact>
    Public Sub V1ImportUpdatesSizeClassInsulationFromAndTo()
        Using s As New Session
            Dim h As String() = Drawing(s, "ObjectProperties_LTG")
            Dim file As String = LineList(s, "Lines")
            s.RunChoosing("OPRUN ObjectProperties_LTG LineListXLS_DwgToXlsx", file)
            ' After the export, row 13 holds S-20-B-002 and row 14 holds W-10-A-001. Row 14 gets a
            ' new size, class, thickness and To, and row 15 lacks the section.
            MakeWorkbook(file, {"Lines", "A14", "150"}, {"Lines", "F14", "A2"}, {"Lines", "H14", "80"}, {"Lines", "K14", "T-9"},
                         {"Lines", "G10", Nothing}, {"Lines", "B15", "W"}, {"Lines", "C15", "10"}, {"Lines", "E15", "001"})
            s.RunChoosing("OPRUN ObjectProperties_LTG LineListXLS_XlsxToDwg", file)
            For Each handle In {h(0), h(1)}
                Dim d = s.Data(Of ObjectProperties_LTG)(handle)
                ' Unlike V2, V1 takes over the size 150. INSUL_TYPE stays H and FROM stays P-101,
                ' since their cells still hold the exported values.
                Assert.Equal({"150", "A2", "H", "80", "P-101", "T-9"}, {d.POE_DN, d.POE_PIPE_CLASS, d.POE_INSUL_TYPE, d.POE_INSUL_THK, d.POE_FROM, d.POE_TO})
            Next
            Assert.Equal("80", s.Data(Of ObjectProperties_LTG)(h(2)).POE_DN)
            ' Row 13 is reported updated too, as it matches S-20-B-002; that line's DN stays 80
            ' because A13 holds the exported 80.
            Assert.Equal({"GeomUpdated", "GeomUpdated", "Geom not found"}, {"AR13", "AR14", "AR15"}.Select(Function(a) CellText(file, 1, a)))
        End Using
    End Sub

    <Theory, InlineData("ObjectProperties2_LTG", "LineListXLS_DwgToXlsx"), InlineData("ObjectProperties2_LTG", "LineListXLS_XlsxToDwg"),
             InlineData("ObjectProperties_LTG", "LineListXLS_DwgToXlsx"), InlineData("ObjectProperties_LTG", "LineListXLS_XlsxToDwg")>
    Public Sub WorkbookWithoutSizeHeadingIsRefused(moduleName As String, functionName As String)
        Using s As New Session
            Dim h As String = Drawing(s, moduleName)(0)
            ' "Nominal size" in place of "Size" makes the workbook invalid, even though row 13
            ' would match W-10-A-001.
            Dim file As String = MakeWorkbook(IO.Path.Combine(s.Folder, "other.xlsx"), {"POE_LINE_LIST", "A10", "Nominal size"}, {"POE_LINE_LIST", "A13", "150"}, {"POE_LINE_LIST", "B13", "W"})
            Dim before As Byte() = IO.File.ReadAllBytes(file)
            s.RunChoosing("OPRUN " & moduleName & " " & functionName, file)
            Assert.Contains("XLSX-File is not a valid Line-List file", s.Output)
            ' In all four cases, neither the file nor the DN 100 of the first line changes.
            Assert.Equal(before, IO.File.ReadAllBytes(file))
            Assert.Equal("100", If(moduleName = "ObjectProperties_LTG", s.Data(Of ObjectProperties_LTG)(h).POE_DN, s.Data(Of ObjectProperties2_LTG)(h).POE_DN))
        End Using
    End Sub

    ''' <summary>
    ''' The V2 import reports a read error and both exports report an unknown error, while the file
    ''' is left as plain text each time.
    ''' </summary>
    <Theory, InlineData("ObjectProperties2_LTG", "LineListXLS_XlsxToDwg", "Excel import finished with errors (during XLSX-Read)."),
             InlineData("ObjectProperties2_LTG", "LineListXLS_DwgToXlsx", "Unknown error exporting to file"),
             InlineData("ObjectProperties_LTG", "LineListXLS_DwgToXlsx", "Unknown error exporting to file")>
    Public Sub UnreadableWorkbookIsReported(moduleName As String, functionName As String, message As String)
        Using s As New Session
            Drawing(s, moduleName)
            Dim file As String = IO.Path.Combine(s.Folder, "linelist.xlsx")
            IO.File.WriteAllText(file, "not a workbook")
            s.RunChoosing("OPRUN " & moduleName & " " & functionName, file)
            Assert.Contains(message, s.Output)
            Assert.Equal("not a workbook", IO.File.ReadAllText(file))
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookWithoutTheSheetIsRefusedAndCancelIsReported()
        Using s As New Session
            Drawing(s, "ObjectProperties2_LTG")
            ' This workbook has sheet Lines but no POE_LINE_LIST sheet, so the V2 export refuses
            ' it.
            s.RunChoosing("OPRUN ObjectProperties2_LTG LineListXLS_DwgToXlsx", LineList(s, "Lines"))
            Assert.Contains("XLSX-File is not a valid Line-List file", s.Output)
            ' Nothing as the chosen file stands for no file chosen, which cancels the import.
            s.RunChoosing("OPRUN ObjectProperties2_LTG LineListXLS_XlsxToDwg", Nothing)
            Assert.Contains("No (valid) file selected, function cancelled.", s.Output)
        End Using
    End Sub

End Class
