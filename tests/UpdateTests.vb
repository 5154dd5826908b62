Imports TORTERIO.TalriVan

''' <summary>Updating V1 objects and labels to V2 (updateLinesFromV1toV2).</summary>
Public Class UpdateTests

    ''' <summary>
    ''' Command that runs the V2 module's update function by its listed name.
    ''' </summary>
    Private Const Update As String = "OPRUN ObjectProperties2_LTG Update Objects from V1 to V2"

    Private Shared Function LabelData(s As Session, label As String) As String()
        ' Each XData entry as its type code and value, for example "1005 " followed by the handle
        ' of the labelled line.
        Return CType(s.Obj(label), BlockReference).XData.Select(Function(tv) tv.TypeCode & " " & tv.Value.ToString).ToArray
    End Function

    <Fact>
    Public Sub V1LinesAndLabelsGetV2Data()
        Using s As New Session
            Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET ObjectProperties_LTG " & line & " POE_DN=100;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1;POE_PID=P1;POE_FROM=P-101;POE_TO=T-1")
            Dim label As String = s.Add("OPLABEL ObjectProperties_LTG " & line & " 500,50")
            Assert.DoesNotContain("No objects", s.Run(Update))
            Dim v2 = s.Data(Of ObjectProperties2_LTG)(line)
            ' Fields with a V1 counterpart are copied, and the line id comes out as W-10-A-001.
            ' The V2-only fluid name is expected as "" while the design temperature is Nothing.
            Assert.Equal({"100", "W-10-A-001", "A1", "P1", "P-101", "T-1", "", Nothing},
                         {v2.POE_DN, v2.POE_LINE_ID, v2.POE_PIPE_CLASS, v2.POE_PID, v2.POE_FROM, v2.POE_TO, v2.POE_Div2_FluidName, v2.POE_TempData_DesignTempMin})
            Assert.False(v2.POE_Div2_Density.HasValue)
            ' The V1 data stays on the line beside the new V2 data.
            Assert.NotNull(s.Data(Of ObjectProperties_LTG)(line))
            ' The label keeps its V1 entry and gains a V2 label entry after it, whose 1005 value
            ' is the same line handle.
            Assert.Equal({"1001 TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties_LTG....OPLabel", "1005 " & line,
                          "1001 TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel", "1005 " & line}, LabelData(s, label))
        End Using
    End Sub

    ''' <summary>A V1 line and its label, which also gets that application's entry; gives line and label.</summary>
    Private Shared Function LabelWithEntry(s As Session, appName As String, entry As TypedValue) As String()
        Dim line As String = s.Add("LINE 0,0 1000,0 PIPE")
        ' Only a size is given, which is enough for OPLABEL to place a V1 label.
        s.Run("OPSET ObjectProperties_LTG " & line & " POE_DN=100")
        Dim label As String = s.Add("OPLABEL ObjectProperties_LTG " & line & " 500,50")
        Using tr As Transaction = Program.Doc.Database.TransactionManager.StartTransaction
            ' The application name is registered before the label's XData is given an entry under
            ' that name.
            OPCADTools.registerApp(tr, Program.Doc.Database, appName)
            s.Obj(label).XData = New ResultBuffer(New TypedValue(1001, appName), entry)
        End Using
        Return {line, label}
    End Function

    <Fact>
    Public Sub OtherApplicationsLabelDataStaysItsOwn()
        Using s As New Session
            Dim h As String() = LabelWithEntry(s, "OTHER", New TypedValue(1000, "other value"))
            Dim line As String = h(0), label As String = h(1)
            s.Run(Update)
            ' The other application's entries keep their place after the V1 entry, and the V2
            ' label entry is appended last.
            Assert.Equal({"1001 TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties_LTG....OPLabel", "1005 " & line, "1001 OTHER", "1000 other value",
                          "1001 TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel", "1005 " & line}, LabelData(s, label))
        End Using
    End Sub

    <Fact>
    Public Sub DrawingWithoutV1ObjectsShowsItsMessage()
        Using s As New Session
            ' The only piece of pipe data in this drawing is V2 data.
            s.Run("OPSET ObjectProperties2_LTG " & s.Add("LINE 0,0 1000,0 PIPE") & " POE_DN=100")
            Assert.Contains("No objects of type 'TORTERIO.TalriVan' found. Function cancelled.", s.Run(Update))
        End Using
    End Sub

    <Fact>
    Public Sub LabelWithV2DataStaysAsItIs()
        Using s As New Session
            ' The label already carries an entry under the V2 label application, whose 1005 value
            ' "AB" is not a line handle.
            Dim label As String = LabelWithEntry(s, OPModules.getOPModuleItem(GetType(ObjectProperties2_LTG)).LabelAppName, New TypedValue(1005, "AB"))(1)
            Dim before As String() = LabelData(s, label)
            s.Run(Update)
            ' The update leaves the label's XData exactly as it was, so an existing V2 label entry
            ' is never replaced.
            Assert.Equal(before, LabelData(s, label))
            Assert.Equal("AB", before.Last.Split(" "c)(1))
        End Using
    End Sub

End Class
