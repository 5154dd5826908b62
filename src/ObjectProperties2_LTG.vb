Imports System.ComponentModel
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOObjectProperties_BASE
Imports TORTERIOPropGridTools

<Serializable>
Partial Public Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase

#Region "private Konstanten und Variablen"
    ''' <summary>
    ''' Fixed row numbers for the first layout: the header row is 10 and data starts at row 13,
    ''' which leaves rows 11 and 12 between them.
    ''' </summary>
    Private Const cXLSHeaderRow As Integer = 10
    Private Const cXLSStartRow As Integer = 13
    ''' <summary>
    ''' The second layout uses its own, smaller row numbers: header row 8 and data from row 10, so
    ''' one row lies between them.
    ''' </summary>
    Private Const cXLS2HeaderRow As Integer = 8
    Private Const cXLS2StartRow As Integer = 10
    Private Const cXLS2AttNameHandle As String = "POE_SOURCELINE_HANDLE"
    ''' <summary>
    ''' The block-handle column 45 and the file-name column 44 are adjacent in the second layout,
    ''' with the file name first.
    ''' </summary>
    Private Const cXLS2BlockHandleColumn As Integer = 45
    Private Const cXLS2FilenameColumn As Integer = 44

    'für LineID
    Private pSep As String = "-"


#End Region

#Region "Eigenschaften Modul"
    ''' <summary>
    ''' Only LayerName gets a starting value here. The other String properties start as Nothing,
    ''' which matters for SortKey and SortKeyWithSize because they call Trim and ToUpper on them.
    ''' </summary>
    Public Sub New()
        ' LayerName starts as an empty string rather than Nothing.
        LayerName = ""
    End Sub
    ''' <summary>
    ''' Name, DisplayName, GroupName and ID are fixed literals that override the base class, so
    ''' every instance reports the same module identity.
    ''' </summary>
    Public Overrides ReadOnly Property OPModule_Name() As String
        Get
            Return "TORTERIO_ObjectProperties_V2_DALVOVO_PIPE"
        End Get
    End Property

    Public Overrides ReadOnly Property OPModule_DisplayName() As String
        Get
            Return "OP DALVOVO PIPE V2"
        End Get
    End Property

    Public Overrides ReadOnly Property OPModule_GroupName() As String
        Get
            Return "OP DALVOVO"
        End Get
    End Property

    Public Overrides ReadOnly Property OPModule_Description() As String
        Get
            ' The description is built from GroupName and Name, so it follows any change to those
            ' two.
            Return "Module " & Me.OPModule_GroupName & ":" & Me.OPModule_Name & " gives the option to save pipeline values to CAD geometry objects."
        End Get
    End Property

    ''' <summary>
    ''' The ID is returned as the text "5802", not as a number, so it must be compared as a string.
    ''' </summary>
    Public Overrides ReadOnly Property OPModule_ID() As String
        Get
            Return "5802"
        End Get
    End Property
#End Region

#Region "Eigenschaften LINE"

    ''' <summary>
    ''' This value is computed and read-only, so nothing is stored for it. It changes whenever
    ''' FLUID, UNIT, SECTION or NO changes. Its display position is 1, and the editable properties
    ''' below continue the sequence up to 23.
    ''' </summary>
    <BrowsableAttribute(True),
    TORTERIOSortedDisplayName("LINE_ID", 1, 48),
    TORTERIOSortedCategory("PIPE Properties", 1, 12)>
    Public ReadOnly Property POE_LINE_ID() As String
        Get
            ' VB string concatenation treats Nothing as empty, so this never throws. It keeps
            ' surrounding spaces untrimmed, for example "W-10-A-001".
            Return POE_FLUID & pSep & POE_UNIT & pSep & POE_SECTION & pSep & POE_NO
        End Get
    End Property

    ''' <summary>
    ''' Unlike POE_LINE_ID, each part is trimmed here. For example, FLUID " W ", UNIT "10", SECTION
    ''' "A" and NO "001" give "W-10-A-001". All four parts must be set beforehand, because calling
    ''' Trim on Nothing throws.
    ''' </summary>
    <BrowsableAttribute(False)>
    Private ReadOnly Property SortKey() As String
        Get
            Dim mySortKey As String = ""

            ' This assignment replaces the empty starting value, so the key always begins with the
            ' trimmed fluid code.
            mySortKey = POE_FLUID.Trim
            mySortKey &= pSep & POE_UNIT.Trim
            mySortKey &= pSep & POE_SECTION.Trim
            mySortKey &= pSep & POE_NO.Trim

            Return mySortKey
        End Get
    End Property

    ''' <summary>
    ''' This is SortKey plus an inverted, zero-padded size suffix, so entries of one line sort
    ''' together, largest size first.
    ''' </summary>
    <BrowsableAttribute(False)>
    Private ReadOnly Property SortKeyWithSize() As String
        Get
            ' SortKeyWithSize inherits SortKey's requirement that all four parts are set. POE_DN
            ' must also be set, because ToUpper is called on it.
            Dim mySortKey As String = ""
            Dim mySize As Double

            ' The size part is appended after the plain key, so two objects on the same line
            ' compare equal up to the size suffix and are then ordered by size alone.
            mySortKey = SortKey
            ' DN is upper-cased and every "X" becomes "0" before getDNSort. Subtracting from 10000
            ' reverses the order, so larger sizes sort first in an ascending string sort. For
            ' example, a getDNSort result of 150 gives 9850, formatted as "09850.000".
            mySize = 10000 - getDNSort(Replace(POE_DN.ToUpper, "X", "0"))
            ' The fixed-width "00000.000" format keeps string order equal to numeric order only
            ' while the value stays between 0 and 99999.999. A getDNSort result above 10000 gives
            ' a negative value with a leading "-", which sorts out of place.
            mySortKey &= pSep & Format(mySize, "00000.000")

            Return mySortKey
        End Get
    End Property

    ''' <summary>
    ''' POE_DN is an auto-property whose raw text is shown in the grid. SortKeyWithSize reads it
    ''' only after upper-casing it and replacing every X with 0.
    ''' </summary>
    <BrowsableAttribute(True),
    TORTERIOSortedDisplayName("DN", 2, 48),
    TORTERIOSortedCategory("PIPE Properties", 1, 12),
    Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
    TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_DN() As String


    ''' <summary>
    ''' The fluid code is the first part of POE_LINE_ID and of both sort keys, so editing it
    ''' regroups the object under another line.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Fluid Code", 3, 48),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_FLUID() As String

    ''' <summary>
    ''' The unit is the second part of the line ID and of the sort keys.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Unit", 4, 48),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_UNIT() As String

    ''' <summary>
    ''' The section is the third part of the line ID and of the sort keys.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Section", 5, 48),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_SECTION() As String


    ''' <summary>
    ''' The sequence number is the last part of the line ID. It is kept as text, so "001" and "1"
    ''' give different keys.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Seq. No.", 6, 48),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_NO() As String

    ''' <summary>
    ''' The pipe class is stored and shown only; it is not part of the line ID or of either sort
    ''' key.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Pipe Class", 7, 48),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_PIPE_CLASS() As String


    ''' <summary>
    ''' The insulation type and thickness both share the first category, "PIPE Properties", with the
    ''' line-identity values.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Insul. Type", 8, 48),
     Description("Insulation type"),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_INSUL_TYPE() As String


    ''' <summary>
    ''' The thickness is kept as a string, so units or non-numeric entries are not checked here.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Insul. Thickn.", 9, 48),
     Description("Insulation thickness"),
     TORTERIOSortedCategory("PIPE Properties", 1, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_INSUL_THK() As String

    ''' <summary>
    ''' This property opens the second category, "PIPE Div1", which holds the PID number and the
    ''' from and to endpoints.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("PID No.", 10, 48),
     TORTERIOSortedCategory("PIPE Div1", 2, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_PID() As String


    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("from", 11, 48),
     TORTERIOSortedCategory("PIPE Div1", 2, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_FROM() As String

    ''' <summary>
    ''' The from and to values are independent strings; nothing here checks that they differ or that
    ''' they are set.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("to", 12, 48),
     TORTERIOSortedCategory("PIPE Div1", 2, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_TO() As String

    ''' <summary>
    ''' This property is hidden from the property grid and is set only internally.
    ''' </summary>
    <BrowsableAttribute(False)>
    Private Property LayerName() As String

    ''' <summary>
    ''' This property opens the third category, "PIPE Heat Tracing". It holds the heating type, the
    ''' holding temperature and the tracing quantity.
    ''' </summary>
    <BrowsableAttribute(True),
    TORTERIOSortedDisplayName("Heating Type", 13, 48),
    TORTERIOSortedCategory("PIPE Heat Tracing", 3, 12),
    Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
    TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_HEATTRAC_HeatingType() As String


    ''' <summary>
    ''' Nothing means no holding temperature has been entered, which is distinct from 0 °C.
    ''' </summary>
    <BrowsableAttribute(True),
        TORTERIOSortedDisplayName("Holding Temp. [°C]", 14, 48),
        TORTERIOSortedCategory("PIPE Heat Tracing", 3, 12),
        Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
        TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_HEATTRAC_HoldTemp() As Double?


    ''' <summary>
    ''' The tracing quantity is kept as text, unlike the holding temperature above it, which is a
    ''' Double?.
    ''' </summary>
    <BrowsableAttribute(True),
        TORTERIOSortedDisplayName("NTS Trac.Quant.Pipe.", 15, 48),
        TORTERIOSortedCategory("PIPE Heat Tracing", 3, 12),
        Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
        TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_HEATTRAC_NPSTracQuantPipe() As String

    ''' <summary>
    ''' This property opens the fourth category, "PIPE Div2", which holds the paint system through
    ''' the density at positions 16 to 22.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Paint Syst.", 16, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_PaintSyst() As String

    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Fluid Name", 17, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_FluidName() As String

    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Operation", 18, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_Operation() As String

    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Phase", 19, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_Phase() As String

    ''' <summary>
    ''' The flow value and its unit are two separate strings, so any conversion between units
    ''' happens outside this class.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Flow", 20, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_Flow() As String

    ''' <summary>
    ''' The flow unit is free text and is not matched against a fixed list here.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Flow Unit", 21, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_FlowUnit() As String

    ''' <summary>
    ''' Nothing means no density has been entered, which is distinct from 0.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Density [kg/m³]", 22, 48),
     TORTERIOSortedCategory("PIPE Div2", 4, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_Div2_Density() As Double?

    ''' <summary>
    ''' Unlike the other temperature and density values, this one is a free string rather than
    ''' Double?, so it is not checked as a number here.
    ''' </summary>
    <BrowsableAttribute(True),
     TORTERIOSortedDisplayName("Design min [°C]", 23, 48),
     TORTERIOSortedCategory("PIPE Temperature Data", 5, 12),
     Editor(GetType(TORTERIOEditorMOBJ), GetType(Drawing.Design.UITypeEditor)),
     TypeConverter(GetType(TORTERIOTypeConverterMOBJ))>
    Public Property POE_TempData_DesignTempMin() As String


#End Region


End Class
