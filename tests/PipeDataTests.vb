Imports TORTERIO.TalriVan

''' <summary>Pipe data on a line, label settings and the offered functions, through the example host.</summary>
Public Class PipeDataTests

    ''' <summary>
    ''' Fluid W, unit 10, section A and number 001 give line id W-10-A-001.
    ''' </summary>
    <Fact>
    Public Sub V2DataIsStoredOnTheLineAsXData()
        Using s As New Session
            Dim h As String = s.Add("LINE 0,0 1000,0 PIPE")
            s.Run("OPSET ObjectProperties2_LTG " & h & " POE_DN=100;POE_FLUID=W;POE_UNIT=10;POE_SECTION=A;POE_NO=001;POE_PIPE_CLASS=A1;POE_Div2_Density=998.2;POE_FROM=P-101")
            Dim listed As String = s.Run("LIST")
            ' Normalising line breaks lets the trailing vbLf require the application name to end
            ' its line, so a longer name such as the label application "....OPLabel" would not
            ' match.
            Assert.Contains("XDATA TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG" & vbLf, listed.Replace(vbCrLf, vbLf))
            ' Each stored value is listed as a 1000 string entry in the form name=value.
            Assert.Contains("1000 POE_Div2_Density=998.2", listed)
            Dim data = s.Data(Of ObjectProperties2_LTG)(h)
            Assert.Equal("W-10-A-001", data.POE_LINE_ID)
            Assert.Equal(998.2, data.POE_Div2_Density)
            Assert.Equal("P-101", data.POE_FROM)
        End Using
    End Sub

    <Fact>
    Public Sub V1DataIsStoredUnderItsOwnApplication()
        Using s As New Session
            Dim h As String = s.Add("LINE 0,0 1000,0")
            ' The V1 module sets no pipe class here. Number 7 stays unpadded, giving S-20-B-7.
            s.Run("OPSET ObjectProperties_LTG " & h & " POE_DN=2"";POE_FLUID=S;POE_UNIT=20;POE_SECTION=B;POE_NO=7;POE_TO=T-1")
            Assert.Contains("XDATA TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties_LTG" & vbLf, s.Run("LIST").Replace(vbCrLf, vbLf))
            Assert.Equal("S-20-B-7", s.Data(Of ObjectProperties_LTG)(h).POE_LINE_ID)
            ' Reading the V2 module's data from an object that only has V1 data gives Nothing.
            Assert.Null(s.Data(Of ObjectProperties2_LTG)(h))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyNumberStoresNoValueAndTextIsRefused()
        Using s As New Session
            Dim h As String = s.Add("LINE 0,0 1000,0")
            s.Run("OPSET ObjectProperties2_LTG " & h & " POE_FLUID=W;POE_Div2_Density=998.2")
            ' One value that is not a number refuses the whole OPSET: the fluid keeps W although X
            ' was given.
            Assert.Contains("nothing stored", s.Run("OPSET ObjectProperties2_LTG " & h & " POE_FLUID=X;POE_Div2_Density=heavy"))
            Assert.Equal("W", s.Data(Of ObjectProperties2_LTG)(h).POE_FLUID)
            Assert.Equal(998.2, s.Data(Of ObjectProperties2_LTG)(h).POE_Div2_Density)
            ' An empty value clears the number to no value rather than zero.
            s.Run("OPSET ObjectProperties2_LTG " & h & " POE_Div2_Density=")
            Assert.False(s.Data(Of ObjectProperties2_LTG)(h).POE_Div2_Density.HasValue)
        End Using
    End Sub

    <Fact>
    Public Sub LabelSettingsAreSavedAndUsedForTheLabel()
        Using s As New Session
            Dim h As String = s.Add("LINE 0,0 1000,0 PIPE")
            ' "-" in place of a handle sets the module's label settings instead of object data.
            s.Run("OPSET ObjectProperties2_LTG - OPModule_LabelBlockName=POE_40_LINE_LABEL_1_LEFT;OPModule_LabelBlockLayer=LABELS;OPModule_LabelBlockScale=2;OPModule_LabelBlockRot90=90")
            ' Reload drops what is held in memory and reads the user settings again, as a new start does.
            Settings().Reload()
            Assert.Equal("LABELS", New ObjectProperties2_LTG().OPModule_LabelBlockLayer)
            Dim label As String = s.Add("OPLABEL ObjectProperties2_LTG " & h & " 500,50")
            Dim block As BlockReference = s.Obj(label)
            Assert.Equal("POE_40_LINE_LABEL_1_LEFT", block.Name)
            Assert.Equal("LABELS", block.Layer)
            Assert.Equal(2.0, block.Scale)
            ' A Rot90 setting of 90 becomes π/2 radians, compared to 6 decimals.
            Assert.Equal(Math.PI / 2, block.Rotation, 6)
            ' The label's first XData entry is the module's label application name, made from the
            ' data application name plus "....OPLabel".
            Assert.Equal("TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel", block.XData.First.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ZeroScaleIsRefusedWithAMessage()
        Using s As New Session, answers As New DialogAnswers(DialogAnswers.Button("OK"))
            ' Setting 3 first gives a valid value that the refused 0 must leave in place.
            s.Run("OPSET ObjectProperties2_LTG - OPModule_LabelBlockScale=3")
            s.Run("OPSET ObjectProperties2_LTG - OPModule_LabelBlockScale=0")
            ' Single proves that exactly one dialog, the refusal message, was answered.
            Assert.Contains("Block-Scale has to be > 0.0", answers.Seen.Single)
            Assert.Equal(3.0, New ObjectProperties2_LTG().OPModule_LabelBlockScale)
        End Using
    End Sub

    <Fact>
    Public Sub BothModulesOfferTheirFunctionsWithIcons()
        Using s As New Session
            ' OPRUN without a function name lists the module's functions one per line;
            ' RemoveEmptyEntries drops the empty piece after the last line break.
            Dim v2 As String() = s.Run("OPRUN ObjectProperties2_LTG").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim v1 As String() = s.Run("OPRUN ObjectProperties_LTG").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(9, v2.Length)
            Assert.Equal(6, v1.Length)
            Assert.Contains("Update Objects from V1 to V2 - Function to update line objects from V1 to V2. (icon 64x64)", v2.Select(Function(l) l.Trim))
            Assert.Contains("ObjectBreak - Function to run command _BREAK for lines/polylines containing Pipe-Data. (icon 24x24)", v1.Select(Function(l) l.Trim))
        End Using
    End Sub

End Class
