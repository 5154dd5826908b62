Imports TORTERIO.TalriVan

''' <summary>Breaking lines, line data to block attributes and selecting by pipe data, in both modules.</summary>
Public Class EditTests

    ''' <summary>
    ''' The leading space separates this data from the handle it is appended to in each OPSET
    ''' command. The fluid, unit, section and number parts are what the block tests expect to see
    ''' joined as W-10-A-001.
    ''' </summary>
    Private Const PipeData As String = " POE_DN=100;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1"

    ''' <summary>The live lines as "x1-x2 layer" and whether each carries the module's data.</summary>
    Private Shared Function Pieces(s As Session, moduleName As String) As String()
        ' Each LIST row is split on spaces. Token 0 is the handle, looked up in both modules;
        ' token 2 is the layer; token 3 holds the end points. A token such as "(0,0,0)-(300,0,0)"
        ' loses ",0,0)" and "(" and becomes "0-300", which reads right only for lines on the x
        ' axis, as all lines here are.
        Return s.Run("LIST").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains(" LINE ")).Select(
            Function(l) l.Split(" "c)(3).Replace(",0,0)", "").Replace("(", "") & " " & l.Split(" "c)(2) & " " &
                        (s.Data(Of ObjectProperties2_LTG)(l.Split(" "c)(0)) IsNot Nothing OrElse s.Data(Of ObjectProperties_LTG)(l.Split(" "c)(0)) IsNot Nothing)).ToArray
    End Function

    ''' <summary>
    ''' The theory runs once per module, so both must break a line the same way.
    ''' </summary>
    <Theory, InlineData("ObjectProperties2_LTG"), InlineData("ObjectProperties_LTG")>
    Public Sub BreakLeavesTheOuterPiecesWithTheirData(moduleName As String)
        Using s As New Session
            Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET " & moduleName & " " & line & PipeData)
            ' The break points lie 5 units off the line, yet the pieces end at x 300 and 700. So
            ' only the position along the line counts.
            s.Answers(line, "300,5", "700,-5", "")
            s.Run("OPRUN " & moduleName & " ObjectBreak")
            ' Only the two outer pieces remain, and both still carry data. The span between the
            ' points is gone, and the line data is carried onto each piece.
            Assert.Equal({"0-300 layer=PIPE True", "700-1000 layer=PIPE True"}, Pieces(s, moduleName))
            ' The original line is erased, so the pieces are new objects.
            Assert.True(s.Obj(line).IsErased)
        End Using
    End Sub

    ''' <summary>
    ''' Points given in reverse order still cut out 300 to 700. An empty second point gives a single
    ''' split at 400 with both halves kept. A first point at the line's start leaves nothing before
    ''' it, so only 250-1000 remains.
    ''' </summary>
    <Theory>
    <InlineData("700,0", "300,0", "0-300|700-1000")>
    <InlineData("400,0", "", "0-400|400-1000")>
    <InlineData("0,0", "250,0", "250-1000")>
    Public Sub BreakPointsDecideThePieces(point1 As String, point2 As String, expected As String)
        Using s As New Session
            Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET ObjectProperties2_LTG " & line & PipeData)
            s.Answers(line, point1, point2, "ESC")
            s.Run("OPRUN ObjectProperties2_LTG ObjectBreak")
            ' Each expected span gains the layer and data suffix that Pieces builds.
            Assert.Equal(expected.Split("|"c).Select(Function(p) p & " layer=PIPE True"), Pieces(s, "ObjectProperties2_LTG"))
        End Using
    End Sub

    <Fact>
    Public Sub BreakCancelledAtTheFirstPointChangesNothing()
        Using s As New Session
            Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET ObjectProperties2_LTG " & line & PipeData)
            ' An empty first point stops the command before any break, so the line keeps its full
            ' length and its data.
            s.Answers(line, "", "")
            Assert.Contains("No break-point selected, function cancelled.", s.Run("OPRUN ObjectProperties2_LTG ObjectBreak"))
            Assert.Equal({"0-1000 layer=PIPE True"}, Pieces(s, "ObjectProperties2_LTG"))
        End Using
    End Sub

    <Theory, InlineData("ObjectProperties2_LTG"), InlineData("ObjectProperties_LTG")>
    Public Sub LineDataGoesIntoTheBlockAttributes(moduleName As String)
        Using s As New Session
            Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET " & moduleName & " " & line & PipeData)
            ' The "?" values are placeholders the command fills from the line. POE_TAG_NUMBER has
            ' no counterpart in the line data, so it must keep HV-1.
            Dim valve As String = s.Add("INSERT VALVE 10,0 POE_LINE_ID=?;POE_DN=?;POE_PIPE_CLASS=?;POE_TAG_NUMBER=HV-1")
            ' The lower-case tag poe_dn still receives DN 100, so tags are matched regardless of
            ' case.
            Dim flange As String = s.Add("INSERT FLANGE 20,0 poe_dn=?")
            s.Answers(line, valve & " " & flange, "")
            s.Run("OPRUN " & moduleName & " LineAtt_to_BlockAtt")
            ' The line id is built from fluid, unit, section and number: W, 10, A and 001 give
            ' W-10-A-001.
            Assert.Equal({"W-10-A-001", "100", "A1", "HV-1", "100"}, {s.Attribute(valve, "POE_LINE_ID"), s.Attribute(valve, "POE_DN"), s.Attribute(valve, "POE_PIPE_CLASS"), s.Attribute(valve, "POE_TAG_NUMBER"), s.Attribute(flange, "POE_DN")})
            ' Only ObjectProperties2_LTG records the source line, as "&h" followed by its handle.
            ' With the other module the attribute reads as empty.
            Assert.Equal(If(moduleName = "ObjectProperties2_LTG", "&h" & line, ""), s.Attribute(valve, "POE_SOURCELINE_HANDLE"))
        End Using
    End Sub

    <Fact>
    Public Sub HandleAttributeIsAddedOnceThenUpdated()
        Using s As New Session
            Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET ObjectProperties2_LTG " & line & PipeData)
            Dim valve As String = s.Add("INSERT VALVE 10,0 POE_DN=100")
            ' The valve starts without a handle attribute, while the tee already has one pointing
            ' at another handle.
            Dim tee As String = s.Add("INSERT TEE 20,0 POE_SOURCELINE_HANDLE=&h99")
            s.Answers(line, valve & " " & tee, "")
            s.Run("OPRUN ObjectProperties2_LTG LineAtt_to_BlockAtt")
            s.Answers(line, valve & " " & tee, "")
            Dim output As String = s.Run("OPRUN ObjectProperties2_LTG LineAtt_to_BlockAtt")
            Dim added As AttributeReference = Nothing
            ' The transaction is opened only to reach the attribute reference and read its
            ' Invisible flag.
            Using tr As Transaction = Program.Doc.Database.TransactionManager.StartTransaction
                added = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(tr, CType(s.Obj(valve), BlockReference).AttributeCollection, "POE_SOURCELINE_HANDLE", OpenMode.ForRead)
            End Using
            Assert.True(added.Invisible)
            Assert.Equal({"&h" & line, "&h" & line}, {s.Attribute(valve, "POE_SOURCELINE_HANDLE"), s.Attribute(tee, "POE_SOURCELINE_HANDLE")})
            ' The valve goes from one attribute to two through the added handle. The tee's
            ' existing handle is overwritten, so it stays at one, and the second run adds nothing.
            Assert.Equal({2, 1}, {CType(s.Obj(valve), BlockReference).AttributeCollection.Count, CType(s.Obj(tee), BlockReference).AttributeCollection.Count})
            ' A second run finds everything current.
            Assert.Contains("Selected Blocks do not contain Attributes.", output)
        End Using
    End Sub

    ''' <summary>Lines and blocks for the selection: some fit line 12 (in other case and spacing), some not.</summary>
    Private Shared Function SelectionDrawing(s As Session, moduleName As String) As String()
        ' The valve h(3) differs from the h(0) line data only by case and spaces. The valve h(4)
        ' lacks the pipe class, and h(5) shares DN 50 with the line h(2).
        Dim h As String() = {s.Add("LINE 0,0 1000,0 PIPE"), s.Add("LINE 0,0 0,1000 PIPE"), s.Add("LINE 0,0 9,9 PIPE"),
                             s.Add("INSERT VALVE 10,0 POE_DN= 100;POE_LINE_ID=w-10-a-001 ;POE_PIPE_CLASS=A1"),
                             s.Add("INSERT VALVE 20,0 POE_DN=100;POE_LINE_ID=W-10-A-001"),
                             s.Add("INSERT VALVE 30,0 POE_DN=50;POE_LINE_ID=W-10-A-001;POE_PIPE_CLASS=A1")}
        s.Run("OPSET " & moduleName & " " & h(0) & PipeData)
        ' This line has the values of the first line in other case, with a space after DN 100.
        s.Run("OPSET " & moduleName & " " & h(1) & " POE_DN=100 ;POE_FLUID=w;POE_UNIT=10;POE_SECTION=a;POE_NO=001;POE_PIPE_CLASS=a1")
        s.Run("OPSET " & moduleName & " " & h(2) & " POE_DN=50;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1")
        Return h
    End Function

    <Theory, InlineData("ObjectProperties2_LTG"), InlineData("ObjectProperties_LTG")>
    Public Sub SelectionTakesLinesAndBlocksOfTheSameData(moduleName As String)
        Using s As New Session
            Dim h As String() = SelectionDrawing(s, moduleName)
            s.Run("SELECT " & h(0))
            s.Run("OPRUN " & moduleName & " SelectObjects_from_SelectedLtgProperties")
            ' Selecting h(0) also picks up h(1) and h(3), so matching ignores case and surrounding
            ' spaces. h(2) and h(5) differ by DN 50, and h(4) lacks the pipe class.
            Assert.Equal(h(0) & " " & h(1) & " " & h(3), s.Run("SELECT").Replace("Selected:", "").Trim)
        End Using
    End Sub

    <Fact>
    Public Sub SelectionPromptRefusesObjectsWithoutDataAndEnterCancels()
        Using s As New Session
            Dim h As String() = SelectionDrawing(s, "ObjectProperties2_LTG")
            ' With nothing preselected, the command prompts. The block h(4) is refused with a
            ' message, then the line h(2) is accepted.
            s.Answers(h(4), h(2), "")
            Dim output As String = s.Run("OPRUN ObjectProperties2_LTG SelectObjects_from_SelectedLtgProperties")
            Assert.Contains("This was not a valid pipe/line.", output)
            ' DN 50 of the line h(2) matches only the valve h(5).
            Assert.Equal(h(2) & " " & h(5), s.Run("SELECT").Replace("Selected:", "").Trim)
            ' This clears the selection the last run left behind, so the next run must prompt. It
            ' gets no answer and reports cancellation.
            Program.Doc.Editor.SetImpliedSelection({})
            Assert.Contains("No valid pipe/line selected, function cancelled.", s.Run("OPRUN ObjectProperties2_LTG SelectObjects_from_SelectedLtgProperties"))
        End Using
    End Sub

End Class
