Imports TORTERIO.TalriVan

''' <summary>Material list export (MaterialListXLS_DwgToXlsx) in both modules.</summary>
Public Class MtoTests

    ''' <summary>
    ''' Builds template.xlsx in the session folder with a single MTO sheet. Six cells hold header
    ''' placeholders and F6 holds plain text. The first export test reads these cells back from
    ''' sheet 1 of the written workbook: it expects each placeholder to be replaced and F6 to stay
    ''' "fixed".
    ''' </summary>
    Private Shared Function Template(s As Session) As String
        Return MakeWorkbook(IO.Path.Combine(s.Folder, "template.xlsx"),
                            {"MTO", "A1", "<DLG_PROJECT_NAME>"}, {"MTO", "B2", "Line <POE_LINE_ID> / <POE_PIPE_CLASS>"},
                            {"MTO", "C3", "<DLG_REV_NR>"}, {"MTO", "D4", "<DLG_REV_DATE>"}, {"MTO", "E5", "<DLG_REV_REVISOR>"},
                            {"MTO", "AD30", "<DLG_REV_DESCRIPTION>"}, {"MTO", "F6", "fixed"})
    End Function

    ''' <summary>
    ''' Stores the four header values as an earlier run would have left them. The header form is
    ''' only answered with OK, so these are the values the export puts into the placeholders. The
    ''' revision number "R1" also appears in the expected file name.
    ''' </summary>
    Private Shared Sub Header(project As String)
        SetSetting("MTOtoXLSX_Header_ProjectName", project)
        SetSetting("MTOtoXLSX_Header_RevNumber", "R1")
        SetSetting("MTOtoXLSX_Header_RevRevisor", "AB")
        SetSetting("MTOtoXLSX_Header_RevDescription", "first issue")
    End Sub

    ''' <summary>
    ''' Expected output path is the session folder plus "Plant_BOM_" &amp; lineId &amp; "_R1_" &amp;
    ''' today as yyyyMMdd &amp; ".xlsx", for example Plant_BOM_W-10-A-001_R1_&lt;yyyyMMdd&gt;.xlsx.
    ''' It matches only while Header keeps the revision number "R1".
    ''' </summary>
    Private Shared Function Written(s As Session, lineId As String) As String
        Return IO.Path.Combine(s.Folder, "Plant_BOM_" & lineId & "_R1_" & Date.Today.ToString("yyyyMMdd") & ".xlsx")
    End Function

    ''' <summary>Runs the export, answering the header form with OK and the file dialog with the template.</summary>
    Private Shared Function Export(s As Session, moduleName As String, Optional overwrite As String = Nothing) As DialogAnswers
        ' The answers are queued in the order the dialogs appear: the header form's OK, then the
        ' template in the file dialog. A third answer is added only when one is given, for the
        ' message box shown when an output workbook already exists.
        Dim steps As New List(Of Func(Of Windows.Forms.Form, Boolean)) From {DialogAnswers.Button("OK"), DialogAnswers.File(Template(s))}
        If overwrite IsNot Nothing Then steps.Add(DialogAnswers.Button(overwrite))
        ' The timer starts in the constructor, so it must be running before Run, which does not
        ' return until the job's dialogs are closed.
        Dim answers As New DialogAnswers(steps.ToArray)
        s.Run("OPRUN " & moduleName & " MaterialListXLS_DwgToXlsx")
        ' Dispose only stops the timer, so the caller can still read Seen and Pending on the
        ' returned object.
        answers.Dispose()
        Return answers
    End Function

    ''' <summary>
    ''' Both pipes get fluid W, unit 10, section A and number 001, which the module joins into line
    ''' id W-10-A-001, with sizes 100 and 50. The two valve blocks share size 100 and tag HV-1. Only
    ''' the first carries flange, gasket and bolt counts of 2, and only the second carries a remark.
    ''' </summary>
    Private Shared Sub Drawing(s As Session, moduleName As String)
        s.Run("OPSET " & moduleName & " " & s.Add("LINE 0,0 1000,0 PIPE") & " POE_DN=100;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1")
        s.Run("OPSET " & moduleName & " " & s.Add("LINE 0,0 0,500 PIPE") & " POE_DN=50;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1")
        s.Add("INSERT VALVE 10,0 MTO POE_LINE_ID=W-10-A-001;POE_PIPE_CLASS=A1;POE_MTO_SC=V;POE_DN=100;POE_TAG_NUMBER=HV-1;POE_MTO_CNT_FLANGE=2;POE_MTO_CNT_GASKET=2;POE_MTO_CNT_BOLT=2")
        s.Add("INSERT VALVE 20,0 MTO POE_LINE_ID=W-10-A-001;POE_PIPE_CLASS=A1;POE_MTO_SC=V;POE_DN=100;POE_TAG_NUMBER=HV-1;POE_REMARK=spare")
    End Sub

    ''' <summary>Each written row as "code|tag|DN1|DN2|count|remark".</summary>
    Private Shared Function Positions(file As String) As String()
        Return ReadRows(file, 1, 16, 10).Select(Function(r) String.Join("|", r(1), r(3), r(4), r(5), r(8), r(9))).ToArray
    End Function

    <Theory, InlineData("ObjectProperties2_LTG"), InlineData("ObjectProperties_LTG")>
    Public Sub ExportWritesOneWorkbookPerLineWithMergedPositions(moduleName As String)
        Using s As New Session
            Header("Plant")
            Drawing(s, moduleName)
            ' A different fluid, unit, section and number give line id S-20-B-002, so a second
            ' workbook is expected next to the first.
            s.Run("OPSET " & moduleName & " " & s.Add("LINE 0,0 9,9") & " POE_DN=80;POE_FLUID=S;POE_UNIT=20;POE_SECTION=B;POE_NO=002;POE_PIPE_CLASS=B2")
            Export(s, moduleName)
            Dim file As String = Written(s, "W-10-A-001")
            Assert.Contains("XLSX written: " & IO.Path.GetFileName(file), s.Output)
            Assert.True(IO.File.Exists(Written(s, "S-20-B-002")))
            ' Largest size first; the two equal valves are one row of 2, their flange, gasket and
            ' bolt counts are added to the F, G and B rows.
            Assert.Equal({"B||100||2|Sätze", "E9||100|||Zeile prüfen", "F||100||2|", "G||100||2|", "P||100|||Zeile prüfen",
                          "SUP||100|||Zeile prüfen", "T||100|100||Zeile prüfen", "V|HV-1|100||2|spare",
                          "B||50|||Sätze", "E9||50|||Zeile prüfen", "F||50|||", "G||50|||", "P||50|||Zeile prüfen",
                          "SUP||50|||Zeile prüfen", "T||50|50||Zeile prüfen"}, Positions(file))
            ' The revision date is expected as day.month.year without leading zeros. F6 held no
            ' placeholder and must come through unchanged.
            Assert.Equal({"Plant", "Line W-10-A-001 / A1", "R1", Date.Today.Day & "." & Date.Today.Month & "." & Date.Today.Year, "AB", "first issue", "fixed"},
                         {"A1", "B2", "C3", "D4", "E5", "AD30", "F6"}.Select(Function(a) CellText(file, 1, a)))
        End Using
    End Sub

    <Theory, InlineData("ObjectProperties2_LTG"), InlineData("ObjectProperties_LTG")>
    Public Sub SizesAreSplitAndTheLargestComesFirst(moduleName As String)
        Using s As New Session
            Header("Plant")
            ' The doubled quote in the VB string yields one inch sign, so the sizes are 2" and
            ' 10-1/2".
            s.Run("OPSET " & moduleName & " " & s.Add("LINE 0,0 1000,0") & " POE_DN=2"";POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1")
            s.Run("OPSET " & moduleName & " " & s.Add("LINE 0,0 0,1000") & " POE_DN=10-1/2"";POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1")
            ' Reducer sizes are written with either "x" or "/" between them. The expected rows put
            ' the larger size in DN1, so "50x100" becomes 100|50, while 2"/1" is already in that
            ' order.
            s.Add("INSERT RED 0,0 POE_LINE_ID=W-10-A-001;POE_PIPE_CLASS=A1;POE_MTO_SC=R;POE_DN=50x100")
            s.Add("INSERT RED 0,0 POE_LINE_ID=W-10-A-001;POE_PIPE_CLASS=A1;POE_MTO_SC=R;POE_DN=2""/1""")
            s.Add("INSERT ELB 0,0 POE_LINE_ID=W-10-A-001;POE_PIPE_CLASS=A1;POE_MTO_SC=E;POE_DN=1-1/2""")
            Export(s, moduleName)
            ' Codes are compared by first character, so FGPST also drops the SUP rows. E9 needs
            ' its own prefix test because the elbow row E must stay.
            Dim sizes = Positions(Written(s, "W-10-A-001")).Where(Function(r) Not r.StartsWith("B|") AndAlso Not r.StartsWith("E9|") AndAlso Not "FGPST".Contains(r(0))).ToArray
            Assert.Equal({"R||100|50|1|", "R||2""|1""|1|", "E||1-1/2""||1|"}, sizes)
            Dim seeds = Positions(Written(s, "W-10-A-001")).Where(Function(r) r.StartsWith("P|")).ToArray
            ' The 10-1/2" pipe row comes before 2", and each pipe row carries the remark "Zeile
            ' prüfen".
            Assert.Equal({"P||10-1/2""|||Zeile prüfen", "P||2""|||Zeile prüfen"}, seeds)
        End Using
    End Sub

    ''' <summary>
    ''' Only Cancel is queued and Header is not called. Pending 0 proves that the header form
    ''' appeared and was cancelled, with no file dialog left to answer.
    ''' </summary>
    <Fact>
    Public Sub CancelledHeaderWritesNothing()
        Using s As New Session
            Drawing(s, "ObjectProperties2_LTG")
            Dim answers As New DialogAnswers(DialogAnswers.Button("Cancel"))
            s.Run("OPRUN ObjectProperties2_LTG MaterialListXLS_DwgToXlsx")
            answers.Dispose()
            Assert.Equal(0, answers.Pending)
            Assert.Empty(IO.Directory.GetFiles(s.Folder, "*.xlsx"))
        End Using
    End Sub

    <Fact>
    Public Sub ExistingWorkbookIsKeptOnNoAndReplacedOnYes()
        Using s As New Session
            Header("Plant")
            Drawing(s, "ObjectProperties2_LTG")
            Dim file As String = Written(s, "W-10-A-001")
            ' Pre-creates the expected output file with a sheet "Old", so that the export has to
            ' ask before overwriting it.
            MakeWorkbook(file, {"Old", "A1", "old list"})
            Dim answers = Export(s, "ObjectProperties2_LTG", "No")
            ' Seen keeps the control and field texts of each answered dialog in order, so the last
            ' entry is the overwrite message box.
            Assert.Contains("Overwrite existing File(s)", answers.Seen.Last)
            Assert.Equal("old list", CellText(file, 1, "A1"))
            Export(s, "ObjectProperties2_LTG", "Yes")
            ' After Yes, sheet 1 is the filled template, whose A1 holds the project name.
            Assert.Equal("Plant", CellText(file, 1, "A1"))
        End Using
    End Sub

End Class
