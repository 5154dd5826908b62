Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports OfficeOpenXml

''' <summary>
''' Marked Serializable, so every field is part of the serialized form: pSep, LayerName and the
''' hidden backing fields of the auto-implemented POE_ properties. The pipe values themselves are
''' the stored POE_ properties; POE_LINE_ID, SortKey and SortKeyWithSize are computed from them on
''' every read.
''' </summary>
<Serializable> _
Public Class ObjectProperties_LTG
    Inherits ObjectPropertiesBase

    'Tabellarische Arbeitsblätter <-> XlS
    Private Const cXLSHeaderRow As Integer = 10
    ''' <summary>
    ''' First data row of the line-list sheet. The import starts reading here. The export reaches
    ''' the same row because it starts from cXLSHeaderRow + 2 and adds one before its first write
    ''' (10 + 2 + 1 = 13), so changing one constant without the other makes export and import
    ''' disagree.
    ''' </summary>
    Private Const cXLSStartRow As Integer = 13
    ''' <summary>
    ''' Separator used in POE_LINE_ID, in SortKey and in the size and counter parts of the keys
    ''' built by SortKeyWithSize and getGeomObjectsSorted. Changing it changes the line IDs written
    ''' to workbooks and block attributes, and the IDs compared against existing POE_LINE_ID
    ''' attributes when selecting by properties.
    ''' </summary>
    Private pSep As String = "-"

    Public Overrides ReadOnly Property OPModule_Name As String
        Get
            ' The module name, display name, group name and ID overrides return fixed strings;
            ' OPModule_Description is assembled from the group and module names, and
            ' OPModule_DisplayName also appears in this class's own error messages.
            Return "TORTERIO_ObjectProperties_DALVOVO_PIPE"
        End Get
    End Property
    Public Overrides ReadOnly Property OPModule_DisplayName As String
        Get
            Return "OP DALVOVO PIPE"
        End Get
    End Property
    Public Overrides ReadOnly Property OPModule_GroupName As String
        'Gruppenname, alle Programmgruppen mit gleichem Namen werden ins selbe 'Menue' gepackt
        Get
            Return "OP DALVOVO"
        End Get
    End Property
    Public Overrides ReadOnly Property OPModule_Description As String
        Get
            Return "Module " & OPModule_GroupName & ":" & OPModule_Name & " gives the option to save pipeline values to CAD geometry objects."
        End Get
    End Property
    Public Overrides ReadOnly Property OPModule_ID As String
        Get
            Return "5802"
        End Get
    End Property

    'Properties Propertygrid etc ***********************************************************************
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("LINE_ID", 1, 11), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2)>
    Public ReadOnly Property POE_LINE_ID() As String
        Get
            ' Computed, not stored: the four parts are joined with pSep without trimming. Fluid W,
            ' Unit 10, Section A and No. 001 give W-10-A-001, and all-blank values give ---. The
            ' material-list export groups its workbooks by this value, and
            ' selectObjectsFromLtgProperties compares it with the POE_LINE_ID attribute of blocks.
            Return POE_FLUID & pSep & POE_UNIT & pSep & POE_SECTION & pSep & POE_NO
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    Private ReadOnly Property SortKey() As String
        Get
            ' Same four parts as POE_LINE_ID but each one trimmed, so " W" and "W" fall into the
            ' same line-list row. The line-list export starts a new sheet row whenever this key
            ' changes between neighbours in the sorted list.
            Dim res As String = POE_FLUID.Trim()
            res &= pSep & POE_UNIT.Trim()
            res &= pSep & POE_SECTION.Trim()
            res &= pSep & POE_NO.Trim()

            Return res
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    Private ReadOnly Property SortKeyWithSize() As String
        Get
            Dim baseResult As String = SortKey
            ' Subtracting the size value from 10000 reverses the order under a plain string sort.
            ' With the fixed 00000.000 format a size of 100 gives 09900.000 and a size of 50 gives
            ' 09950.000, so within one SortKey the larger size comes first. An x in the size, in
            ' either case, is turned into 0 before getDNSort reads it.
            Dim sortedSize As Double = 10000 - getDNSort(Replace(POE_DN.ToUpper(), "X", "0"))
            baseResult &= pSep & Format(sortedSize, "00000.000")

            Return baseResult
        End Get
    End Property
    ''' <summary>
    ''' Size text as typed. It may hold one size or two joined by x, X or a slash, which getDN1 and
    ''' getDN2 split. The line-list import overwrites it from the SIZE column, and the export writes
    ''' it unchanged into that column.
    ''' </summary>
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("DN", 2, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_DN() As String
    ''' <summary>
    ''' The stored pipe values share one pattern of grid attributes, editor and type converter.
    ''' Their property names also serve as block attribute tags in transferLineATTtoBlockAtt, which
    ''' matches each tag to a property name in upper case.
    ''' </summary>
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Fluid Code", 3, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_FLUID() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Unit", 4, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_UNIT() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Section", 5, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_SECTION() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Seq. No.", 6, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_NO() As String
    ''' <summary>
    ''' Part of the grouping key in both MTO tables and of the match key in
    ''' selectObjectsFromLtgProperties. The import overwrites it from the PIPECLASS column.
    ''' </summary>
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Pipe Class", 7, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_PIPE_CLASS() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Insul. Type", 8, 12), System.ComponentModel.Description("Insulation type"), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_INSUL_TYPE() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("Insul. Thickn.", 9, 12), System.ComponentModel.Description("Insulation thickness"), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_INSUL_THK() As String
    ''' <summary>
    ''' Never read from the workbook by the import. The export appends it to the PID column, with /
    ''' between distinct values.
    ''' </summary>
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("PID No.", 10, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_PID() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("from", 11, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_FROM() As String
    <System.ComponentModel.Browsable(True), TORTERIOPropGridTools.TORTERIOSortedDisplayNameAttribute("to", 12, 12), TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("PIPE Properties", 1, 2), System.ComponentModel.EditorAttribute(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))>
    Public Property POE_TO() As String

    ''' <summary>
    ''' Filled only by getGeomFromDrawing, from the layer of the entity. It is not a pipe value and
    ''' resetToDefaults leaves it alone. The exports copy it into the OBJ_LAYER column and into
    ''' sheet column 47.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Private Property LayerName() As String = ""

    ''' <summary>
    ''' Accepts every combination of values, including all-blank ones, so nothing in this class is
    ''' ever rejected as invalid data.
    ''' </summary>
    Public Overrides Function isDataValid() As Boolean
        '---------------------------------------------------------------------------------
        ' Description  :         This function test if the OP-Data Properties contained 
        '                        in the current Object-Data are valid.
        '---------------------------------------------------------------------------------
        ' Input Variables:      
        ' None
        '---------------------------------------------------------------------------------
        ' Returns      : True -Item data is valid
        '                False -Item data is NOT valid
        '---------------------------------------------------------------------------------
        Return True
    End Function
    ''' <summary>
    ''' Clears the eleven stored values to empty strings. LayerName is untouched, and POE_LINE_ID
    ''' then reads as --- because it only joins the separators.
    ''' </summary>
    Public Overrides Function resetToDefaults() As Boolean
        '---------------------------------------------------------------------------------
        ' Description  :         This function resets al OP- Properties to their default
        '                        Values.
        '---------------------------------------------------------------------------------
        ' Input Variables:      
        ' None
        '---------------------------------------------------------------------------------
        ' Returns      : True -Item reset to defaults was successfull
        '                False -Item reset to defaults finished with errors
        '---------------------------------------------------------------------------------
        POE_DN = ""
        POE_FLUID = ""
        POE_UNIT = ""
        POE_SECTION = ""
        POE_NO = ""
        POE_PIPE_CLASS = ""
        POE_INSUL_TYPE = ""
        POE_INSUL_THK = ""
        POE_PID = ""
        POE_FROM = ""
        POE_TO = ""
        Return True
    End Function

    'Label-Block beschreibung
    Public Overrides ReadOnly Property OPModule_LabelBlockNames As System.Collections.Generic.List(Of String)
        Get
            ' A new list is built on every read, so a caller that changes the returned list does
            ' not affect later reads.
            Return New List(Of String) From {
                "POE_40_LINE_LABEL_1_LEFT",
                "POE_40_LINE_LABEL_1_RIGHT",
                "POE_40_LINE_LABEL_1_SHORT",
                "POE_40_LINE_LABEL_2_CENTER",
                "POE_40_LINE_LABEL_1_TRIM"
            }
        End Get
    End Property
    ''' <summary>
    ''' Always reports oneRegularRotated. Assignments are accepted and silently dropped, so the
    ''' rotation option can't be changed through this property.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockRotationOption As BlockRotationOption
        Get
            Return BlockRotationOption.oneRegularRotated
        End Get
        Set(value As BlockRotationOption)
            'do nothing, only read...
        End Set
    End Property
    ''' <summary>
    ''' The label block name, layer, scale and rotation live in the application settings and are
    ''' saved on every assignment. They therefore persist between sessions and are shared by every
    ''' instance of this class rather than held per object.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockName As String
        Get
            Return My.Settings.OP_LabelBlockName
        End Get
        Set(value As String)
            My.Settings.OP_LabelBlockName = value
            My.Settings.Save()
        End Set
    End Property
    Public Overrides Property OPModule_LabelBlockLayer As String
        Get
            Return My.Settings.OP_LabelBlockLayer
        End Get
        Set(value As String)
            My.Settings.OP_LabelBlockLayer = value
            My.Settings.Save()
        End Set
    End Property
    Public Overrides Property OPModule_LabelBlockScale As Double
        Get
            Return My.Settings.OP_LabelScale
        End Get
        Set(value As Double)
            ' Zero or negative scales are rejected with a message box and the stored scale stays
            ' as it was; for example, assigning -1 leaves a previous 1.5 in place.
            If value > 0 Then
                My.Settings.OP_LabelScale = value
                My.Settings.Save()
            Else
                MsgBox("Block-Scale has to be > 0.0")
            End If
        End Set
    End Property
    Public Overrides Property OPModule_LabelBlockRot90 As Double
        Get
            Return My.Settings.OP_LabelRotation
        End Get
        Set(value As Double)
            My.Settings.OP_LabelRotation = value
            My.Settings.Save()
        End Set
    End Property

    'User-DefinedFunctions 
    Public Overrides ReadOnly Property OPUserDefFunctions As Dictionary(Of String, OPModules.OPFlexModuleItem)
        '--------------------------------------------------------------------------------
        ' Description: Add your desired Item-Specifig functions with
        '    call to addOPUserDefFunction (name, description, Icon and optional colorBackGr)
        '--------------------------------------------------------------------------------
        Get
            ' Each entry binds a name, a description, a 24×24 icon resource and a method of this
            ' instance. The bound methods take no arguments and get everything they need from the
            ' current drawing and from user prompts.
            If MyBase.OPUserDefFunctions Is Nothing Then
                addOPUserDefFunction("MaterialListXLS_DwgToXlsx", "Function creating a Material-List as XLSX", My.Resources.MaterialListXLS_DwgToXlsx_24x24, AddressOf Me.MaterialListXLS_DwgToXlsx, False)
                addOPUserDefFunction("LineListXLS_DwgToXlsx", "Function that exportes LineList-data to XLSX", My.Resources.LineListXLS_DwgToXlsx_24x24, AddressOf Me.LineListXLS_DwgToXlsx, False)
                addOPUserDefFunction("LineListXLS_XlsxToDwg", "Function that importes LineList-data from XLSX", My.Resources.LineListXLS_XlsxToDwg_24x24, AddressOf Me.LineListXLS_XlsxToDwg, True)
                addOPUserDefFunction("ObjectBreak", "Function to run command _BREAK for lines/polylines containing Pipe-Data.", My.Resources.OP_BreakObject_24x24, AddressOf Me.breakCurveObject, True)
                addOPUserDefFunction("LineAtt_to_BlockAtt", "Function to transfer Line-OP-Data to Block-Attributes.", My.Resources.OP_LineAtt_to_BlockAtt_24x24, AddressOf Me.transferLineATTtoBlockAtt, False)
                addOPUserDefFunction("SelectObjects_from_SelectedLtgProperties", "Function to select Lines and Block-Insertions with Properties (POE_DN/POE_LINE_ID/POE_PIPE_CLASS) equal to the currently selected Objects.", My.Resources.OP_SelectByLineProperties_24x24, AddressOf Me.selectObjectsFromLtgProperties, True)
            End If
            Return MyBase.OPUserDefFunctions
        End Get
    End Property

    Public Sub MaterialListXLS_DwgToXlsx()
        ' Material-list export. myOK carries success from step to step; once it is false, every
        ' later step is skipped and only the final command-prompt reset still runs. The steps in
        ' order are: dialog header details, template workbook, output folder, pipe table, MTO
        ' block table, placeholder rows, flange/gasket/bolt rows, merging of equal rows, then one
        ' workbook per line ID.
        Dim myOK As Boolean = True
        Dim XlsxTempl As String

        'MtoDetails
        Dim MtoHeaderDetails As F_MTO_to_XLSX.MtoDetails = Nothing

        'Holen Dlg-Daten
        If myOK Then
            Dim fMtoXlsHeaderDetails As New F_MTO_to_XLSX
            If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(fMtoXlsHeaderDetails) = System.Windows.Forms.DialogResult.OK Then
                'Input-XLS
                MtoHeaderDetails = fMtoXlsHeaderDetails.CurrentDetails
            Else

            End If
            ' Cancelling the dialog leaves MtoHeaderDetails as Nothing, which stops the export at
            ' this point.
            myOK = (MtoHeaderDetails IsNot Nothing)
        End If

        'Template
        XlsxTempl = ""
        If myOK Then
            XlsxTempl = getXlsxFileName("", "Select XLSX-TemplateFile to create MTO-DataXLSX to:")
            ' The template must be a non-blank path to an existing file. The dialog already
            ' requires an existing file, so a cancelled dialog, which returns an empty string, is
            ' the usual way to fail here.
            myOK = XlsxTempl.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(XlsxTempl)
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("TemplateFile not valid '" & XlsxTempl & "', function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
        End If

        'DestFolder -> directory of curent DWG
        Dim DestDir As String = ""
        If myOK Then
            ' Output files are written next to the current drawing. If the directory taken from
            ' the document name doesn't exist, the export stops.
            DestDir = My.Computer.FileSystem.GetFileInfo(AcadDocument_Current.Name).DirectoryName
            myOK = My.Computer.FileSystem.DirectoryExists(DestDir)
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination-Folder not valid '" & DestDir & "', function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
        End If

        'Get GeomData from Drawing
        Dim LtgDT As DataTable = Nothing
        If myOK Then
            ' One row per pipe object, holding its handle, layer, line ID, both split sizes with
            ' their sort values, and the remaining pipe values.
            Dim Ltgs As List(Of ObjectProperties_LTG) = getGeomFromDrawing()
            If Ltgs.Count > 0 Then
                LtgDT = createLtgTableStructure()
                For Each LineOp As ObjectProperties_LTG In Ltgs
                    addDataTableValues(LtgDT, LineOp)
                Next
            End If

            ' An empty drawing or an empty selection leaves LtgDT as Nothing, which ends the
            ' export with a message.
            myOK = LtgDT IsNot Nothing AndAlso LtgDT.Rows.Count > 0
            If Not myOK Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("No pipes/lines found or selected in current drawing, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
        End If

        'Get Mto-BlockData
        Dim MtoBlockDataTable As DataTable = Nothing
        If myOK Then
            ' MTO rows come only from block attributes. With no qualifying blocks, getMtoBlockData
            ' returns Nothing and the export stops here without a message of its own.
            MtoBlockDataTable = getMtoBlockData(AcadDocument_Current)
            myOK = MtoBlockDataTable IsNot Nothing AndAlso MtoBlockDataTable.Rows.Count > 0
        End If

        'fill addidional Rows for measuring & welding 'E9'
        If myOK Then
            'get list of all pipeLines
            Dim LineRows As DataView
            ' ToTable with distinct set to True yields one row per combination of line ID, pipe
            ' class and first size. For example, two pipes of line W-10-A-001, class C1, sized 100
            ' and 100x50 both have first size 100 and collapse to one row.
            LineRows = LtgDT.AsDataView.ToTable(True, {"POE_LINE_ID", "POE_PIPE_CLASS", "POE_DN1"}).AsDataView
            LineRows.Sort = "POE_LINE_ID asc,POE_PIPE_CLASS asc,POE_DN1 asc"

            'Für Einzelobjekte (einer Type mit GPC) eine MTO-CODE-Linie mit dem zugewiesenen PIPE-CLASS & DN1 -Wert hinzufügen
            For Each LineRow As DataRowView In LineRows
                'Pipe Rohrmeterlänge
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "P", "", LineRow("POE_DN1").ToString, "", 0, "")
                ' Each distinct combination gets seven placeholder rows with count 0, an empty tag
                ' and no second size: P, E9, SUP, T, F, G and B. The merge step below folds real
                ' F, G and B counts into the matching placeholders, and the row writer adds a
                ' check prefix to P, E9, SUP and T rows.
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "E9", "", LineRow("POE_DN1").ToString, "", 0, "")
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "SUP", "", LineRow("POE_DN1").ToString, "", 0, "")

                'Add T F G B detail-lines
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "T", "", LineRow("POE_DN1").ToString, "", 0, "")
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "F", "", LineRow("POE_DN1").ToString, "", 0, "")
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "G", "", LineRow("POE_DN1").ToString, "", 0, "")
                addMtoBlockData(MtoBlockDataTable, LineRow("POE_LINE_ID").ToString, LineRow("POE_PIPE_CLASS").ToString, "B", "", LineRow("POE_DN1").ToString, "", 0, "")
            Next
        End If

        'Add T F G B detail-lines for Gasket/Bolt
        If myOK Then
            ' The upper bound of a VB For loop is evaluated once, so the F, G and B rows appended
            ' inside this loop are not visited again. Placeholder rows have no count columns set
            ' and read as 0 in any case.
            For Row As Integer = 0 To MtoBlockDataTable.Rows.Count - 1
                Dim MtoRow As DataRow = MtoBlockDataTable.Rows(Row)
                ' Val on "0" followed by the text turns a blank or DBNull value into 0, so only
                ' blocks with a positive count add a row. For example, a block with
                ' POE_MTO_CNT_FLANGE 2 adds an F row with count 2 for its line, class and first
                ' size.
                If Val("0" & MtoRow("POE_MTO_CNT_FLANGE").ToString()) > 0 Then addMtoBlockData(MtoBlockDataTable, MtoRow("POE_LINE_ID").ToString, MtoRow("POE_PIPE_CLASS").ToString, "F", "", MtoRow("POE_DN1").ToString, "", CInt(Val("0" & MtoRow("POE_MTO_CNT_FLANGE").ToString())), "")
                If Val("0" & MtoRow("POE_MTO_CNT_GASKET").ToString()) > 0 Then addMtoBlockData(MtoBlockDataTable, MtoRow("POE_LINE_ID").ToString, MtoRow("POE_PIPE_CLASS").ToString, "G", "", MtoRow("POE_DN1").ToString, "", CInt(Val("0" & MtoRow("POE_MTO_CNT_GASKET").ToString())), "")
                If Val("0" & MtoRow("POE_MTO_CNT_BOLT").ToString()) > 0 Then addMtoBlockData(MtoBlockDataTable, MtoRow("POE_LINE_ID").ToString, MtoRow("POE_PIPE_CLASS").ToString, "B", "", MtoRow("POE_DN1").ToString, "", CInt(Val("0" & MtoRow("POE_MTO_CNT_BOLT").ToString())), "")
            Next
        End If

        'Remove doubles --> SUMUP
        If myOK Then
            ' Sorting brings the rows that the merge compares next to each other. The walk runs
            ' from the end towards the start, so deleting the current row never shifts a row that
            ' is still to be visited.
            Dim MtoBlockDV As DataView
            MtoBlockDV = MtoBlockDataTable.AsDataView
            MtoBlockDV.Sort = "POE_LINE_ID asc,POE_PIPE_CLASS asc," &
                                    "POE_DN1SORT desc,POE_MTO_SC asc,POE_TAG_NUMBER asc," &
                                    "POE_DN2SORT desc"

            'Objekte innerhalb loopen und Summenzählung (durch linear vergleichen der Sort-Strings) hochrechnen
            For Row As Integer = MtoBlockDV.Count - 1 To 1 Step -1
                Dim RowPrev As DataRowView = MtoBlockDV(Row - 1)
                Dim RowCurr As DataRowView = MtoBlockDV(Row)

                ' Two neighbours merge only when all eight fields match as text: line ID, pipe
                ' class, type, tag, function, number and both sizes. DBNull and empty both read as
                ' "", so a placeholder F row with count 0 and a block-derived F row with count 2
                ' for the same line, class and size merge into one row with count 2.
                If RowPrev("POE_LINE_ID").ToString = RowCurr("POE_LINE_ID").ToString Then
                    If RowPrev("POE_PIPE_CLASS").ToString = RowCurr("POE_PIPE_CLASS").ToString Then
                        If RowPrev("POE_MTO_SC").ToString = RowCurr("POE_MTO_SC").ToString Then
                            If RowPrev("POE_TAG_NUMBER").ToString = RowCurr("POE_TAG_NUMBER").ToString Then
                                If RowPrev("POE_FUNCTION").ToString = RowCurr("POE_FUNCTION").ToString Then
                                    If RowPrev("POE_NUMBER").ToString = RowCurr("POE_NUMBER").ToString Then
                                        If RowPrev("POE_DN1").ToString = RowCurr("POE_DN1").ToString Then
                                            If RowPrev("POE_DN2").ToString = RowCurr("POE_DN2").ToString Then
                                                'Add Count to PrevRow and delete RowCurr
                                                RowPrev("SUMCOUNT") = CInt(Val("0" & RowPrev("SUMCOUNT").ToString()) + Val("0" & RowCurr("SUMCOUNT").ToString()))
                                                ' The summed count is already stored in the earlier
                                                ' row. The remark is appended only if it isn't
                                                ' already one of the ;-separated entries: remarks A
                                                ' and B give A;B, while A and A stay A. Empty
                                                ' remarks never add anything.
                                                If Not (";" & RowPrev("POE_REMARK").ToString() & ";").Contains(";" & RowCurr("POE_REMARK").ToString().Trim() & ";") Then
                                                    RowPrev("POE_REMARK") = RowPrev("POE_REMARK").ToString() & ";" & RowCurr("POE_REMARK").ToString().Trim()
                                                End If
                                                'rowCurr löschen
                                                RowCurr.Delete()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        End If

        'Einen XLS pro LineID erzeugen
        If myOK Then
            ' Passed by reference to createMtoXlsxFile, so one Yes to the overwrite question
            ' applies to every later file of this run. A No leads to a Nothing package, which
            ' stops the export at that file.
            Dim blnOverwriteFiles As Boolean = False

            ' One pass per distinct line ID, in ascending order; each pass writes one workbook.
            Dim DTView As DataView = New DataView(LtgDT.AsDataView.ToTable(True, {"POE_LINE_ID"}), "", "POE_LINE_ID", DataViewRowState.CurrentRows)
            For Each LineDataRow As DataRowView In DTView

                'Create Excel-File
                Dim LineLTGView As New DataView(LtgDT)
                ' Single quotes are doubled so the ID can sit inside the quoted RowFilter literal;
                ' for example O'1 becomes O''1.
                LineLTGView.RowFilter = "POE_LINE_ID = '" & LineDataRow("POE_LINE_ID").ToString().Replace("'", "''") & "'"
                ' The header is filled from the first row of this view. That row belongs to the
                ' first pipe class in ascending order and, within it, to the largest first size.
                LineLTGView.Sort = "POE_PIPE_CLASS asc, POE_DN1SORT DESC,POE_DN2SORT DESC"

                'Create XLSX-File
                Dim XlsxPackage As ExcelPackage = createMtoXlsxFile(XlsxTempl, DestDir, MtoHeaderDetails, LineLTGView(0), blnOverwriteFiles)
                If XlsxPackage IsNot Nothing Then
                    'Fill mto-Data into ExcleFile Header
                    Dim XlsxWorkSheet As ExcelWorksheet

                    'XLSX Füllen MTO-Headerdaten
                    XlsxWorkSheet = XlsxPackage.Workbook.Worksheets(1)
                    ' A failure here still lets the data rows be written and the file be saved.
                    ' myOK is then false, which ends the loop after this file.
                    If Not fillMtoXlsxHeader(XlsxWorkSheet, LineLTGView(0), MtoHeaderDetails, 30, 30) Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error filling XLSX-Header, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
                        myOK = False
                    End If

                    '-----
                    'XLSX Füllen MTO-Zeilen-Daten pro Zeile
                    Dim LineMtoView As New DataView(MtoBlockDataTable.AsDataView.ToTable)
                    LineMtoView.RowFilter = "POE_LINE_ID = '" & LineDataRow("POE_LINE_ID").ToString().Replace("'", "''") & "'"
                    LineMtoView.Sort = "POE_PIPE_CLASS asc,POE_DN1SORT desc,POE_MTO_SC asc,POE_TAG_NUMBER asc,POE_DN2SORT desc"
                    ' Data rows start at sheet row 16 and continue one per MTO row. Nothing checks
                    ' how many rows the template provides.
                    Dim RowNext As Integer = 16

                    For Each MtoRowView As DataRowView In LineMtoView
                        XlsxWorkSheet = XlsxPackage.Workbook.Worksheets(1)
                        fillMtoXlsxDataRow(XlsxWorkSheet, MtoRowView, RowNext, 30)
                        ' This is set after fillMtoXlsxDataRow, which restores the height it
                        ' found, so every written row ends up 22.6 points high.
                        XlsxPackage.Workbook.Worksheets(1).Row(RowNext).Height = 22.6
                        RowNext += 1
                    Next
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination XLSX-File not valid, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
                    ' A missing package ends the whole export, not just this line ID. Workbooks
                    ' already saved for earlier IDs remain on disk.
                    Exit For
                End If

                'Datei Speichern und wieder schließen
                If XlsxPackage IsNot Nothing Then
                    Try
                        ' The package is saved to the copied file and disposed straight after,
                        ' before the next line ID opens its own package.
                        XlsxPackage.Save()
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.WriteMessage(vbCrLf & "XLSX written: " & XlsxPackage.File.Name)
                        XlsxPackage.Dispose()
                        XlsxPackage = Nothing
                    Catch ex As Exception
                        ' A failed save disposes the package and ends the loop. Workbooks already
                        ' saved for earlier line IDs stay on disk.
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving XLSX-File for line '" & LineDataRow("POE_LINE_ID").ToString & "' , function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
                        XlsxPackage.Dispose()
                        Exit For
                    End Try
                End If

                ' Set false by a header failure, so processing stops once this file has been
                ' saved.
                If Not myOK Then Exit For
            Next
        End If

        'Kill TORTERIO-msg und setzen des Prompts im ACAD
        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
    End Sub


    ''' <summary>
    ''' Schema shared by block-derived rows and placeholder rows. The sort columns are Double so
    ''' DataView sorts them numerically. The count columns are Integer and stay DBNull when a block
    ''' lacks the attribute or a row is a placeholder.
    ''' </summary>
    Private Function createMtoBlockTableStructure() As DataTable
        Dim retStruct As New DataTable

        retStruct.Columns.Add(New DataColumn("BL_HANDLE", GetType(String)))
        retStruct.Columns.Add(New DataColumn("BL_NAME", GetType(String)))
        retStruct.Columns.Add(New DataColumn("BL_LAYER", GetType(String)))

        'Neue Werte aus Block-Attributen
        retStruct.Columns.Add(New DataColumn("POE_LINE_ID", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_PIPE_CLASS", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_MTO_SC", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_TAG_NUMBER", GetType(String)))

        retStruct.Columns.Add(New DataColumn("POE_DN1", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_DN2", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_DN1SORT", GetType(Double)))
        retStruct.Columns.Add(New DataColumn("POE_DN2SORT", GetType(Double)))
        retStruct.Columns.Add(New DataColumn("POE_REMARK", GetType(String)))
        retStruct.Columns.Add(New DataColumn("SUMCOUNT", GetType(Integer)))

        retStruct.Columns.Add(New DataColumn("POE_MTO_CNT_FLANGE", GetType(Integer)))
        retStruct.Columns.Add(New DataColumn("POE_MTO_CNT_GASKET", GetType(Integer)))
        retStruct.Columns.Add(New DataColumn("POE_MTO_CNT_BOLT", GetType(Integer)))

        retStruct.Columns.Add(New DataColumn("POE_FUNCTION", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_NUMBER", GetType(String)))

        Return retStruct
    End Function
    ''' <summary>
    ''' Reads every block insertion that the selection helper returns, keeps those whose attributes
    ''' describe an MTO item, and returns them as rows with SUMCOUNT 1. It returns Nothing on error
    ''' or when no block qualifies, so callers only need to test for Nothing and for the row count.
    ''' </summary>
    Private Function getMtoBlockData(ByRef AcadDoc As Document) As DataTable
        ' Description: Create MTO-Block data
        ' Input: AcadDoc
        ' Output: Table of MTO-blocks with data matching below rules/fixed values

        'Initialize
        Dim TableStruct As DataTable = Nothing

        'Rules/Fixed Entries
        If AcadDoc IsNot Nothing Then
            Dim tr As Transaction = Nothing
            Try
                'Select Entities
                Dim selSet As SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*", True, False, "")
                If selSet IsNot Nothing And selSet.Count > 0 Then
                    'Create TableStruct
                    TableStruct = createMtoBlockTableStructure()

                    'Start Transaction
                    tr = AcadDoc.TransactionManager.StartTransaction

                    For Each ObjID As ObjectId In selSet.GetObjectIds
                        If ObjID.IsValid AndAlso Not ObjID.IsErased Then

                            'BL_HANDLE
                            Dim blRef As BlockReference = TryCast(tr.GetObject(ObjID, OpenMode.ForRead), BlockReference)
                            ' Insertions without attributes are skipped before a row is even
                            ' created.
                            If blRef IsNot Nothing AndAlso blRef.AttributeCollection IsNot Nothing AndAlso blRef.AttributeCollection.Count > 0 Then

                                'Testen WE Muss mehr sein als nur die NEUEN Attribute
                                Dim countPOEAttributes As Integer = 0

                                Dim MtoDataRow As DataRow = TableStruct.NewRow
                                ' The handle is stored as hexadecimal text, the same form the
                                ' line-list export writes to column 46.
                                MtoDataRow("BL_HANDLE") = Hex(blRef.Handle.Value)
                                MtoDataRow("BL_LAYER") = blRef.Layer
                                'MtoDatarow("BL_NAME") wird ausgelesen

                                MtoDataRow("POE_DN1SORT") = 0
                                ' Both sort values start at 0, so rows without a POE_DN attribute
                                ' still sort and compare numerically.
                                MtoDataRow("POE_DN2SORT") = 0

                                For Each AttId As ObjectId In blRef.AttributeCollection
                                    If AttId.IsValid AndAlso Not AttId.IsErased Then
                                        Dim AttRef As AttributeReference
                                        Dim AttTag As String
                                        AttRef = TryCast(tr.GetObject(AttId, OpenMode.ForRead), AttributeReference)

                                        If AttRef IsNot Nothing Then
                                            ' Blank attribute values are skipped entirely, so a
                                            ' blank tag neither fills a column nor counts towards
                                            ' the required three.
                                            If AttRef.TextString.Trim.Length > 0 Then
                                                '-----------------------------
                                                AttTag = AttRef.Tag.ToUpper()
                                                Select Case AttTag
                                                    Case "POE_LINE_ID"
                                                        MtoDataRow("POE_LINE_ID") = AttRef.TextString
                                                        countPOEAttributes += 1

                                                        '-----------------------------
                                                    Case "POE_PIPE_CLASS"
                                                        MtoDataRow("POE_PIPE_CLASS") = AttRef.TextString
                                                        countPOEAttributes += 1

                                                        '-----------------------------
                                                    Case "POE_MTO_SC"
                                                        MtoDataRow("POE_MTO_SC") = AttRef.TextString
                                                        countPOEAttributes += 1

                                                        '-----------------------------
                                                    Case "POE_TAG_NUMBER"
                                                        MtoDataRow("POE_TAG_NUMBER") = AttRef.TextString

                                                        '-----------------------------
                                                    Case "POE_DN"
                                                        ' One size attribute feeds four columns. For
                                                        ' example, 100x50 gives POE_DN1 100, POE_DN2 50 and
                                                        ' sort values 100 and 50, while a single size leaves
                                                        ' POE_DN2 empty with sort value 0.
                                                        MtoDataRow("POE_DN1") = getDN1(AttRef.TextString)
                                                        MtoDataRow("POE_DN1SORT") = getDNSort(getDN1(AttRef.TextString))
                                                        MtoDataRow("POE_DN2") = getDN2(AttRef.TextString)
                                                        MtoDataRow("POE_DN2SORT") = getDNSort(getDN2(AttRef.TextString))

                                                        '-----------------------------
                                                    Case "POE_REMARK"
                                                        MtoDataRow("POE_REMARK") = AttRef.TextString

                                                        '-----------------------------
                                                    Case "POE_MTO_CNT_FLANGE"
                                                        ' Counts are read with Val after a 0 prefix, so
                                                        ' blank or non-numeric text gives 0 and 3 gives 3.
                                                        MtoDataRow("POE_MTO_CNT_FLANGE") = CInt(Val("0" & AttRef.TextString.Trim))
                                                    Case "POE_MTO_CNT_GASKET"
                                                        MtoDataRow("POE_MTO_CNT_GASKET") = CInt(Val("0" & AttRef.TextString.Trim))
                                                    Case "POE_MTO_CNT_BOLT"
                                                        MtoDataRow("POE_MTO_CNT_BOLT") = CInt(Val("0" & AttRef.TextString.Trim))

                                                    Case "POE_FUNCTION"
                                                        MtoDataRow("POE_FUNCTION") = AttRef.TextString.Trim
                                                    Case "POE_NUMBER"
                                                        MtoDataRow("POE_NUMBER") = AttRef.TextString.Trim

                                                        '-----------------------------
                                                    Case "POE_BLNAME"
                                                        ' POE_BLNAME fills BL_NAME, which becomes the tag of
                                                        ' type X rows further down.
                                                        MtoDataRow("BL_NAME") = AttRef.TextString.Trim

                                                End Select

                                            End If
                                        End If

                                    End If
                                Next
                                ' Only the POE_LINE_ID, POE_PIPE_CLASS and POE_MTO_SC cases raise
                                ' the counter, and blank values were skipped earlier, so a block
                                ' qualifies once three of those hits occur. All other blocks are
                                ' discarded.
                                If countPOEAttributes >= 3 Then
                                    ' For type X, in either case, the tag number moves into the
                                    ' remark and the POE_BLNAME value becomes the tag. A block
                                    ' without POE_BLNAME then ends up with an empty tag.
                                    If MtoDataRow("POE_MTO_SC").ToString.ToUpper = "X" Then
                                        MtoDataRow("POE_REMARK") = MtoDataRow("POE_TAG_NUMBER")
                                        MtoDataRow("POE_TAG_NUMBER") = MtoDataRow("BL_NAME")
                                    End If

                                    'DN1>DN2
                                    If Val(MtoDataRow("POE_DN1SORT")) < Val(MtoDataRow("POE_DN2SORT")) Then
                                        Dim SwapDN1 As String = MtoDataRow("POE_DN1").ToString
                                        Dim SwapDN2 As String = MtoDataRow("POE_DN2").ToString

                                        MtoDataRow("POE_DN1") = SwapDN2
                                        MtoDataRow("POE_DN1SORT") = getDNSort(SwapDN2)
                                        MtoDataRow("POE_DN2") = SwapDN1
                                        MtoDataRow("POE_DN2SORT") = getDNSort(SwapDN1)
                                    End If

                                    ' Each qualifying block counts once; the merge step in the
                                    ' export adds these ones up.
                                    MtoDataRow("SUMCOUNT") = 1
                                    TableStruct.Rows.Add(MtoDataRow)
                                Else
                                    'Verwerfen der Zeile
                                    MtoDataRow = Nothing

                                End If

                            End If


                        End If
                    Next
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error reading MTO-Blocks, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.getMtoBlockData", ex)
                ' Any error discards the partial table, so the caller sees Nothing, exactly as
                ' when no block qualifies.
                TableStruct = Nothing
            Finally
                'Ende transaction
                If tr IsNot Nothing Then
                    tr.Dispose()
                    tr = Nothing
                End If
            End Try
        End If

        ' An empty table is disposed and replaced by Nothing, which the caller treats as having no
        ' MTO data.
        If TableStruct IsNot Nothing AndAlso TableStruct.Rows.Count <= 0 Then
            TableStruct.Dispose()
            TableStruct = Nothing
        End If

        Return TableStruct
    End Function

    ''' <summary>
    ''' Appends a row with sort values computed from the two size texts. POE_FUNCTION, POE_NUMBER,
    ''' the three count columns and the block columns stay DBNull. It returns False and logs a
    ''' message when the row can't be added; the shown callers don't check the result.
    ''' </summary>
    Private Function addMtoBlockData(ByRef MtoBlockDataTable As DataTable, ByVal LineID As String, ByVal PipeClass As String, ByVal MtoSC As String, ByVal TagNr As String, ByVal DN1 As String, ByVal DN2 As String, ByVal Count As Integer, ByVal Remark As String) As Boolean
        Dim retVal As Boolean = True

        Try
            Dim newRow As DataRow = MtoBlockDataTable.NewRow
            newRow("POE_LINE_ID") = LineID
            newRow("POE_PIPE_CLASS") = PipeClass
            newRow("POE_MTO_SC") = MtoSC
            newRow("POE_TAG_NUMBER") = TagNr
            newRow("POE_DN1") = DN1
            ' An empty DN2 gives sort value 0 through getDNSort, so placeholder rows compare like
            ' single-size block rows.
            newRow("POE_DN1SORT") = getDNSort(DN1)
            newRow("POE_DN2") = DN2
            newRow("POE_DN2SORT") = getDNSort(DN2)
            newRow("POE_REMARK") = Remark
            newRow("SUMCOUNT") = Count
            MtoBlockDataTable.Rows.Add(newRow)

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error adding data to MtoBlockTable", "TORTERIO.TalriVan.ObjectProperties_LTG.addMtoBlockData", ex)
            retVal = False
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Schema for pipe objects: one row per object with handle and layer, the joined line ID, the
    ''' size split into two texts and two numeric sort values, and the remaining stored values.
    ''' </summary>
    Private Function createLtgTableStructure() As DataTable
        Dim retStruct As New DataTable
        retStruct.Columns.Add(New DataColumn("OBJ_HANDLE", GetType(String)))
        retStruct.Columns.Add(New DataColumn("OBJ_LAYER", GetType(String)))

        retStruct.Columns.Add(New DataColumn("POE_LINE_ID", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_DN1", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_DN2", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_DN1SORT", GetType(Double)))
        retStruct.Columns.Add(New DataColumn("POE_DN2SORT", GetType(Double)))
        retStruct.Columns.Add(New DataColumn("POE_FLUID", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_UNIT", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_SECTION", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_NO", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_PIPE_CLASS", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_INSUL_TYPE", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_INSUL_THK", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_PID", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_FROM", GetType(String)))
        retStruct.Columns.Add(New DataColumn("POE_TO", GetType(String)))

        Return retStruct
    End Function
    ''' <summary>
    ''' Copies one pipe object into a new row of TB. The size goes through the same getDN1, getDN2
    ''' and getDNSort calls as the block rows, so pipe rows and block rows sort and group alike.
    ''' </summary>
    Private Sub addDataTableValues(ByRef TB As DataTable, ByRef LtgObj As ObjectProperties_LTG)
        Dim retRow As DataRow = TB.NewRow
        retRow("OBJ_HANDLE") = Hex(LtgObj.ObjectID.Handle.Value)
        retRow("OBJ_LAYER") = LtgObj.LayerName

        retRow("POE_LINE_ID") = LtgObj.POE_LINE_ID
        retRow("POE_DN1") = getDN1(LtgObj.POE_DN)
        retRow("POE_DN2") = getDN2(LtgObj.POE_DN)
        retRow("POE_DN1SORT") = getDNSort(getDN1(LtgObj.POE_DN))
        retRow("POE_DN2SORT") = getDNSort(getDN2(LtgObj.POE_DN))
        retRow("POE_FLUID") = LtgObj.POE_FLUID
        retRow("POE_UNIT") = LtgObj.POE_UNIT
        retRow("POE_SECTION") = LtgObj.POE_SECTION
        retRow("POE_NO") = LtgObj.POE_NO
        retRow("POE_PIPE_CLASS") = LtgObj.POE_PIPE_CLASS
        retRow("POE_INSUL_TYPE") = LtgObj.POE_INSUL_TYPE
        retRow("POE_INSUL_THK") = LtgObj.POE_INSUL_THK
        retRow("POE_PID") = LtgObj.POE_PID
        retRow("POE_FROM") = LtgObj.POE_FROM
        retRow("POE_TO") = LtgObj.POE_TO

        TB.Rows.Add(retRow)
    End Sub
    ''' <summary>
    ''' Returns the first size of a size text. Lower-case x is tested before upper-case X, then a
    ''' quote followed by a slash, then a bare slash only when the text has no quote. For example,
    ''' 100x50 gives 100, 2"/1" gives 2" with the quote added back, and 50/25 gives 50. 1-1/2" has a
    ''' quote but no "/ and is returned whole.
    ''' </summary>
    Private Function getDN1(ByVal DN As String) As String
        Dim retVal As String = ""
        Dim _dn As String = DN.Trim

        If _dn.Contains("x") Then
            ' The split works on the untrimmed text; the result is trimmed on return, so " 100 x
            ' 50" still gives 100.
            retVal = Split(DN, "x")(0)
        ElseIf _dn.Contains("X") Then
            retVal = Split(DN, "X")(0)
        ElseIf _dn.Contains("""/") Then
            retVal = Split(_dn, """/")(0) & """"
        ElseIf Not _dn.Contains("""") AndAlso _dn.Contains("/") Then
            'MDA Bruchzahllange Ausnahme
            retVal = Split(_dn, "/")(0)
        Else
            retVal = _dn
        End If

        Return retVal.Trim()
    End Function
    ''' <summary>
    ''' Returns the second size by the same rules as getDN1. For 2"/1" it returns 1", which keeps
    ''' its own quote. A text with no separator returns an empty string; for example 100 gives "".
    ''' </summary>
    Private Function getDN2(ByVal DN As String) As String
        Dim retVal As String = ""
        Dim _dn As String = DN.Trim
        If _dn.Contains("x") Then
            retVal = Split(DN, "x")(1)
        ElseIf _dn.Contains("X") Then
            retVal = Split(DN, "X")(1)
        ElseIf _dn.Contains("""/") Then
            retVal = Split(_dn, """/")(1)
        ElseIf Not _dn.Contains("""") AndAlso _dn.Contains("/") Then
            'MDA Bruchzahllange Ausnahme
            retVal = Split(_dn, "/")(1)
        Else
            retVal = ""
        End If

        Return retVal.Trim()
    End Function
    ''' <summary>
    ''' Turns a size text into a number for sorting. Without a quote the plain number is used: 50
    ''' gives 50, and blank or Nothing gives 0. With a quote the inch value is multiplied by 2.54,
    ''' so 2" gives 5.08 and 1/2" gives 1.27.
    ''' </summary>
    Private Function getDNSort(ByVal DN As String) As Double
        Dim retVal As Double = 0
        If Not String.IsNullOrEmpty(DN) Then
            If DN.Contains("""") Then
                ' The text before the first quote is taken and dashes become spaces, so whole and
                ' fractional inches end up separated by a space.
                Dim dnInches As String = TORTERIO_StringPart(DN, 0, """").Trim.Replace("-", " ")
                If (dnInches.Contains(" ")) Then
                    Dim SplDN As String() = Split(dnInches, " ")
                    ' The part before the space is read as the whole inches. If the part before the
                    ' quote is 1-1/2, the dash becomes a space, giving 2.54 for the 1 plus 0.5 ×
                    ' 2.54 = 1.27 for the fraction, 3.81 in total; 10-1/2 gives 26.67.
                    retVal = Val(SplDN(0)) * 2.54
                    ' Everything after the first space is the fraction part. A part without a
                    ' slash adds nothing, so 2 1" sorts as 5.08.
                    Dim ZählerNennerStr As String = Mid(dnInches, dnInches.IndexOf(" ") + 1).Trim
                    If ZählerNennerStr.Contains("/") Then
                        Dim sp2 As String() = Split(ZählerNennerStr, "/")
                        Try
                            Dim bruchDN As Double = (Val(sp2(0)) / Val(sp2(1))) * 2.54
                            retVal += bruchDN
                        Catch ex As Exception
                            'FeinteilungsSort nicht möglich
                        End Try
                    End If

                ElseIf dnInches.Contains("/") Then
                    ' A pure fraction such as 3/4" gives 0.75 × 2.54 = 1.905.
                    Dim SplDN As String() = dnInches.Replace("""", "").Split("/"c)
                    If Val(SplDN(1)) <> 0 Then
                        retVal = Val(SplDN(0)) / Val(SplDN(1)) * 2.54
                    Else
                        ' A zero denominator, for example 3/0", falls back to the numerator 3
                        ' without the 2.54 factor.
                        retVal = Val(SplDN(0))
                    End If
                Else
                    ' A plain inch value: Val reads the leading number of the whole text, so 4"
                    ' gives 4 × 2.54 = 10.16.
                    retVal = Val(DN) * 2.54
                End If
            Else
                ' Metric or plain numbers are used as they are. Val stops at the first character
                ' that isn't part of a number, so 100mm gives 100.
                retVal = Val(DN)
            End If
        End If
        Return retVal
    End Function

    'XLSX Funktion 
    Private Function createMtoXlsxFile(ByVal TemplateXlsxName As String, ByVal DestFolderName As String, ByRef MtoHeaderDetail As F_MTO_to_XLSX.MtoDetails, ByRef LtgDataRow As DataRowView, ByRef OverwriteExistingFile As Boolean) As ExcelPackage
        '--------------------------------------------------------------------------------.
        ' Description: create new XLSXfile, copy from template
        ' Input: TemplateXlsxName, DestfolderName, MtoHeaderDetail(Dlg-Data), LtgDataRow
        ' Output: a full XLSX-Package as EmptySheet with template-name and MTO-Nr
        '--------------------------------------------------------------------------------.
        Dim retXlsxPackage As ExcelPackage = Nothing

        'Create the Filename for The line
        Dim FileName As String 'ProjectName_BOM_LINEID_REVNUMBER_REVDate.XLSX

        ' The file name is ProjectName_BOM_LINEID_REV_yyyyMMdd.xlsx. The project, line ID and
        ' revision parts are filtered through createValidFilename.
        FileName = createValidFilename(MtoHeaderDetail.ProjectName) & "_" &
                    "BOM" & "_" &
                    createValidFilename(LtgDataRow("POE_LINE_ID").ToString) & "_" &
                    createValidFilename(MtoHeaderDetail.RevisionNumber) & "_" &
                    Format(MtoHeaderDetail.RevisionDate, "yyyyMMdd") & ".xlsx"

        ' createValidFilename keeps only letters, digits and a few symbols, so characters such as
        ' / or : in a line ID or project name can't reach the path.
        Dim TargetFileName As String = My.Computer.FileSystem.CombinePath(DestFolderName, FileName)

        'Überschreiben der XLSX-File
        If My.Computer.FileSystem.FileExists(TargetFileName) Then
            If Not OverwriteExistingFile Then
                ' The question is asked for each existing file until the user answers Yes. That
                ' Yes is written back through the ByRef parameter and covers every later file.
                OverwriteExistingFile = (MsgBox("Overwrite existing File(s)", MsgBoxStyle.YesNo) = MsgBoxResult.Yes)
            End If

            If OverwriteExistingFile Then
                Try
                    ' A failed delete is ignored. The file then still exists, and the existence
                    ' check below reports it as already present.
                    My.Computer.FileSystem.DeleteFile(TargetFileName)
                Catch ex As Exception
                    'Eventuel ohne delete ablaufen und somit Fehler provozieren
                End Try
            End If
        End If

        'Erzeugen der XLSX-File
        If Not My.Computer.FileSystem.FileExists(TargetFileName) Then
            Try
                ' Copy errors are swallowed here; the existence check that follows decides whether
                ' the copy succeeded.
                My.Computer.FileSystem.CopyFile(TemplateXlsxName, TargetFileName)
            Catch ex As Exception
                'Fehler wird im nachfolgendem HAUPTTEST verarbeitet
            End Try

            If My.Computer.FileSystem.FileExists(TargetFileName) Then
                Try
                    ' The package wraps the copied file; nothing is written to it until the caller
                    ' calls Save.
                    Dim MtoExcel As ExcelPackage = New ExcelPackage(My.Computer.FileSystem.GetFileInfo(TargetFileName))
                    If MtoExcel IsNot Nothing Then
                        retXlsxPackage = MtoExcel
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("XLSX-File '" & TargetFileName & "' could not be opened/accessed, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile")
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("XLSX-File '" & TargetFileName & "' could not be opened/accessed, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile", ex)
                End Try
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Template '" & TemplateXlsxName & "' could not be copied to '" & TargetFileName & "', function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile")
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination file '" & TargetFileName & "' already exists, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile")
        End If


        Return retXlsxPackage
    End Function
    ''' <summary>
    ''' Replaces placeholder tokens in the header cells of the template. Tokens taken from the pipe
    ''' row replace only the token, so "Line: &lt;POE_LINE_ID&gt;" becomes "Line: W-10-A-001". The
    ''' project, revision number, date, revisor and description tokens replace the whole cell text.
    ''' </summary>
    Private Function fillMtoXlsxHeader(ByRef XlsxSheet As ExcelWorksheet, ByRef LtgDataRow As DataRowView, ByRef MtoHeaderDetails As F_MTO_to_XLSX.MtoDetails, ByVal MaxRowCounter As Integer, ByVal MaxColCounter As Integer) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: fill xlsx-file header with data 
        ' Input: XlsxSheet, LtgDataRow, MtoHeaderDetails(Dlg-Data)
        ' Output: True if the header was filled without errors
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True

        Try
            ' EPPlus Cells takes the row first. With both limits at 30, A1:AD30 is scanned.
            For Colcount As Integer = 1 To MaxColCounter
                For RowCount As Integer = 1 To MaxRowCounter
                    Dim CellValue As Object = XlsxSheet.Cells(RowCount, Colcount).Value
                    If CellValue IsNot Nothing Then
                        Dim NewCelltext As String = CellValue.ToString
                        ' Cells without both < and > keep their text. The later comparison writes
                        ' back only cells whose text changed, so numbers and dates in other cells
                        ' keep their type.
                        If NewCelltext.Contains("<") AndAlso NewCelltext.Contains(">") Then
                            If NewCelltext.Contains("<DLG_PROJECT_NAME>") Then NewCelltext = MtoHeaderDetails.ProjectName
                            ' Several tokens in one cell are all replaced, because each test works
                            ' on the result of the previous one.
                            If NewCelltext.Contains("<POE_LINE_ID>") Then NewCelltext = Replace(NewCelltext, "<POE_LINE_ID>", LtgDataRow("POE_LINE_ID").ToString())
                            If NewCelltext.Contains("<POE_DN1>") Then NewCelltext = Replace(NewCelltext, "<POE_DN1>", LtgDataRow("POE_DN1").ToString())
                            If NewCelltext.Contains("<POE_FLUID>") Then NewCelltext = Replace(NewCelltext, "<POE_FLUID>", LtgDataRow("POE_FLUID").ToString())
                            If NewCelltext.Contains("<POE_UNIT>") Then NewCelltext = Replace(NewCelltext, "<POE_UNIT>", LtgDataRow("POE_UNIT").ToString())
                            If NewCelltext.Contains("<POE_SECTION>") Then NewCelltext = Replace(NewCelltext, "<POE_SECTION>", LtgDataRow("POE_SECTION").ToString())
                            If NewCelltext.Contains("<POE_NO>") Then NewCelltext = Replace(NewCelltext, "<POE_NO>", LtgDataRow("POE_NO").ToString())
                            If NewCelltext.Contains("<POE_PIPE_CLASS>") Then NewCelltext = Replace(NewCelltext, "<POE_PIPE_CLASS>", LtgDataRow("POE_PIPE_CLASS").ToString())
                            If NewCelltext.Contains("<POE_INSUL_TYPE>") Then NewCelltext = Replace(NewCelltext, "<POE_INSUL_TYPE>", LtgDataRow("POE_INSUL_TYPE").ToString())
                            If NewCelltext.Contains("<POE_INSUL_THK>") Then NewCelltext = Replace(NewCelltext, "<POE_INSUL_THK>", LtgDataRow("POE_INSUL_THK").ToString())
                            If NewCelltext.Contains("<POE_FROM>") Then NewCelltext = Replace(NewCelltext, "<POE_FROM>", LtgDataRow("POE_FROM").ToString())
                            If NewCelltext.Contains("<POE_TO>") Then NewCelltext = Replace(NewCelltext, "<POE_TO>", LtgDataRow("POE_TO").ToString())
                            If NewCelltext.Contains("<POE_PID>") Then NewCelltext = Replace(NewCelltext, "<POE_PID>", LtgDataRow("POE_PID").ToString())
                            If NewCelltext.Contains("<DLG_REV_NR>") Then NewCelltext = MtoHeaderDetails.RevisionNumber
                            ' The revision date is written as day.month.year with no leading
                            ' zeros, unlike the yyyyMMdd form used in the file name.
                            If NewCelltext.Contains("<DLG_REV_DATE>") Then NewCelltext = MtoHeaderDetails.RevisionDate.Day.ToString() & "." & MtoHeaderDetails.RevisionDate.Month.ToString() & "." & MtoHeaderDetails.RevisionDate.Year.ToString()
                            If NewCelltext.Contains("<DLG_REV_REVISOR>") Then NewCelltext = MtoHeaderDetails.RevisionRevisor
                            If NewCelltext.Contains("<DLG_REV_DESCRIPTION>") Then NewCelltext = MtoHeaderDetails.RevisionDescription
                        End If
                        ' Comparing with the current text avoids rewriting cells that held no
                        ' known token, such as a cell with a plain "<" in a note.
                        If NewCelltext <> XlsxSheet.Cells(RowCount, Colcount).Value.ToString Then
                            XlsxSheet.Cells(RowCount, Colcount).Value = NewCelltext
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error filling header data in Xlsx for LineID '" & LtgDataRow("POE_LINE_ID").ToString & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.fillMtoXlsxHeader", ex)
            retVal = False
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Unpacks an MTO row into the typed overload. SUMCOUNT goes through Val with a 0 prefix, so a
    ''' DBNull count becomes 0 and is then left out of column 9.
    ''' </summary>
    Private Function fillMtoXlsxDataRow(ByRef XlsxSheet As ExcelWorksheet, ByRef LtgDataRow As DataRowView, ByVal CurrentRow As Integer, ByVal MaxColCounter As Integer) As Boolean
        Return fillMtoXlsxDataRow(XlsxSheet, CurrentRow, LtgDataRow("POE_LINE_ID").ToString, LtgDataRow("POE_PIPE_CLASS").ToString, LtgDataRow("POE_MTO_SC").ToString, LtgDataRow("POE_TAG_NUMBER").ToString, LtgDataRow("POE_FUNCTION").ToString, LtgDataRow("POE_NUMBER").ToString, LtgDataRow("POE_DN1").ToString, LtgDataRow("POE_DN2").ToString, CInt(Val("0" & LtgDataRow("SUMCOUNT").ToString)), LtgDataRow("POE_REMARK").ToString())
    End Function
    ''' <summary>
    ''' Writes one MTO row into columns 1 to 10: pipe class, type, a fixed 1, tag, both sizes, two
    ''' blank columns, the count when positive, and the remark. The tag column shows function and
    ''' number joined by a dash when either is filled (PV and 12 give PV-12, only 12 gives -12);
    ''' otherwise it shows the tag number.
    ''' </summary>
    Private Function fillMtoXlsxDataRow(ByRef XlsxSheet As ExcelWorksheet, ByVal CurrentRow As Integer, ByVal LineID As String, ByVal PipeClass As String, ByVal MtoSC As String, ByVal TagNr As String, ByVal FunctionStr As String, ByVal NumberStr As String, ByVal DN1 As String, ByVal DN2 As String, ByVal Count As Integer, ByVal Remark As String) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: fill one xlsx-file data row with MTO data
        ' Input: XlsxSheet, CurrentRow, MTO row values
        ' Output: True if the row was filled without errors
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True

        Try
            ' The height found before writing is restored at the end of the method.
            Dim RowHeight As Double = XlsxSheet.Row(CurrentRow).Height

            'Pipe Class Col=1
            XlsxSheet.Cells(CurrentRow, 1).Value = PipeClass.Trim

            'Type Col=2
            XlsxSheet.Cells(CurrentRow, 2).Value = MtoSC.Trim

            'Count Col=3
            XlsxSheet.Cells(CurrentRow, 3).Value = "1"


            'Tag Col=4
            If FunctionStr.Trim().Length > 0 OrElse NumberStr.Trim().Length > 0 Then
                'Funktion/Number
                XlsxSheet.Cells(CurrentRow, 4).Value = FunctionStr.Trim & "-" & NumberStr.Trim
            Else
                'TAGNR
                XlsxSheet.Cells(CurrentRow, 4).Value = TagNr.Trim()
            End If

            'DN1 & DN2 Col=5/6
            XlsxSheet.Cells(CurrentRow, 5).Value = DN1.Trim()
            ' A T row with size 100 and no second size shows 100 in both size columns; every other
            ' type writes DN2 as it is.
            If MtoSC.Trim().ToUpper = "T" AndAlso DN2.Trim.Length = 0 Then
                XlsxSheet.Cells(CurrentRow, 6).Value = DN1.Trim()
            Else
                XlsxSheet.Cells(CurrentRow, 6).Value = DN2.Trim()
            End If

            'Material Col=7
            XlsxSheet.Cells(CurrentRow, 7).Value = ""

            'Norm Col=8
            XlsxSheet.Cells(CurrentRow, 8).Value = ""

            'Count Col=9
            If Count > 0 Then
                ' A zero count, as on placeholder rows that were never merged with a real count,
                ' leaves column 9 unwritten.
                XlsxSheet.Cells(CurrentRow, 9).Value = Count
            End If

            'Additional Text 10 etc.
            Dim RowRemark As String = Remark.Trim

            ' Rows of types P, E9, SUP, T and X get the prefix Zeile prüfen, and rows of types B1
            ' and B get the prefix Sätze; the type is compared trimmed and in upper case.
            If {"P", "E9", "SUP", "T", "X"}.Contains(MtoSC.Trim.ToUpper) Then
                RowRemark = "Zeile prüfen;" & RowRemark
            ElseIf MtoSC.Trim.ToUpper = "B1" OrElse MtoSC.Trim.ToUpper = "B" Then
                RowRemark = "Sätze;" & RowRemark
            End If

            'Replace Duplicate remarks with ;
            While RowRemark.Contains(";;")
                RowRemark = Replace(RowRemark, ";;", ";")
            End While

            ' With ;; collapsed, leading and trailing separators are removed. A B row with remark
            ' ;A;;B becomes Sätze;A;B, and a P row with no remark ends as Zeile prüfen.
            While RowRemark.StartsWith(";")
                RowRemark = Mid(RowRemark, 2)
            End While

            While RowRemark.EndsWith(";")
                RowRemark = Mid(RowRemark, 1, RowRemark.Length - 1)
            End While

            'Write Remark to Cell
            XlsxSheet.Cells(CurrentRow, 10).Value = RowRemark.Trim

            'fixes Ausfallen Row-Height
            XlsxSheet.Row(CurrentRow).Height = RowHeight

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error filling datarow in Xlsx for LineID '" & LineID & "' / Row:" & CurrentRow.ToString & ".", "TORTERIO.TalriVan.ObjectProperties_LTG.fillMtoXlsxDataRow", ex)
            retVal = False
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Calls Clear on each cell of columns 1 to MaxColCounter in one sheet row. The DataRow is only
    ''' used for the line ID in the error message.
    ''' </summary>
    Private Function fillMtoXlsxDataRowEmpty(ByRef XlsxSheet As ExcelWorksheet, ByRef LtgDataRow As DataRow, ByVal CurrentRow As Integer, ByVal MaxColCounter As Integer) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: clear a data row in the xlsx-file
        ' Input: XlsxSheet, LtgDataRow, CurrentRow, MaxColCounter
        ' Output: True if the row was cleared without errors
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True

        Try
            For Colcount As Integer = 1 To MaxColCounter
                XlsxSheet.Cells(CurrentRow, Colcount).Clear()
            Next
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error clearing datarow in Xlsx for LineID '" & LtgDataRow("POE_LINE_ID").ToString & "' / Row:" & CurrentRow.ToString & ".", "TORTERIO.TalriVan.ObjectProperties_LTG.fillMtoXlsxDataRowEmpty", ex)
            retVal = False
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Builds a file-name part by keeping ASCII letters, digits and $(){}#-_, replacing umlauts and
    ''' ß with two-letter forms, and dropping every other character, including spaces and dots.
    ''' Plant A.1 gives PlantA1 and Größe gives Groesse; blank input gives an empty string.
    ''' </summary>
    Private Function createValidFilename(ByVal FileName As String) As String
        ' Description: erzeugt aus dem FileName einen gültigen FileName
        ' Input: FileName
        ' Output: Valid Filename
        '--------------------------------------------------------------------------------
        Dim retVal As String = ""
        Dim ValidChars As String = "1234567890abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ$(){}#-_"
        Dim SpChars As New Hashtable From {
            {"ä", "ae"},
            {"ö", "oe"},
            {"ü", "ue"},
            {"ß", "ss"},
            {"Ä", "AE"},
            {"Ö", "OE"},
            {"Ü", "UE"}
        }

        For CharCount As Integer = 1 To FileName.Length
            Dim SingleChar As Char = CChar(Mid(FileName, CharCount, 1))
            ' Only characters in the allow-list or the replacement table reach the result; all
            ' others, including accented letters not in the table, vanish.
            If ValidChars.Contains(CStr(SingleChar)) Then
                retVal &= CStr(SingleChar)
            ElseIf SpChars.ContainsKey(CStr(SingleChar)) Then
                retVal &= CStr(SpChars.Item(CStr(SingleChar)))
            End If

        Next
        Return retVal
    End Function


    '''''''''''''''''
    'XLSLines <-> Geom
    Public Sub LineListXLS_DwgToXlsx()
        '--------------------------------------------------------------------------------
        ' Description: write line-list data from the drawing geometry into a xlsx-file
        ' Input: -
        ' Output: -
        '--------------------------------------------------------------------------------

        'Nachrichten merken zum Zeitpunkt 
        Dim mesID As Long = MessagesLastID()

        'Select DestinationFile
        Dim ExcelDestFile As String = getXlsxFileName("", "Select File to save drawing-data to:")
        ' The chosen workbook must already exist and is updated in place: rows from 13 downward
        ' are written from the drawing. The file is saved only if no exception occurred, and the
        ' messages logged since mesID are shown at the end only when one of them is an error.
        If ExcelDestFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(ExcelDestFile) Then
            Dim XlsxPackage As ExcelPackage = Nothing
            Dim saveXlsxFlag As Boolean = False
            Try
                'open XLSX
                XlsxPackage = New ExcelPackage(My.Computer.FileSystem.GetFileInfo(ExcelDestFile))
                ' Only the first worksheet is used, here and in the import.
                Dim XlsxWorkSheet As ExcelWorksheet = XlsxPackage.Workbook.Worksheets(1)

                'test Structure of xls
                If testXlsStructure(XlsxWorkSheet) Then

                    'OP_module Geom Data
                    Dim drawingFileName As String = AcadDocDatabase_Current.Filename
                    ' All pipe objects are read once. LtgSortedList orders them by the trimmed
                    ' line key and, within a key, by descending size.
                    Dim LtgList As List(Of ObjectProperties_LTG) = getGeomFromDrawing()
                    If LtgList IsNot Nothing AndAlso LtgList.Count > 0 Then
                        'Get sorted list of OP-Geom-objects to compare with RowData
                        Dim LtgSortedList As SortedList(Of String, ObjectProperties_LTG) = getGeomObjectsSorted(LtgList)

                        'write to xls
                        Dim CurrentXLSTableRow As Integer = cXLSHeaderRow + 2
                        Dim prevSortKey As String = ""
                        For Each LtgInfo As ObjectProperties_LTG In LtgSortedList.Values
                            ' Prints size, key and size key for each object. Debug.Print is
                            ' compiled only into debug builds.
                            Debug.Print(LtgInfo.POE_DN & "//" & LtgInfo.SortKey & "//" & LtgInfo.SortKeyWithSize)
                            ' A sheet row is written from the first object of each line key, which
                            ' after sorting is the one with the largest size. Later objects with
                            ' the same key only add their handle, layer and PID to that row; for
                            ' example, pipes W-10-A-001 sized 100 and 50 share one row that shows
                            ' size 100.
                            If LtgInfo.SortKey <> prevSortKey Then
                                'fill in XLS row for each new found GeomObject
                                CurrentXLSTableRow += 1
                                updateXlsFromGeomInfo(XlsxWorkSheet, cXLSHeaderRow, CurrentXLSTableRow, LtgInfo, drawingFileName)
                                prevSortKey = LtgInfo.SortKey
                            End If

                            'Aux_4 Col=46 = ObjectHandle
                            Dim CellValue As String = XlsxWorkSheet.Cells(CurrentXLSTableRow, 46).Text.Trim
                            If CellValue <> "" Then CellValue &= ";"
                            ' Handles are appended in hexadecimal with ; between them, after
                            ' whatever column 46 already holds.
                            CellValue &= Hex(LtgInfo.ObjectID.Handle.Value)
                            XlsxWorkSheet.Cells(CurrentXLSTableRow, 46).Value = CellValue

                            'Aux_5 Col=47 = LayerName
                            Dim LayerValue As String = XlsxWorkSheet.Cells(CurrentXLSTableRow, 47).Text.Trim
                            ' Each layer name is added only once per row; it is compared exactly,
                            ' as a whole ;-separated entry.
                            If Not (";" & LayerValue & ";").Contains(";" & LtgInfo.LayerName & ";") Then
                                If LayerValue <> "" Then LayerValue &= ";"
                                LayerValue &= LtgInfo.LayerName
                                XlsxWorkSheet.Cells(CurrentXLSTableRow, 47).Value = LayerValue
                            End If

                            'ProcessID Col=50
                            updateXlsFromGeomInfo_PID(XlsxWorkSheet, cXLSHeaderRow, CurrentXLSTableRow, LtgInfo)

                            'XLSX-File should be saved
                            saveXlsxFlag = True
                        Next

                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("No geometry objects for type '" & OPModule_DisplayName & "' found in drawing, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg")
                    End If

                    ' A sheet that passed the structure test is saved even when the drawing had no
                    ' pipe objects.
                    saveXlsxFlag = True
                End If

            Catch ex As Exception
                ' Only the exact type name IOException matches, not derived types. Any error is
                ' logged and blocks the save.
                If ex.GetType.Name.ToUpper Like "IOEXCEPTION" Then
                    'File error
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving file '" & ExcelDestFile & "', the file seems to be opened.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error exporting to file '" & ExcelDestFile & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx", ex)
                End If
                ' Any exception blocks the save, so the file on disk keeps its previous content.
                saveXlsxFlag = False
            Finally
                'save and toMSG
                Dim XlsText As String = "Excel export finished"
                If XlsxPackage IsNot Nothing Then
                    ' Saving sits in Finally, so the disposal and the outcome message happen on
                    ' every path once the package exists.
                    If saveXlsxFlag Then
                        Try
                            XlsxPackage.Save()
                            XlsText &= " successfully."
                        Catch ex As Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving file '" & ExcelDestFile & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx", ex)
                            XlsText &= " with errors."
                        End Try
                    End If
                    Try
                        XlsxPackage.Dispose()
                    Catch ex As Exception

                    Finally
                        XlsxPackage = Nothing
                    End Try
                    ' The completion message is sent only when the package was created. A failure
                    ' to open the workbook is reported through the message log instead.
                    AcSendMessage(XlsText, True, False, True)
                End If
            End Try
        Else
            'No valid file selected
            TORTERIOTools.TORTERIOMessaging.MessageAdd("No (valid) file selected, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx")
        End If

        'errors/warnings during user-defined function
        If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(mesID) Then
            'show errorLog if there are errors
            TORTERIOTools.TORTERIOMessaging.MessagesShow(mesID)
        End If
    End Sub
    ''' <summary>
    ''' Line-list import. For each sheet row from 13 downward, it finds the pipe objects whose
    ''' fluid, unit, section and number equal the row's key columns, copies the row's other values
    ''' into them and writes a status into column 44. All drawing changes share one transaction that
    ''' is committed only after the last row, so an exception rolls back every row, and the workbook
    ''' is saved only after a successful commit.
    ''' </summary>
    Public Sub LineListXLS_XlsxToDwg()
        '--------------------------------------------------------------------------------
        ' Description: update drawing geometry data from xlsx line-list information
        ' Input: -
        ' Output: -
        '--------------------------------------------------------------------------------

        'Nachrichten merken zum Zeitpunkt 
        Dim mesID As Long = MessagesLastID()

        'SourceXLS
        Dim ExcelSourceFile As String = getXlsxFileName("", "Select File to update drawing-data from:")
        Dim AcadMsgTxt As String = "Excel import finished"
        If ExcelSourceFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(ExcelSourceFile) Then
            Dim XlsxPackage As ExcelPackage = Nothing
            Dim UpdGeomFromXls As Boolean = False
            Try
                'open XLSX
                XlsxPackage = New ExcelPackage(My.Computer.FileSystem.GetFileInfo(ExcelSourceFile))
                Dim XlsxWorkSheet As ExcelWorksheet = XlsxPackage.Workbook.Worksheets(1)

                'test Structure of xls
                If testXlsStructure(XlsxWorkSheet) Then
                    'OP_module Geom Data
                    Dim LtgList As List(Of ObjectProperties_LTG) = getGeomFromDrawing()
                    If LtgList IsNot Nothing AndAlso LtgList.Count > 0 Then

                        'Update xls and geom
                        Dim RowCount As Integer = cXLSStartRow
                        Dim NoneBreakRow As Integer = 0
                        Dim AcadDocLock As DocumentLock = Nothing
                        Dim AcadDoc As Document = AcadDocument_Current
                        Dim trAct As Transaction = Nothing
                        Try
                            ' The lock and the transaction both last until Finally; every matched
                            ' object of every row is written through trAct.
                            AcadDocLock = AcadDoc.LockDocument
                            trAct = AcadDoc.Database.TransactionManager.StartTransaction()

                            While True
                                Dim CellID As ExcelRange = XlsxWorkSheet.Cells(RowCount, 2)
                                ' A row counts as filled when column 2 has text. The status
                                ' written to column 44 goes into the same workbook that is saved
                                ' afterwards.
                                If CellID IsNot Nothing AndAlso CellID.Value IsNot Nothing AndAlso CellID.Text.Trim.Length > 0 Then
                                    'import Xls to Geom

                                    Dim FoundLtgList As List(Of ObjectProperties_LTG) = findGeomFromXlsInfo(XlsxWorkSheet, cXLSHeaderRow, RowCount, LtgList)
                                    ' Rows whose key matches no pipe object are marked Geom not
                                    ' found and change nothing in the drawing.
                                    If FoundLtgList IsNot Nothing AndAlso FoundLtgList.Count > 0 Then
                                        updateGeomFromXlsInfo(AcadDoc, trAct, XlsxWorkSheet, cXLSHeaderRow, RowCount, FoundLtgList)
                                        XlsxWorkSheet.Cells(RowCount, 44).Value = "GeomUpdated"
                                    Else
                                        XlsxWorkSheet.Cells(RowCount, 44).Value = "Geom not found"
                                    End If
                                    NoneBreakRow = 0
                                Else
                                    NoneBreakRow += 1
                                    ' The import ends after 11 blank rows in a row, because
                                    ' NoneBreakRow must exceed 10. Each row with
                                    ' an ID in column 2 resets the counter, so short gaps in the
                                    ' list are passed over.
                                    If NoneBreakRow > 10 Then
                                        Exit While
                                    End If
                                End If
                                RowCount += 1
                            End While

                            'Transaction committen
                            trAct.Commit()
                            ' Reached only after every row was processed and the commit succeeded;
                            ' UpdGeomFromXls then allows the workbook save.
                            AcadMsgTxt &= " successfully."
                            UpdGeomFromXls = True
                        Catch ex As Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error updating info's in module: '" & OPModule_DisplayName & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex)
                            ' An error during the loop leaves the transaction uncommitted. Its
                            ' disposal in Finally discards every change made so far, and the
                            ' workbook isn't saved.
                            AcadMsgTxt &= " with errors (during geometry update)."
                        Finally
                            'tr Disposen
                            If trAct IsNot Nothing Then
                                trAct.Dispose()
                                trAct = Nothing
                            End If
                            'DocLock disposen
                            If AcadDocLock IsNot Nothing Then
                                AcadDocLock.Dispose()
                                AcadDocLock = Nothing
                            End If
                        End Try
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("No geometry objects for type '" & OPModule_DisplayName & "' found in drawing, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg")
                    End If
                End If


            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error reading file '" & ExcelSourceFile & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex)
                AcadMsgTxt &= " with errors (during XLSX-Read)."
            Finally
                If XlsxPackage IsNot Nothing Then
                    ' The workbook is saved only after a committed import, so its status column
                    ' matches changes that are actually in the drawing.
                    If UpdGeomFromXls Then
                        Try
                            XlsxPackage.Save()
                        Catch ex As Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving file '" & ExcelSourceFile & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex)
                            AcadMsgTxt &= " with errors (during XLSX-Update)."
                        End Try
                    End If
                    Try
                        XlsxPackage.Dispose()
                    Catch ex As Exception

                    Finally
                        XlsxPackage = Nothing
                    End Try
                End If
                ' Sent on every path; the text says at which stage errors occurred.
                AcSendMessage(AcadMsgTxt, True, False, True)
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("No (valid) file selected, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg")
        End If

        'errors/warnings during user-defined function
        If mesID < MessagesLastID() Then
            'show errorLog if there are errors
            TORTERIOTools.TORTERIOMessaging.MessagesShow(mesID)
        End If
    End Sub

    ''' <summary>
    ''' Shared, so callers don't need an instance; DummyGeom exists only to supply the module item
    ''' for selection and data reading. Each valid object becomes a new ObjectProperties_LTG that
    ''' carries its stored values, its ObjectID and its layer. An error ends the loop, and the
    ''' objects read up to then are still returned.
    ''' </summary>
    Friend Shared Function getGeomFromDrawing() As List(Of ObjectProperties_LTG)
        '--------------------------------------------------------------------------------
        ' Description: find OP geom-objects in drawing and return them to a usable list structure
        ' Input: -
        ' Output: List(Of ObjectProperties_LTG)
        '--------------------------------------------------------------------------------

        'OP_Objects
        Dim RES As New List(Of ObjectProperties_LTG)
        Dim DummyGeom As New ObjectProperties_LTG

        Dim geomOIDs As ObjectIdCollection = OPCADTools.OPSelection_OPModule_Geom(AcadDocEditor_Current, DummyGeom.OPModuleItem, False, "")
        If geomOIDs IsNot Nothing AndAlso geomOIDs.Count > 0 Then
            Dim trAct As Transaction = Nothing
            ' The database of the first id opens the single read transaction used for every
            ' object.
            Dim acdb As Database = geomOIDs(0).Database
            Try
                trAct = acdb.TransactionManager.StartTransaction
                For Each geomOid As ObjectId In geomOIDs
                    If geomOid.IsValid AndAlso Not geomOid.IsErased Then
                        'Get Single Geom to Object
                        Dim LtgObj As ObjectProperties_LTG = DirectCast(ObjectPropertiesBase.getDataFromObject(geomOid, trAct, DummyGeom.OPModuleItem), ObjectProperties_LTG)
                        If LtgObj IsNot Nothing Then
                            ' The layer is read from the entity itself, because the stored pipe
                            ' values don't include it.
                            LtgObj.LayerName = DirectCast(trAct.GetObject(geomOid, OpenMode.ForRead), Entity).Layer
                            RES.Add(LtgObj)
                        End If
                    End If
                Next
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error getting geometry details.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex)
            Finally
                ' Only reads took place, so disposing without commit loses nothing.
                If trAct IsNot Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If

            End Try
        End If

        Return RES
    End Function
    ''' <summary>
    ''' Keys are SortKeyWithSize plus pSep and a counter, so equal objects don't collide. Two pipes
    ''' with key W-10-A-001-09900.000 become ...-1 and ...-2, and SortedList then orders all keys
    ''' with the default string comparer.
    ''' </summary>
    Private Function getGeomObjectsSorted(ByRef Lst As List(Of ObjectProperties_LTG)) As SortedList(Of String, ObjectProperties_LTG)
        Dim res As New SortedList(Of String, ObjectProperties_LTG)

        For Each geomObj As ObjectProperties_LTG In Lst
            Dim suffix As Integer = 1
            Dim key As String = geomObj.SortKeyWithSize & pSep & suffix

            Do While res.ContainsKey(key)
                suffix += 1
                key = geomObj.SortKeyWithSize & pSep & suffix.ToString
            Loop
            res.Add(key, geomObj)
        Next


        Return res
    End Function

    ''' <summary>
    ''' Reads the four key values of one sheet row by finding their headers in columns 1 to 8 of the
    ''' header row. It then returns every pipe object whose values equal them, ignoring case; an
    ''' empty list means no match or a bad header.
    ''' </summary>
    Private Function findGeomFromXlsInfo(ByRef XlsSheet As ExcelWorksheet, ByVal HeaderRowIndex As Integer, ByVal CurrentRowIndex As Integer, ByRef OPobjects As List(Of ObjectProperties_LTG)) As List(Of ObjectProperties_LTG)
        '--------------------------------------------------------------------------------
        ' Description: suche passender Geom-Satz zur Zeile
        ' Input: XlsSheet, HeaderRowIndex, CurrentRowIndex, OPobjects
        ' Output: geomList matching to the row
        '--------------------------------------------------------------------------------
        Dim retLst As New List(Of ObjectProperties_LTG)
        Dim keyFluid As String = ""
        Dim keyUnit As String = ""
        Dim keySection As String = ""
        Dim keyLineNumber As String = ""

        'Checks 1: alle 4 Sortierkriterien müssen in der Header-Spalte vorkommen
        Dim retCounter As Integer = 0
        Dim MinCounter As Integer = 4
        ' An empty header or key cell reads as "". Spaces and dots are removed, so "Fluid Code"
        ' becomes FLUIDCODE and "Line Number" becomes LINENUMBER.
        For colCounter As Integer = 1 To 8
            ' Header text is trimmed, upper-cased and stripped of spaces and dots, so FLUID CODE,
            ' Fluid Code and Fluid.Code all match.
            Dim hdrVal As String = Convert.ToString(XlsSheet.Cells(HeaderRowIndex, colCounter).Value()).Trim().ToUpper
            hdrVal = hdrVal.Replace(" ", "").Replace(".", "")
            Select Case hdrVal
                Case "FLUIDCODE"
                    keyFluid = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, colCounter).Value()).Trim().ToUpper
                    retCounter += 1
                Case "UNIT"
                    keyUnit = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, colCounter).Value()).Trim().ToUpper
                    retCounter += 1
                Case "SECTION"
                    keySection = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, colCounter).Value()).Trim().ToUpper
                    retCounter += 1
                Case "LINENUMBER"
                    keyLineNumber = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, colCounter).Value()).Trim().ToUpper
                    retCounter += 1
                Case Else

            End Select
        Next

        ' Exactly four header hits are needed, so a missing header or a repeated one (five hits)
        ' fails. Because this runs once per sheet row, the message is logged again for each row.
        If retCounter = MinCounter Then
            For Each LtgObj As ObjectProperties_LTG In OPobjects
                ' Matching ignores case, so a sheet value w matches an object with fluid W. The
                ' object values aren't trimmed, while the sheet values are.
                If LtgObj.POE_FLUID.ToUpper = keyFluid Then
                    If LtgObj.POE_UNIT.ToUpper = keyUnit Then
                        If LtgObj.POE_SECTION.ToUpper = keySection Then
                            If LtgObj.POE_NO.ToUpper = keyLineNumber Then
                                retLst.Add(LtgObj)
                            End If
                        End If
                    End If
                End If
            Next
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Invalid structure of XLSX, fields needed for selection not (all) present in the file." & vbNewLine &
                                                  "Fields needed: 'Fluid Code', 'Unit', 'Section', 'Line Number'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg")
        End If
        Return retLst
    End Function

    ''' <summary>
    ''' Writes one object's values into a row by matching header text in columns 1 to 42, then
    ''' stores the drawing's file name in column 45. A header cell left empty on row 10 is read from
    ''' row 9 instead. Spaces, dots and &amp; are removed before matching, so Insul. Class &amp;
    ''' Type becomes INSULCLASSTYPE.
    ''' </summary>
    Private Function updateXlsFromGeomInfo(ByRef XlsSheet As ExcelWorksheet, ByVal HeaderRowIndex As Integer, ByVal CurrentRowIndex As Integer, ByRef OPItem As ObjectProperties_LTG, ByVal AcadDocFilename As String) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: schreibt die Geom-Werte in die passende Zeile
        ' Input: XlsSheet, HeaderRowIndex, CurrentRowIndex, OPItem, AcadDocFilename
        ' Output: True
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True
        Dim ColCount As Integer = 1
        Do
            Dim hdrValObj As Object = XlsSheet.Cells(HeaderRowIndex, ColCount).Value()
            Dim hdrVal As String = ""
            If hdrValObj IsNot Nothing Then
                hdrVal = hdrValObj.ToString().Trim().ToUpper
            Else
                hdrValObj = XlsSheet.Cells(HeaderRowIndex - 1, ColCount).Value()
                If hdrValObj IsNot Nothing Then hdrVal = hdrValObj.ToString().Trim().ToUpper
            End If
            If hdrVal <> "" Then
                hdrVal = hdrVal.Replace(" ", "").Replace(".", "").Replace("&", "")
                If hdrVal = "SIZE" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_DN
                ElseIf hdrVal = "FLUIDCODE" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_FLUID
                ElseIf hdrVal = "UNIT" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_UNIT
                ElseIf hdrVal = "SECTION" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_SECTION
                ElseIf hdrVal Like "*LINEN*" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_NO
                ElseIf hdrVal = "PIPECLASS" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_PIPE_CLASS
                ElseIf hdrVal Like "INSUL*CLASSTYPE" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_INSUL_TYPE
                ElseIf hdrVal Like "INSUL*TH*" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_INSUL_THK
                ElseIf hdrVal = "FROM" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_FROM
                ElseIf hdrVal = "TO" Then
                    XlsSheet.Cells(CurrentRowIndex, ColCount).Value = OPItem.POE_TO
                End If
            End If
            ColCount += 1
        Loop While ColCount <= 42
        ' Column 45 holds the file name of the last drawing exported into this row.
        XlsSheet.Cells(CurrentRowIndex, 45).Value = AcadDocFilename

        Return retVal
    End Function
    ''' <summary>
    ''' Adds the object's PID to the PID column with / as separator unless it is already there,
    ''' ignoring case. P-01 plus P-02 gives P-01/P-02, and p-01 leaves the cell unchanged; a blank
    ''' PID changes nothing.
    ''' </summary>
    Private Function updateXlsFromGeomInfo_PID(ByRef XlsSheet As ExcelWorksheet, ByVal HeaderRowIndex As Integer, ByVal CurrentRowIndex As Integer, ByRef OPItem As ObjectProperties_LTG) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: PidNr dazutun (nur wenn noch nicht enthalten)
        ' Input: XlsSheet, HeaderRowIndex, CurrentRowIndex, OPItem
        ' Output: True
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True
        Dim newPidVal As String = OPItem.POE_PID.Trim
        If newPidVal <> "" Then


            Dim ColCount As Integer = 1
            Do
                Dim hdrValObj As Object = XlsSheet.Cells(HeaderRowIndex, ColCount).Value()
                Dim hdrVal As String = ""
                If hdrValObj IsNot Nothing Then
                    hdrVal = hdrValObj.ToString().Trim().ToUpper
                Else
                    hdrValObj = XlsSheet.Cells(HeaderRowIndex - 1, ColCount).Value()
                    If hdrValObj IsNot Nothing Then hdrVal = hdrValObj.ToString().Trim().ToUpper
                End If
                If hdrVal <> "" Then
                    hdrVal = hdrVal.Replace(" ", "").Replace(".", "").Replace("&", "")
                    Select Case hdrVal
                        Case "PID"
                            Dim cellvalue As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Text
                            If Not ("/" & cellvalue.ToUpper & "/").Contains("/" & newPidVal.ToUpper & "/") Then
                                If cellvalue <> "" Then cellvalue &= "/"
                                cellvalue &= newPidVal
                                XlsSheet.Cells(CurrentRowIndex, ColCount).Value = cellvalue
                                ' Leaving after the first write keeps any second PID column
                                ' untouched. When the value is already present, the scan continues
                                ' and may add it to a later PID column.
                                Exit Do 'damit Column PID nur 1x benutzt wird
                            End If
                        Case Else 'code
                    End Select
                End If
                ColCount += 1
            Loop While ColCount <= 42
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Copies SIZE, PIPECLASS, insulation type and thickness, FROM and TO from one row into every
    ''' matched object, using the same header matching as the export, then saves each object through
    ''' TrAct. The four key columns are never copied back, so a match can't rename its own line.
    ''' </summary>
    Private Function updateGeomFromXlsInfo(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef XlsSheet As ExcelWorksheet, ByVal HeaderRowIndex As Integer, ByVal CurrentRowIndex As Integer, ByRef OPItems As List(Of ObjectProperties_LTG)) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: Werte der Zeile in die passenden Items schreiben
        ' Input: AcadDoc (locked), TrAct, XlsSheet, HeaderRowIndex, CurrentRowIndex, OPItems
        ' Output: True
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True
        Dim ColCount As Integer = 1
        Do
            Dim hdrValObj As Object = XlsSheet.Cells(HeaderRowIndex, ColCount).Value()
            Dim hdrVal As String = ""
            If hdrValObj IsNot Nothing Then
                hdrVal = hdrValObj.ToString().Trim().ToUpper
            Else
                hdrValObj = XlsSheet.Cells(HeaderRowIndex - 1, ColCount).Value()
                If hdrValObj IsNot Nothing Then hdrVal = hdrValObj.ToString().Trim().ToUpper
            End If
            If hdrVal <> "" Then
                hdrVal = hdrVal.Replace(" ", "").Replace(".", "").Replace("&", "")
                If hdrVal = "SIZE" Then
                    ' The cell's value is taken as text unchanged, so a numeric size such as 100
                    ' becomes the string 100.
                    Dim newDN As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Value().ToString()
                    For Each itm As ObjectProperties_LTG In OPItems
                        itm.POE_DN = newDN
                    Next
                ElseIf hdrVal = "PIPECLASS" Then
                    Dim newPipeClass As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Value().ToString()
                    For Each itm As ObjectProperties_LTG In OPItems
                        itm.POE_PIPE_CLASS = newPipeClass
                    Next
                ElseIf hdrVal Like "INSUL*CLASSTYPE" Then
                    Dim newInsType As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Value().ToString()
                    For Each itm As ObjectProperties_LTG In OPItems
                        itm.POE_INSUL_TYPE = newInsType
                    Next
                ElseIf hdrVal Like "INSUL*TH*" Then
                    Dim newInsThick As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Value().ToString()
                    For Each itm As ObjectProperties_LTG In OPItems
                        itm.POE_INSUL_THK = newInsThick
                    Next
                ElseIf hdrVal = "PID" Then
                    'PID wird nicht aus der XLSX übernommen
                ElseIf hdrVal = "FROM" Then
                    Dim newFROM As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Value().ToString()
                    For Each itm As ObjectProperties_LTG In OPItems
                        itm.POE_FROM = newFROM
                    Next
                ElseIf hdrVal = "TO" Then
                    Dim newTo As String = XlsSheet.Cells(CurrentRowIndex, ColCount).Value().ToString()
                    For Each itm As ObjectProperties_LTG In OPItems
                        itm.POE_TO = newTo
                    Next
                End If
            End If
            ColCount += 1
        Loop While ColCount <= 42

        'Write in Geom
        For Each itm As ObjectProperties_LTG In OPItems
            ' saveDataToObject runs inside the caller's transaction, so nothing reaches the
            ' drawing until the import commits.
            itm.saveDataToObject(AcadDoc, TrAct, True)
        Next


        Return retVal
    End Function
    ''' <summary>
    ''' The only structural check is that cell A10 reads SIZE after upper-casing. The text isn't
    ''' trimmed, so Size passes and " Size" fails.
    ''' </summary>
    Private Function testXlsStructure(ByRef XlsSheet As ExcelWorksheet) As Boolean
        '--------------------------------------------------------------------------------
        ' Description: testen ob XLS-Type richtig ist
        ' Input: XlsSheet
        ' Output: True if the sheet is a valid Line-List
        '--------------------------------------------------------------------------------
        Dim retVal As Boolean = True
        If retVal Then
            'Xlsx File valide?
            retVal = XlsSheet IsNot Nothing
            If Not retVal Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("XLSX-File is not a valid Line-List file (structure of the file does not meet the rules), function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.testXlsStructure")
        End If
        If retVal Then
            'Xlsx File valide?
            retVal = XlsSheet.Cells(cXLSHeaderRow, 1).Text.ToUpper = "SIZE"
            If Not retVal Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("XLSX-File is not a valid Line-List file (structure of the file does not meet the rules, Cell 10,1 <> 'SIZE'), function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.testXlsStructure")
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Shows an open-file dialog for one existing .xlsx file. It starts in the folder of
    ''' preSelectedFile or, when that is blank, of the current drawing, and falls back to C:\ if no
    ''' file info can be obtained. Returns an empty string on cancel.
    ''' </summary>
    Private Function getXlsxFileName(ByVal preSelectedFile As String, ByVal DialogTitle As String) As String
        Dim retFilename As String = ""

        Dim acadOpenFile As New System.Windows.Forms.OpenFileDialog
        Dim FiInf As IO.FileInfo = Nothing
        If preSelectedFile.Trim.Length > 0 Then
            Try
                FiInf = My.Computer.FileSystem.GetFileInfo(preSelectedFile)
            Catch ex As Exception

            End Try
        Else
            Try
                FiInf = My.Computer.FileSystem.GetFileInfo(AcadDocument_Current.Name)
            Catch ex As Exception

            End Try
        End If
        If FiInf Is Nothing Then
            acadOpenFile.InitialDirectory = "C:\"
            acadOpenFile.FileName = ""
        Else
            acadOpenFile.InitialDirectory = FiInf.Directory.FullName
            acadOpenFile.FileName = ""
        End If
        acadOpenFile.Filter = "Excel File (*.xlsx)|*.xlsx"
        acadOpenFile.CheckFileExists = True
        acadOpenFile.CheckPathExists = True
        acadOpenFile.DefaultExt = ".xlsx"
        acadOpenFile.Multiselect = False
        acadOpenFile.Title = DialogTitle
        If acadOpenFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            retFilename = acadOpenFile.FileName
        End If

        Return retFilename
    End Function

    ''' <summary>
    ''' Repeats until the curve prompt returns nothing: pick a pipe curve, pick two points, split
    ''' the curve there, and replace it with the outer pieces. Each piece gets the original's layer,
    ''' colour, lineweight, linetype, XData and extension dictionary. Each completed break commits
    ''' its own transaction, so a later cancel doesn't undo earlier breaks.
    ''' </summary>
    Public Sub breakCurveObject()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocED As Editor = Nothing
        Dim acaddocLock As DocumentLock = Nothing
        Dim trAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocED = AcadDoc.Editor
            acaddocLock = AcadDoc.LockDocument

            AcSetFocus()

            'Objekt to be erased get selected
            While True
                trAct = AcadDoc.Database.TransactionManager.StartTransaction()
                ' A new transaction per break; selectSingleCurve returns Nothing on Escape, which
                ' ends the loop.
                Dim curveObj As Curve = selectSingleCurve(trAct, AcadDoc, "Select Lines/Polylines to break (<ESC> to stop): ", OpenMode.ForRead, False)
                If curveObj IsNot Nothing Then
                    Dim brkPt1 As New Point3d
                    ' Enter is refused for the first point; for the second point, Enter reuses the
                    ' first point.
                    If getPoint(AcadDocED, vbNewLine & "Break-Point 1: ", Nothing, False, brkPt1) Then
                        Dim brkPt2 As New Point3d
                        If getPoint(AcadDocED, vbNewLine & "Break-Point 2: ", brkPt1, True, brkPt2) Then

                            'Push Points to Curve
                            Dim SplitPoints As New Point3dCollection
                            ' GetPoint returns UCS coordinates, so both points are transformed to
                            ' world coordinates before being projected onto the curve.
                            Dim ClosePnt1 As Point3d = curveObj.GetClosestPointTo(brkPt1.TransformBy(AcadDocED.CurrentUserCoordinateSystem), False)
                            Dim ClosePnt2 As Point3d = curveObj.GetClosestPointTo(brkPt2.TransformBy(AcadDocED.CurrentUserCoordinateSystem), False)

                            ' The split points are passed in order of distance along the curve,
                            ' whichever point the user picked first.
                            If curveObj.GetDistAtPoint(ClosePnt1) > curveObj.GetDistAtPoint(ClosePnt2) Then
                                SplitPoints.Add(ClosePnt2)
                                SplitPoints.Add(ClosePnt1)
                            Else
                                SplitPoints.Add(ClosePnt1)
                                SplitPoints.Add(ClosePnt2)
                            End If

                            ' The last two arguments are 0.0001 and a thousandth of the curve
                            ' length, for example 2 for a curve 2000 units long.
                            Dim brkObjects As DBObjectCollection = getSplitCurves(trAct, AcadDoc, curveObj, SplitPoints, 0.0001, curveObj.GetDistanceAtParameter(curveObj.EndParam) / 1000)

                            Debug.Print("")
                            'Create New objects
                            Dim blTR As BlockTableRecord = DirectCast(trAct.GetObject(curveObj.BlockId, OpenMode.ForWrite), BlockTableRecord)
                            If brkObjects.Count > 0 Then
                                Dim brkCurve1 As Curve = DirectCast(brkObjects(0), Curve)
                                ' Zero-length pieces, for example when a break point lies on an
                                ' end, aren't added to the drawing.
                                If brkCurve1.GetDistanceAtParameter(brkCurve1.EndParam) > 0 Then
                                    transferProperties(curveObj, brkCurve1)
                                    blTR.AppendEntity(brkCurve1)
                                    trAct.AddNewlyCreatedDBObject(brkCurve1, True)

                                    brkCurve1.XData = curveObj.XData

                                    'Extensiondictionary
                                    OPCADTools.transferExtensionDictionary(trAct, curveObj, brkCurve1)
                                End If
                            End If

                            If brkObjects.Count > 1 Then
                                Dim brkCurve2 As Curve = DirectCast(brkObjects(1), Curve)
                                ' With three pieces, the middle one lies between the break points
                                ' and is disposed instead of added, leaving a gap. With exactly
                                ' two pieces, both are kept.
                                If brkObjects.Count > 2 Then
                                    brkCurve2.Dispose()
                                    brkCurve2 = Nothing
                                Else
                                    If brkCurve2.GetDistanceAtParameter(brkCurve2.EndParam) > 0 Then
                                        transferProperties(curveObj, brkCurve2)
                                        blTR.AppendEntity(brkCurve2)
                                        trAct.AddNewlyCreatedDBObject(brkCurve2, True)

                                        brkCurve2.XData = curveObj.XData

                                        'Extensiondictionary
                                        OPCADTools.transferExtensionDictionary(trAct, curveObj, brkCurve2)
                                    End If
                                End If
                            End If


                            If brkObjects.Count > 2 Then
                                Dim brkCurve3 As Curve = DirectCast(brkObjects(2), Curve)

                                If brkCurve3.GetDistanceAtParameter(brkCurve3.EndParam) > 0 Then
                                    transferProperties(curveObj, brkCurve3)
                                    blTR.AppendEntity(brkCurve3)
                                    trAct.AddNewlyCreatedDBObject(brkCurve3, True)

                                    brkCurve3.XData = curveObj.XData

                                    'Extensiondictionary
                                    OPCADTools.transferExtensionDictionary(trAct, curveObj, brkCurve3)

                                End If
                            End If

                            'Delete Old CurveObj
                            If Not curveObj.IsWriteEnabled Then curveObj.UpgradeOpen()
                            ' The original is erased only after the pieces were added, and the
                            ' commit makes this break final.
                            curveObj.Erase()
                            trAct.Commit()
                        Else
                            AcSendMessage("No second point selected, function cancelled.", True, False, True)
                        End If
                    Else
                        AcSendMessage("No break-point selected, function cancelled.", True, False, True)
                    End If
                    If trAct IsNot Nothing Then trAct.Dispose()
                Else
                    Exit While
                End If
            End While
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error orrcured during BreakCurveObject.", "TORTERIO.TalriVan.ObjectProperties_LTG.breakCurveObject", ex)
        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If

            If acaddocLock IsNot Nothing Then
                acaddocLock.Dispose()
                acaddocLock = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Prompts for a point with Enter allowed. OK stores the picked point; Enter stores
    ''' RetPointForRETURN only when AllowRETURN is set. Escape, any other status and any exception
    ''' return False and leave RetPoint as it was.
    ''' </summary>
    Private Shared Function getPoint(ByRef AcadDocED As Editor, ByVal MsgStr As String, ByRef RetPointForRETURN As Point3d, ByVal AllowRETURN As Boolean, ByRef RetPoint As Point3d) As Boolean
        Dim PromptPoint As PromptPointOptions
        Dim PromptPointResult As PromptPointResult
        Dim blnRetVal As Boolean = False

        'First Point
        Try
            PromptPoint = New PromptPointOptions(vbCr & MsgStr)
            PromptPoint.AllowNone = True

            'get user single point
            PromptPointResult = AcadDocED.GetPoint(PromptPoint)
            If PromptPointResult.Status = PromptStatus.OK Then
                RetPoint = PromptPointResult.Value
                blnRetVal = True
            ElseIf PromptPointResult.Status = PromptStatus.None Then
                If AllowRETURN Then
                    RetPoint = RetPointForRETURN
                    blnRetVal = True
                Else
                    blnRetVal = False
                End If
            Else
                blnRetVal = False
            End If

        Catch ex As Exception

        End Try


        Return blnRetVal
    End Function
    ''' <summary>
    ''' Copies display properties only; XData, extension dictionary and geometry are handled by the
    ''' caller.
    ''' </summary>
    Private Sub transferProperties(ByRef SourceObj As Entity, ByRef DestObj As Entity)
        If Not DestObj.IsWriteEnabled Then DestObj.UpgradeOpen()
        DestObj.LayerId = SourceObj.LayerId
        DestObj.Color = SourceObj.Color
        DestObj.LineWeight = SourceObj.LineWeight

        DestObj.LinetypeId = SourceObj.LinetypeId
        DestObj.LinetypeScale = SourceObj.LinetypeScale
    End Sub


    ''' <summary>
    ''' Copies the pipe values of one picked curve into attributes of blocks picked in repeated
    ''' rounds. Each property name is matched in upper case to an attribute tag, for example
    ''' POE_LINE_ID to an attribute tagged POE_LINE_ID. It runs only when no command is active and
    ''' the document isn't already locked.
    ''' </summary>
    Public Sub transferLineATTtoBlockAtt()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocED As Editor = Nothing
        Dim acaddocLock As DocumentLock = Nothing
        Dim trAct As Transaction = Nothing

        Try
            AcadDoc = AcadDocument_Current
            AcadDocED = AcadDoc.Editor

            If AcadDoc.CommandInProgress = "" AndAlso (AcadDoc.LockMode = DocumentLockMode.None OrElse AcadDoc.LockMode = DocumentLockMode.NotLocked) Then
                acaddocLock = AcadDoc.LockDocument

                ' The first round of blocks reuses this open-close transaction. After each round
                ' it is disposed, and later rounds start a regular transaction.
                trAct = AcadDoc.Database.TransactionManager.StartOpenCloseTransaction

                'Select Line
                Dim curveObj As Curve = selectSingleCurve(trAct, AcadDoc, "Select Lines/Polylines get Values from: ", OpenMode.ForRead, False)
                If curveObj IsNot Nothing Then

                    'get linedata
                    Dim objID As ObjectId = curveObj.ObjectId
                    Dim LtgObj As Object = getDataFromObject(objID, trAct, OPModules.getOPModuleItem(Me.GetType()))


                    ' A curve without pipe data of this module yields no object, and the command
                    ' ends without a message.
                    If LtgObj IsNot Nothing AndAlso TypeOf LtgObj Is ObjectProperties_LTG Then
                        Dim BlRef As BlockReference
                        Dim anyAttributeWritten As Boolean = False

                        While True
                            ' Each round asks for blocks again; an empty or cancelled selection
                            ' ends the loop.
                            Dim selSet As SelectionSet = getSelectionSet_ByObjectType(AcadDocED, "INSERT", "*", True, True, "Select Blocks to update Attributes: ")
                            If selSet IsNot Nothing AndAlso selSet.Count > 0 Then
                                For Each blockObjID As ObjectId In selSet.GetObjectIds
                                    'Start Transaction
                                    If trAct Is Nothing Then
                                        trAct = AcadDoc.Database.TransactionManager.StartTransaction
                                    End If
                                    BlRef = TryCast(trAct.GetObject(blockObjID, OpenMode.ForRead), BlockReference)
                                    If BlRef IsNot Nothing AndAlso BlRef.AttributeCollection IsNot Nothing Then

                                        'Get all Properties and their data
                                        For Each xProp As System.ComponentModel.PropertyDescriptor In System.ComponentModel.TypeDescriptor.GetProperties(LtgObj)
                                            If OPCADTools.isBrowsable(xProp) Then
                                                Dim currAtt As AttributeReference = BlockRefGetAttRef(trAct, BlRef.AttributeCollection, xProp.Name.ToUpper, OpenMode.ForWrite)
                                                If currAtt IsNot Nothing Then
                                                    Dim LtgObjvalue As Object = xProp.GetValue(LtgObj) 'Get Value from object to export
                                                    Dim LstVal As String = ""
                                                    If LtgObjvalue IsNot Nothing Then LstVal = LtgObjvalue.ToString
                                                    ' Only changed attributes are written and redrawn. A
                                                    ' round in which every value already matched
                                                    ' therefore reports that the blocks have no
                                                    ' attributes, and commits nothing.
                                                    If currAtt.TextString <> LstVal Then
                                                        currAtt.TextString = LstVal
                                                        currAtt.Draw()
                                                        anyAttributeWritten = True
                                                    End If
                                                End If
                                            End If
                                        Next

                                    End If
                                Next
                                If anyAttributeWritten Then
                                    trAct.Commit()
                                Else
                                    AcSendMessage("Selected Blocks do not contain Attributes.", True, False, True)
                                End If

                                'disposing transaction, so a new one can be stared
                                trAct.Dispose()
                                trAct = Nothing
                            Else
                                Exit While
                            End If
                        End While
                    End If
                End If
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error orrcured during BreakCurveObject.", "TORTERIO.TalriVan.ObjectProperties_LTG.breakCurveObject", ex)
        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If

            If acaddocLock IsNot Nothing Then
                acaddocLock.Dispose()
                acaddocLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Selects every pipe curve and block insertion whose size, line ID and pipe class equal those
    ''' of the starting objects. The starting objects are the pickfirst selection, or a single
    ''' prompted pipe when nothing is preselected. Their keys are registered first; then all pipe
    ''' objects and all model-space insertions are added only when their key is already registered.
    ''' </summary>
    Public Sub selectObjectsFromLtgProperties()
        Dim AcadDoc As Document = Nothing
        Dim AcadDocED As Editor = Nothing
        Dim acaddocLock As DocumentLock = Nothing
        Dim trAct As Transaction = Nothing

        ' Clears keys left over from a previous run, because the index is shared.
        selectObjectsFromLtgProperties_PropItem.resetCollections()

        Try
            AcadDoc = AcadDocument_Current
            AcadDocED = AcadDoc.Editor
            acaddocLock = AcadDoc.LockDocument

            trAct = AcadDoc.Database.TransactionManager.StartTransaction

            'Select Found all selected matching objects
            Dim objIDCollOPGEOMs As ObjectIdCollection = Nothing
            ' SelectImplied returns the objects that were selected before the command started.
            Dim psrOPGEOM As PromptSelectionResult = AcadDocED.SelectImplied()
            If psrOPGEOM IsNot Nothing AndAlso psrOPGEOM.Status = PromptStatus.OK AndAlso psrOPGEOM.Value.Count > 0 Then
                'one or more objects selected
                objIDCollOPGEOMs = New ObjectIdCollection(psrOPGEOM.Value.GetObjectIds)
            Else
                'No object selected, get 1 object to be used as mask
                Dim perOPGEOM As PromptEntityResult = OPCADTools.OPSelectSingle_OPModule(AcadDocED, Me.OPModuleItem, "Select a pipe/line: ",
                                                                            "This was not a valid pipe/line.", TORTERIOTools.TORTERIOMessaging.MsgTypes.fEvents)
                If perOPGEOM IsNot Nothing AndAlso perOPGEOM.Status = PromptStatus.OK AndAlso perOPGEOM.ObjectId.IsValid Then
                    objIDCollOPGEOMs = New ObjectIdCollection
                    objIDCollOPGEOMs.Add(perOPGEOM.ObjectId)
                Else
                    AcSendMessage("No valid pipe/line selected, function cancelled.", True, False, True)
                End If
            End If


            If objIDCollOPGEOMs IsNot Nothing AndAlso objIDCollOPGEOMs.Count > 0 Then

                For Each OpGeomObjID As ObjectId In objIDCollOPGEOMs
                    ' Seeding pass: every starting object registers its key. Objects of other
                    ' types, or blocks missing one of the three attributes, add nothing.
                    selectObjectsFromLtgProperties_PropItem.addItem(trAct, OpGeomObjID, Me.OPModuleItem, False)
                Next

                ' False when no starting object produced a key, for example a preselection holding
                ' only unrelated entities.
                If selectObjectsFromLtgProperties_PropItem.isValid Then
                    'Get Current POE_LINE_IDs (Data from single selected OP-Object)
                    'Find all OPGEOM-Objects (only lines)

                    objIDCollOPGEOMs = OPCADTools.OPSelection_OPModule_Geom(AcadDocED, Me.OPModuleItem, False, "", TORTERIOTools.TORTERIOMessaging.MsgTypes.fEvents)

                    'Check individual hits and update searchLists
                    If objIDCollOPGEOMs IsNot Nothing Then
                        For Each OpGeomObjID As ObjectId In objIDCollOPGEOMs
                            ' Matching pass: only objects whose key already exists are added.
                            ' Starting objects come up again, but the duplicate-id check keeps
                            ' them once.
                            selectObjectsFromLtgProperties_PropItem.addItem(trAct, OpGeomObjID, Me.OPModuleItem, True)
                        Next
                    End If

                    'Find all INSERT(only block-insert (MtoBlocks)
                    For Each BlObjID As ObjectId In getModelSpace(trAct, AcadDoc.Database, OpenMode.ForRead)
                        ' Only INSERT entities in model space are checked; insertions nested
                        ' inside other blocks or in paper space are not.
                        If BlObjID.IsValid AndAlso Not BlObjID.IsErased AndAlso BlObjID.ObjectClass.DxfName = "INSERT" Then
                            'Check individual hits and update searchLists
                            selectObjectsFromLtgProperties_PropItem.addItem(trAct, BlObjID, Me.OPModuleItem, True)
                        End If
                    Next

                    ' The read transaction is closed before the editor selection is changed.
                    trAct.Dispose()
                    trAct = Nothing

                    selectObjectsFromLtgProperties_PropItem.selectInEditor(AcadDocED)
                Else
                    MessageAdd("Error: no LTG-Objects selected", "TORTERIO.TalriVan.ObjectProperties_LTG.selectObjectsFromLtgProperties")
                End If
            End If


        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error orrcured during BreakCurveObject.", "TORTERIO.TalriVan.ObjectProperties_LTG.selectObjectsFromLtgProperties", ex)
        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If

            If acaddocLock IsNot Nothing Then
                acaddocLock.Dispose()
                acaddocLock = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Key index for selectObjectsFromLtgProperties. Each item holds one size, line ID and pipe
    ''' class, plus the ids of every object found with that combination. All items live in the
    ''' Shared sorted list, so the index survives between calls until resetCollections clears it.
    ''' </summary>
    Friend Class selectObjectsFromLtgProperties_PropItem
        Private pPOE_DN As String
        Private pPOE_LINE_ID As String
        Private pPOE_PIPE_CLASS As String
        Private pObjIDs As ObjectIdCollection = Nothing
        Private Const pKeySeparator As String = "|"

        ''' <summary>
        ''' Shared state: Nothing until the first addItem, and Nothing again after resetCollections.
        ''' </summary>
        Private Shared pselLtgProperties As SortedList(Of String, selectObjectsFromLtgProperties_PropItem) = Nothing

        Private Sub New(ByVal DN As String, ByVal LINE_ID As String, ByVal PIPE_CLASS As String, ByVal ObjID As ObjectId)
            pPOE_DN = DN
            pPOE_LINE_ID = LINE_ID
            pPOE_PIPE_CLASS = PIPE_CLASS
            pObjIDs = New ObjectIdCollection
            pObjIDs.Add(ObjID)
        End Sub

        Friend Shared Sub resetCollections()
            If pselLtgProperties IsNot Nothing Then
                pselLtgProperties.Clear()
                pselLtgProperties = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Registers ObjID under its key. An existing key just gains the id, once only; an unknown
        ''' key is created only when addOnlyIfPropsMatching is False. Returns True when the id was
        ''' stored or was already present.
        ''' </summary>
        Private Shared Function addItem(ByVal DN As String, ByVal LINE_ID As String, ByVal PIPE_CLASS As String, ByRef ObjID As ObjectId, ByVal addOnlyIfPropsMatching As Boolean) As Boolean
            Dim retVal As Boolean = False
            If pselLtgProperties Is Nothing Then pselLtgProperties = New SortedList(Of String, selectObjectsFromLtgProperties_PropItem)

            'Check if object exists with same KEYPROPERTIES add if not
            Dim KeyOP As String = getKey(DN, LINE_ID, PIPE_CLASS)

            If pselLtgProperties.ContainsKey(KeyOP) Then
                'retrieve object and  add AcadObject ObjectID if not already contained
                Dim tmpObj As selectObjectsFromLtgProperties_PropItem = pselLtgProperties.Item(KeyOP)
                If Not tmpObj.pObjIDs.Contains(ObjID) Then tmpObj.pObjIDs.Add(ObjID)
                retVal = True
            ElseIf Not addOnlyIfPropsMatching Then
                Dim tmpOP As New selectObjectsFromLtgProperties_PropItem(DN, LINE_ID, PIPE_CLASS, ObjID)
                pselLtgProperties.Add(KeyOP, tmpOP)
                retVal = True
            End If

            Return retVal
        End Function
        ''' <summary>
        ''' Reads the key values of one object, either from the POE_DN, POE_LINE_ID and
        ''' POE_PIPE_CLASS attributes of a block, which must all exist, or from the pipe data of a
        ''' curve. Other object types and blocks missing any of the three attributes are ignored and
        ''' return False. Errors are logged with the object's handle.
        ''' </summary>
        Friend Shared Function addItem(ByRef TrAct As Transaction, ByRef ObjID As ObjectId, ByRef OPModuleItem As OPModules.OPModuleItem, ByVal addOnlyIfPropsMatching As Boolean) As Boolean
            Dim retVal As Boolean = False
            Dim DN As String = ""
            Dim LINE_ID As String = ""
            Dim PIPE_CLASS As String = ""
            'get All Poperties form each object and :
            '- load filter with items matching datasearchitem
            '- load searchlist with all items (first search)

            Try
                Dim ObjAcadDB As DBObject = TrAct.GetObject(ObjID, OpenMode.ForRead)
                If TypeOf (ObjAcadDB) Is BlockReference Then
                    'get Values form MtoBlock or PipeBlock
                    Dim OpGeomBL As BlockReference = DirectCast(ObjAcadDB, BlockReference)

                    ' LoadIfCompleteRec turns False at the first missing attribute and skips the
                    ' remaining reads.
                    Dim LoadIfCompleteRec As Boolean = True
                    Dim attRef As AttributeReference

                    'DN
                    If LoadIfCompleteRec Then
                        attRef = BlockRefGetAttRef(TrAct, OpGeomBL.AttributeCollection, "POE_DN", OpenMode.ForRead)
                        If attRef IsNot Nothing Then
                            DN = attRef.TextString
                        Else
                            LoadIfCompleteRec = False
                        End If
                    End If

                    'LINE_ID
                    If LoadIfCompleteRec Then
                        attRef = BlockRefGetAttRef(TrAct, OpGeomBL.AttributeCollection, "POE_LINE_ID", OpenMode.ForRead)
                        If attRef IsNot Nothing Then
                            LINE_ID = attRef.TextString
                        Else
                            LoadIfCompleteRec = False
                        End If
                    End If

                    'PIPE_CLASS
                    If LoadIfCompleteRec Then
                        attRef = BlockRefGetAttRef(TrAct, OpGeomBL.AttributeCollection, "POE_PIPE_CLASS", OpenMode.ForRead)
                        If attRef IsNot Nothing Then
                            PIPE_CLASS = attRef.TextString
                        Else
                            LoadIfCompleteRec = False
                        End If
                    End If

                    If LoadIfCompleteRec Then retVal = addItem(DN, LINE_ID, PIPE_CLASS, ObjID, addOnlyIfPropsMatching)
                ElseIf TypeOf (ObjAcadDB) Is Curve Then
                    'get Values form PipeGeometryLine
                    Dim LtgObj As ObjectProperties_LTG = DirectCast(getDataFromObject(ObjID, TrAct, OPModuleItem), ObjectProperties_LTG)
                    If LtgObj IsNot Nothing Then
                        ' For curves, the computed POE_LINE_ID is used, so a block matches a pipe
                        ' when its POE_LINE_ID attribute holds the joined ID, such as W-10-A-001.
                        retVal = addItem(LtgObj.POE_DN, LtgObj.POE_LINE_ID, LtgObj.POE_PIPE_CLASS, ObjID, addOnlyIfPropsMatching)
                    End If
                Else
                    'ignore
                End If

            Catch ex As Exception
                Dim dbgObjectInfo As String = " (Handle: unknown)."
                If ObjID.IsValid Then dbgObjectInfo = " (Handle: &h" & Hex(ObjID.Handle.Value) & ")."
                MessageAdd("Error getting info 'TalriVan' from object" & dbgObjectInfo, "TORTERIO.TalriVan.ObjectProperties_LTG.selectObjectsFromLtgProperties_PropItem.addItem", ex)
            End Try

            Return retVal
        End Function
        Friend Shared Function isValid() As Boolean
            ' True once at least one key has been registered since the last reset.
            Return pselLtgProperties IsNot Nothing AndAlso pselLtgProperties.Count > 0
        End Function

        ''' <summary>
        ''' Flattens all stored ids into one array and makes it the pickfirst selection. It must
        ''' only run after isValid returned True, because pselLtgProperties is otherwise Nothing.
        ''' </summary>
        Friend Shared Sub selectInEditor(ByRef AcadDocED As Editor)
            Dim ObjIDSel As New ObjectIdCollection
            For Each ObjIDColl As selectObjectsFromLtgProperties_PropItem In pselLtgProperties.Values
                For Each ObjID As ObjectId In ObjIDColl.pObjIDs
                    ObjIDSel.Add(ObjID)
                Next
            Next

            ' The array is sized from the collected count, so ids that occur under two keys would
            ' appear twice.
            Dim SelObjIds(ObjIDSel.Count - 1) As ObjectId
            ObjIDSel.CopyTo(SelObjIds, 0)

            AcadDocED.SetImpliedSelection(SelObjIds)
            AcadDocED.UpdateScreen()
        End Sub

        ''' <summary>
        ''' Trimmed, upper-case parts joined with |, so 100, w-10-a-001 and c1 give
        ''' 100|W-10-A-001|C1. Differences in case or in surrounding spaces therefore don't separate
        ''' items.
        ''' </summary>
        Friend Shared Function getKey(ByVal DN As String, ByVal LINE_ID As String, ByVal PIPE_CLASS As String) As String
            Return DN.Trim.ToUpper & pKeySeparator & LINE_ID.Trim.ToUpper & pKeySeparator & PIPE_CLASS.Trim.ToUpper
        End Function
    End Class

End Class
