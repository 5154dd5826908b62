Imports TORTERIO.TalriVan

''' <summary>Instrument list export and import (V2 ItemListXLS_DwgToXlsx / ItemListXLS_XlsxToDwg).</summary>
Public Class InstrumentListTests

    Private Shared Function Workbook(s As Session) As String
        ' Headings sit in row 8 of sheet InstrumentList, after a Cover sheet. poe_range is lower
        ' case, and Line-ID and Remark are not tags of the blocks.
        Return MakeWorkbook(IO.Path.Combine(s.Folder, "instruments.xlsx"), {"Cover", "A1", "instruments"},
                            {"InstrumentList", "A8", "POE_FUNCTION"}, {"InstrumentList", "B8", "POE_NUMBER"}, {"InstrumentList", "C8", "Line-ID"},
                            {"InstrumentList", "D8", "poe_range"}, {"InstrumentList", "E8", "Remark"})
    End Function

    ''' <summary>A line and two instruments linked to it by LineAtt_to_BlockAtt; gives line, TI, PI.</summary>
    Private Shared Function Drawing(s As Session) As String()
        Dim h As String() = {s.Add("LINE 0,0 1000,0 PIPE"), s.Add("INSERT POE_52_TI 10,0 POE_FUNCTION=TI;POE_NUMBER=101;POE_RANGE=0-100"),
                             s.Add("INSERT POE_52_PI 20,0 POE_FUNCTION=PI;POE_NUMBER=102;POE_RANGE=0-16")}
        ' The line has no pipe class; its id W-10-A-001 still comes from fluid, unit, section and
        ' number.
        s.Run("OPSET ObjectProperties2_LTG " & h(0) & " POE_DN=100;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001")
        s.Answers(h(0), h(1) & " " & h(2), "")
        ' This links both instruments to the line, giving each a handle attribute.
        s.Run("OPRUN ObjectProperties2_LTG LineAtt_to_BlockAtt")
        Return h
    End Function

    <Fact>
    Public Sub ExportWritesOneRowPerLinkedInstrument()
        Using s As New Session
            Dim h As String() = Drawing(s)
            Dim file As String = Workbook(s)
            s.RunChoosing("OPRUN ObjectProperties2_LTG InstrumentListXLS_DwgToXlsx", file)
            Assert.Contains("Excel export finished successfully.", s.Output)
            Dim rows = ReadRows(file, "InstrumentList", 10, 45)
            ' Each row is cut to its first five cells plus its 44th and 45th cells. In order these
            ' are function, number, the linked line's id, range, an empty Remark, the drawing
            ' name, and the block's handle with "&h".
            Assert.Equal({"TI|101|W-10-A-001|0-100||" & Program.Doc.Name & "|&h" & h(1), "PI|102|W-10-A-001|0-16||" & Program.Doc.Name & "|&h" & h(2)},
                         rows.Select(Function(r) String.Join("|", r.Take(5).Concat(r.Skip(43)))))
        End Using
    End Sub

    <Fact>
    Public Sub BlocksWithoutALinkedLineAreLeftOut()
        Using s As New Session
            Drawing(s)
            ' The FI block points at a handle that is no line in this drawing. The LI block has no
            ' handle attribute at all, and neither one gets a row.
            s.Add("INSERT POE_52_FI 30,0 POE_FUNCTION=FI;POE_NUMBER=103;POE_SOURCELINE_HANDLE=&h999")
            s.Add("INSERT POE_52_LI 40,0 POE_FUNCTION=LI;POE_NUMBER=104")
            Dim file As String = Workbook(s)
            s.RunChoosing("OPRUN ObjectProperties2_LTG InstrumentListXLS_DwgToXlsx", file)
            Assert.Contains("No attribute for handle to pipe in block 'POE_52_LI'", s.Output)
            ' Only the rows for numbers 101 and 102 are read back, each checked by its second
            ' cell.
            Assert.Equal({"101", "102"}, ReadRows(file, "InstrumentList", 10, 2).Select(Function(r) r(1)))
        End Using
    End Sub

    <Fact>
    Public Sub ImportWritesChangedCellsIntoTheAttributes()
        Using s As New Session
            Dim h As String() = Drawing(s)
            Dim file As String = Workbook(s)
            s.RunChoosing("OPRUN ObjectProperties2_LTG InstrumentListXLS_DwgToXlsx", file)
            ' The export put TI in row 10, so the range, Remark and Line-ID cells of that row are
            ' edited.
            MakeWorkbook(file, {"InstrumentList", "D10", "0-200"}, {"InstrumentList", "E10", "moved"}, {"InstrumentList", "C10", "X-1-A-1"})
            s.RunChoosing("OPRUN ObjectProperties2_LTG InstrumentListXLS_XlsxToDwg", file)
            ' Only the TI range changes: its number stays, and PI in row 11 keeps 0-16. TI keeps
            ' four attributes: the three inserted plus the handle added by Drawing.
            Assert.Equal({"0-200", "101", "0-16"}, {s.Attribute(h(1), "POE_RANGE"), s.Attribute(h(1), "POE_NUMBER"), s.Attribute(h(2), "POE_RANGE")})
            ' Headings that are no attribute tag of the block change nothing.
            Assert.Equal({"", "", 4}, {s.Attribute(h(1), "Remark"), s.Attribute(h(1), "Line-ID"), CType(s.Obj(h(1)), BlockReference).AttributeCollection.Count})
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableWorkbookIsReported()
        Using s As New Session
            Drawing(s)
            Dim file As String = IO.Path.Combine(s.Folder, "instruments.xlsx")
            ' Plain text under an .xlsx name stands in for a workbook that cannot be opened.
            IO.File.WriteAllText(file, "not a workbook")
            s.RunChoosing("OPRUN ObjectProperties2_LTG InstrumentListXLS_DwgToXlsx", file)
            Assert.Contains("Unknown error", s.Output)
        End Using
    End Sub

    <Theory, InlineData("InstrumentListXLS_DwgToXlsx"), InlineData("InstrumentListXLS_XlsxToDwg")>
    Public Sub WorkbookWithoutTheLineIdHeadingIsRefused(functionName As String)
        Using s As New Session
            Dim h As String() = Drawing(s)
            ' The heading "Line" replaces "Line-ID". AS10 carries the TI handle and D10 a new
            ' range, which an accepted import would apply.
            Dim file As String = MakeWorkbook(IO.Path.Combine(s.Folder, "other.xlsx"), {"InstrumentList", "C8", "Line"}, {"InstrumentList", "D8", "POE_RANGE"},
                                              {"InstrumentList", "D10", "0-1"}, {"InstrumentList", "AS10", "&h" & h(1)})
            Dim before As Byte() = IO.File.ReadAllBytes(file)
            s.RunChoosing("OPRUN ObjectProperties2_LTG " & functionName, file)
            Assert.Contains("Excel file content does not match.", s.Output)
            ' Identical bytes show that the export did not write to the refused file.
            Assert.Equal(before, IO.File.ReadAllBytes(file))
            Assert.Equal("0-100", s.Attribute(h(1), "POE_RANGE"))
        End Using
    End Sub

End Class
