' Holds the pipe line-list data of this object-properties class and the settings and toolbar
' functions that go with it. Temperature, pressure, material, testing, classification and Div5
' values each sit in a private field behind a property that the property grid shows under its own
' category and display order. resetToDefaults clears these values along with the identification,
' heat-tracing and Div2 properties the class also carries. The label-block overrides read and
' write application settings, saving on each accepted assignment. OPUserDefFunctions fills the
' base dictionary of toolbar functions when the base property still returns Nothing, then hands
' that dictionary back.
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIOObjectProperties_BASE

Imports ACAD_ENT_CLASS.acad_entity_class
Imports ACAD_ENT_CLASS.helper_class_AcadConn
Imports TORTERIO_ENT_LIB.TORTERIO_EntityNew_Class
Imports TORTERIO_ENT_LIB.helper_class_TORTERIOEntity
Imports TORTERIO_ENT_LIB.enumerations_TORTERIOEntity

Imports IDO = TORTERIOObjectProperties_BASE.IronDataObjects
Imports IVP = TORTERIOObjectProperties_BASE.TORTERIOViewProject
Imports HLP = TORTERIOObjectProperties_BASE.helper_class_OPModules

Partial Public Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase

    ''' <summary>
    ''' Temperature and pressure values are stored as String, not as numbers, so any unit text or
    ''' blank a user types is kept as entered. resetToDefaults sets these to Nothing, while the
    ''' other text fields here are set to "".
    ''' </summary>
    Private _POE_TempData_DesignTempMax, _POE_TempData_OperatingTempMin, _POE_TempData_OperatingTempNorm, _POE_TempData_OperatingTempMax, _POE_PressureData_DesignPressureMin, _POE_PressureData_DesignPressureMax, _POE_PressureData_OperatingPressureMin, _POE_PressureData_OperatingPressureNorm, _POE_PressureData_OperatingPressureMax, _POE_Div3_BaseMaterial, _POE_Div3_StressCat, _POE_Div3_StressSystemNumber, _POE_TestingParam_Medium, _POE_TestingParam_PWHT, _POE_Div4_FluidGroup, _POE_Classification_DGVOCat, _POE_Classification_ModuleOrInspect, _POE_Div5_IsoDwgNo, _POE_Div5_Remarks, _POE_Div5_PressureTestSystem, _POE_Div5_IsblOsbl As String
    ''' <summary>
    ''' These four values are numeric and nullable: Nothing means no value was entered, which is
    ''' distinct from 0.0.
    ''' </summary>
    Private _POE_Div3_CorrAllowed, _POE_TestingParam_Pressure, _POE_TestingParam_NDT, _POE_Div4_SizeMDesignPressure As Nullable(Of Double)

#Region "Design max [°C]"

    ''' <summary>
    ''' Browsable(True) makes the property visible in a property grid. Every property in this part
    ''' uses the same editor and type-converter pair, so the grid edits them all the same way. The
    ''' second display-name argument rises by one per property, from 24 here to 48 on the last one,
    ''' and the category's second argument rises from 5 to 11 with 12 fixed. A new property must fit
    ''' into these sequences so the grid keeps its order.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Design max [°C]", 24, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Temperature Data", 5, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TempData_DesignTempMax() As String
        Get
            ' Returns the field as stored: an unset value reads as Nothing, not "".
            Return _POE_TempData_DesignTempMax
        End Get
        Set(ByVal Value As String)
            ' No trimming, parsing or range check is done, so any string, including Nothing or
            ' non-numeric text, is stored unchanged.
            _POE_TempData_DesignTempMax = Value
        End Set
    End Property

#End Region

#Region "Operating min [°C]"

    ''' <summary>
    ''' Same category and category order (5) as Design max, so the two appear in one group, ordered
    ''' 24 then 25.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Operating min [°C]", 25, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Temperature Data", 5, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TempData_OperatingTempMin() As String
        Get
            Return _POE_TempData_OperatingTempMin
        End Get
        Set(ByVal Value As String)
            _POE_TempData_OperatingTempMin = Value
        End Set
    End Property

#End Region

#Region "Operating norm.[°C]"

    ''' <summary>
    ''' Display order 26 puts the normal operating temperature between its minimum (25) and maximum
    ''' (27).
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Operating norm.[°C]", 26, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Temperature Data", 5, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TempData_OperatingTempNorm() As String
        Get
            Return _POE_TempData_OperatingTempNorm
        End Get
        Set(ByVal Value As String)
            _POE_TempData_OperatingTempNorm = Value
        End Set
    End Property

#End Region

#Region "Operating max [°C]"

    ''' <summary>
    ''' Operating max ends the temperature group at order 27; the pressure group starts at 28.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Operating max [°C]", 27, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Temperature Data", 5, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TempData_OperatingTempMax() As String
        Get
            Return _POE_TempData_OperatingTempMax
        End Get
        Set(ByVal Value As String)
            _POE_TempData_OperatingTempMax = Value
        End Set
    End Property

#End Region

#Region "Design min [barg]"

    ''' <summary>
    ''' Opens the pressure category, order 6 of 12. Like the temperature values, its value is kept
    ''' as text, with no unit conversion.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Design min [barg]", 28, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Pressure Data", 6, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_PressureData_DesignPressureMin() As String
        Get
            Return _POE_PressureData_DesignPressureMin
        End Get
        Set(ByVal Value As String)
            _POE_PressureData_DesignPressureMin = Value
        End Set
    End Property

#End Region

#Region "Design max [barg]"

    ''' <summary>
    ''' Design max pressure follows Design min at order 29. No code here checks that it is not below
    ''' the minimum.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Design max [barg]", 29, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Pressure Data", 6, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_PressureData_DesignPressureMax() As String
        Get
            Return _POE_PressureData_DesignPressureMax
        End Get
        Set(ByVal Value As String)
            _POE_PressureData_DesignPressureMax = Value
        End Set
    End Property

#End Region

#Region "Operating min [barg]"

    ''' <summary>
    ''' Operating pressures run 30 to 32 and mirror the min/norm/max layout of the operating
    ''' temperatures.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Operating min [barg]", 30, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Pressure Data", 6, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_PressureData_OperatingPressureMin() As String
        Get
            Return _POE_PressureData_OperatingPressureMin
        End Get
        Set(ByVal Value As String)
            _POE_PressureData_OperatingPressureMin = Value
        End Set
    End Property

#End Region

#Region "Operating norm. [barg]"

    ''' <summary>
    ''' Stored as text like its neighbours, so a blank and a number are both valid values.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Operating norm. [barg]", 31, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Pressure Data", 6, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_PressureData_OperatingPressureNorm() As String
        Get
            Return _POE_PressureData_OperatingPressureNorm
        End Get
        Set(ByVal Value As String)
            _POE_PressureData_OperatingPressureNorm = Value
        End Set
    End Property

#End Region

#Region "Operating max [barg]"

    ''' <summary>
    ''' Last entry of the pressure group, order 32; the Div3 category follows at category order 7.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Operating max [barg]", 32, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Pressure Data", 6, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_PressureData_OperatingPressureMax() As String
        Get
            Return _POE_PressureData_OperatingPressureMax
        End Get
        Set(ByVal Value As String)
            _POE_PressureData_OperatingPressureMax = Value
        End Set
    End Property

#End Region

#Region "Base Material"

    ''' <summary>
    ''' First of the four Div3 properties, orders 33 to 36. resetToDefaults clears it to "".
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Base Material", 33, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div3", 7, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div3_BaseMaterial() As String
        Get
            Return _POE_Div3_BaseMaterial
        End Get
        Set(ByVal Value As String)
            _POE_Div3_BaseMaterial = Value
        End Set
    End Property

#End Region

#Region "Corr. allow. [mm]"

    ''' <summary>
    ''' Nullable(Of Double), so the grid can show an empty cell. resetToDefaults sets Nothing here
    ''' rather than 0.0.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Corr. allow. [mm]", 34, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div3", 7, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div3_CorrAllowed() As Nullable(Of Double)
        Get
            ' HasValue is False until a number is assigned; reading .Value before that throws
            ' InvalidOperationException.
            Return _POE_Div3_CorrAllowed
        End Get
        Set(ByVal Value As Nullable(Of Double))
            ' Assigning Nothing clears the number; no sign or range check is done, so negative
            ' allowances are stored too.
            _POE_Div3_CorrAllowed = Value
        End Set
    End Property

#End Region

#Region "Stress Cat."

    ''' <summary>
    ''' Kept as free text, unlike the numeric corrosion allowance beside it in the same Div3 group.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Stress Cat.", 35, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div3", 7, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div3_StressCat() As String
        Get
            Return _POE_Div3_StressCat
        End Get
        Set(ByVal Value As String)
            _POE_Div3_StressCat = Value
        End Set
    End Property

#End Region

#Region "Stress System Number"

    ''' <summary>
    ''' Kept as a String, so leading zeros or letters in the number are kept as typed.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Stress System Number", 36, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div3", 7, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div3_StressSystemNumber() As String
        Get
            Return _POE_Div3_StressSystemNumber
        End Get
        Set(ByVal Value As String)
            _POE_Div3_StressSystemNumber = Value
        End Set
    End Property

#End Region

#Region "Pressure [barg]"

    ''' <summary>
    ''' Testing pressure is a nullable Double, while the design and operating pressures are Strings,
    ''' so code that compares them must convert one side first.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Pressure [barg]", 37, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Testing Param.", 8, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TestingParam_Pressure() As Nullable(Of Double)
        Get
            Return _POE_TestingParam_Pressure
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _POE_TestingParam_Pressure = Value
        End Set
    End Property

#End Region

#Region "Medium"

    ''' <summary>
    ''' Testing medium is free text in the Testing Param. category, order 38.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Medium", 38, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Testing Param.", 8, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TestingParam_Medium() As String
        Get
            Return _POE_TestingParam_Medium
        End Get
        Set(ByVal Value As String)
            _POE_TestingParam_Medium = Value
        End Set
    End Property

#End Region

#Region "NDT"

    ''' <summary>
    ''' Numeric and nullable, like the testing pressure; Nothing means no entry.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("NDT", 39, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Testing Param.", 8, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TestingParam_NDT() As Nullable(Of Double)
        Get
            Return _POE_TestingParam_NDT
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _POE_TestingParam_NDT = Value
        End Set
    End Property

#End Region

#Region "PWHT/hardness test"

    ''' <summary>
    ''' Last of the testing group at order 40. resetToDefaults clears it to "".
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("PWHT/hardness test", 40, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Testing Param.", 8, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_TestingParam_PWHT() As String
        Get
            Return _POE_TestingParam_PWHT
        End Get
        Set(ByVal Value As String)
            _POE_TestingParam_PWHT = Value
        End Set
    End Property

#End Region

#Region "Fluid Group"

    ''' <summary>
    ''' Starts the Div4 category, order 9 of 12, with display order 41.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Fluid Group", 41, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div4", 9, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div4_FluidGroup() As String
        Get
            Return _POE_Div4_FluidGroup
        End Get
        Set(ByVal Value As String)
            _POE_Div4_FluidGroup = Value
        End Set
    End Property

#End Region

#Region "Size * Design Pressure"

    ''' <summary>
    ''' The product is stored as given: nothing in this class computes it from a size and a design
    ''' pressure, so it can disagree with POE_DN or POE_PressureData_DesignPressureMax.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Size * Design Pressure", 42, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div4", 9, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div4_SizeMDesignPressure() As Nullable(Of Double)
        Get
            Return _POE_Div4_SizeMDesignPressure
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _POE_Div4_SizeMDesignPressure = Value
        End Set
    End Property

#End Region

#Region "DGVO Cat."

    ''' <summary>
    ''' Classification category, order 10; both classification values are plain text and are cleared
    ''' to "".
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("DGVO Cat.", 43, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Classification", 10, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Classification_DGVOCat() As String
        Get
            Return _POE_Classification_DGVOCat
        End Get
        Set(ByVal Value As String)
            _POE_Classification_DGVOCat = Value
        End Set
    End Property

#End Region

#Region "Module or Inspect."

    ''' <summary>
    ''' Display order 44, directly after DGVO Cat. in the same category.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Module or Inspect.", 44, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Classification", 10, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Classification_ModuleOrInspect() As String
        Get
            Return _POE_Classification_ModuleOrInspect
        End Get
        Set(ByVal Value As String)
            _POE_Classification_ModuleOrInspect = Value
        End Set
    End Property

#End Region

#Region "Isometric Drawing No."

    ''' <summary>
    ''' Opens the Div5 category, order 11 of 12, which holds the last four properties.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Isometric Drawing No.", 45, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div5", 11, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div5_IsoDwgNo() As String
        Get
            Return _POE_Div5_IsoDwgNo
        End Get
        Set(ByVal Value As String)
            _POE_Div5_IsoDwgNo = Value
        End Set
    End Property

#End Region

#Region "Remarks"

    ''' <summary>
    ''' Free-text remarks with no length limit enforced here.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Remarks", 46, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div5", 11, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div5_Remarks() As String
        Get
            Return _POE_Div5_Remarks
        End Get
        Set(ByVal Value As String)
            _POE_Div5_Remarks = Value
        End Set
    End Property

#End Region

#Region "Pressure Test System"

    ''' <summary>
    ''' Display order 47; stored and reset like the other Div5 strings.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("Pressure Test System", 47, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div5", 11, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div5_PressureTestSystem() As String
        Get
            Return _POE_Div5_PressureTestSystem
        End Get
        Set(ByVal Value As String)
            _POE_Div5_PressureTestSystem = Value
        End Set
    End Property

#End Region

#Region "ISBL / OSBL"

    ''' <summary>
    ''' Last property, display order 48, which matches the fixed third argument of every
    ''' display-name attribute here.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <TORTERIOPropGridTools.TORTERIOSortedDisplayName("ISBL / OSBL", 48, 48)> _
    <TORTERIOPropGridTools.TORTERIOSortedCategory("PIPE Div5", 11, 12)> _
    <System.ComponentModel.Editor(GetType(TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor))> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _
    Public Property POE_Div5_IsblOsbl() As String
        Get
            Return _POE_Div5_IsblOsbl
        End Get
        Set(ByVal Value As String)
            _POE_Div5_IsblOsbl = Value
        End Set
    End Property

#End Region


#Region "Functions"

    ''' <summary>
    ''' Returns True unconditionally, so no combination of values, including Nothing, empty strings
    ''' or non-numeric temperature text, stops a caller that checks it.
    ''' </summary>
    Public Overrides Function isDataValid() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Clears every line-list property to a blank state and always returns True. String fields get
    ''' "" or Nothing and nullable numbers get Nothing. After a reset, VB's = comparison with ""
    ''' treats the Nothing values as empty, but calling instance members such as Length on them
    ''' throws.
    ''' </summary>
    Public Overrides Function resetToDefaults() As Boolean

        Me.POE_DN = ""
        Me.POE_FLUID = ""
        Me.POE_UNIT = ""
        Me.POE_SECTION = ""
        Me.POE_NO = ""
        Me.POE_PIPE_CLASS = ""
        Me.POE_INSUL_TYPE = ""
        Me.POE_INSUL_THK = ""
        Me.POE_PID = ""
        Me.POE_FROM = ""
        Me.POE_TO = ""

        ' Heat-tracing group: the type and quantity are text, cleared to "", while the hold
        ' temperature is cleared to Nothing.
        Me.POE_HEATTRAC_HeatingType = ""
        Me.POE_HEATTRAC_HoldTemp = Nothing
        Me.POE_HEATTRAC_NPSTracQuantPipe = ""

        ' Div2 group: the text fields go to "" and the density goes to Nothing.
        Me.POE_Div2_PaintSyst = ""
        Me.POE_Div2_FluidName = ""
        Me.POE_Div2_Operation = ""
        Me.POE_Div2_Phase = ""
        Me.POE_Div2_Flow = ""
        Me.POE_Div2_FlowUnit = ""
        Me.POE_Div2_Density = Nothing

        ' The whole temperature block, including the design minimum, goes to Nothing rather than
        ' "", unlike the other text fields.
        Me.POE_TempData_DesignTempMin = Nothing
        Me.POE_TempData_DesignTempMax = Nothing
        Me.POE_TempData_OperatingTempMin = Nothing
        Me.POE_TempData_OperatingTempNorm = Nothing
        Me.POE_TempData_OperatingTempMax = Nothing

        ' Pressure strings are also cleared to Nothing, in the same way as the temperatures.
        Me.POE_PressureData_DesignPressureMin = Nothing
        Me.POE_PressureData_DesignPressureMax = Nothing
        Me.POE_PressureData_OperatingPressureMin = Nothing
        Me.POE_PressureData_OperatingPressureNorm = Nothing
        Me.POE_PressureData_OperatingPressureMax = Nothing

        ' Div3 mixes types: the strings go to "" and the nullable corrosion allowance goes to
        ' Nothing.
        Me.POE_Div3_BaseMaterial = ""
        Me.POE_Div3_CorrAllowed = Nothing
        Me.POE_Div3_StressCat = ""
        Me.POE_Div3_StressSystemNumber = ""

        ' Numeric testing values go to Nothing; the medium and PWHT text go to "".
        Me.POE_TestingParam_Pressure = Nothing
        Me.POE_TestingParam_Medium = ""
        Me.POE_TestingParam_NDT = Nothing
        Me.POE_TestingParam_PWHT = ""

        Me.POE_Div4_FluidGroup = ""
        Me.POE_Div4_SizeMDesignPressure = Nothing

        Me.POE_Classification_DGVOCat = ""
        Me.POE_Classification_ModuleOrInspect = ""

        Me.POE_Div5_IsoDwgNo = ""
        Me.POE_Div5_Remarks = ""
        Me.POE_Div5_PressureTestSystem = ""
        Me.POE_Div5_IsblOsbl = ""

        ' Nothing in this method can fail, so the result is always True.
        Return True

    End Function

#End Region


#Region "Public Overrides Function Overrides "

    ''' <summary>
    ''' Builds a new five-name list on each read, so a caller that changes the returned list does
    ''' not affect later reads.
    ''' </summary>
    Public Overrides ReadOnly Property OPModule_LabelBlockNames() As System.Collections.Generic.List(Of String)
        Get
            Return New List(Of String)(New String() {"POE_40_LINE_LABEL_1_LEFT", "POE_40_LINE_LABEL_1_RIGHT", "POE_40_LINE_LABEL_1_SHORT", "POE_40_LINE_LABEL_2_CENTER", "POE_40_LINE_LABEL_1_TRIM"})
        End Get
    End Property
    ''' <summary>
    ''' The rotation option is fixed: the getter always returns TowardsBlockY and the setter is
    ''' empty, so any assigned option is ignored.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockRotationOption() As TORTERIOObjectProperties_BASE.ObjectPropertiesBase.BlockRotationOption
        Get
            Return BlockRotationOption.TowardsBlockY
        End Get
        Set(ByVal value As TORTERIOObjectProperties_BASE.ObjectPropertiesBase.BlockRotationOption)
        End Set
    End Property
    ''' <summary>
    ''' Backed by application settings rather than a field, so the value is shared by every instance
    ''' and kept between sessions.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockName() As String
        Get
            Return My.Settings.OP_LabelBlockName
        End Get
        Set(ByVal Value As String)
            ' Save runs on every assignment, so each change is written to the settings store at
            ' once.
            My.Settings.OP_LabelBlockName = Value
            My.Settings.Save()
        End Set
    End Property
    ''' <summary>
    ''' Layer name for label blocks, stored and saved the same way as the block name.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockLayer() As String
        Get
            Return My.Settings.OP_LabelBlockLayer
        End Get
        Set(ByVal Value As String)
            My.Settings.OP_LabelBlockLayer = Value
            My.Settings.Save()
        End Set
    End Property
    ''' <summary>
    ''' Block scale is read from settings on each access and is not cached in the object.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockScale() As Double
        Get
            Return My.Settings.OP_LabelScale
        End Get
        Set(ByVal Value As Double)
            ' Only positive values are stored. For example, 0.5 is saved, while 0, -1 or NaN (NaN
            ' > 0 is False) show a message and leave the old scale in place.
            If Value > 0 Then
                My.Settings.OP_LabelScale = Value
                My.Settings.Save()
            Else
                MsgBox("Block-Scale has to be > 0.0")
            End If
        End Set
    End Property
    ''' <summary>
    ''' No range check: any rotation value, negative or over 360, is saved as given.
    ''' </summary>
    Public Overrides Property OPModule_LabelBlockRot90() As Double
        Get
            Return My.Settings.OP_LabelRotation
        End Get
        Set(ByVal Value As Double)
            My.Settings.OP_LabelRotation = Value
            My.Settings.Save()
        End Set
    End Property

#Region "User-Defined-Functions"

    ''' <summary>
    ''' Registers the nine user-defined functions under their keys, each with a description, a 24x24
    ''' or 64x64 resource icon, a handler delegate and a trailing Boolean flag, then returns the
    ''' dictionary the base class holds.
    ''' </summary>
    Public Overrides ReadOnly Property OPUserDefFunctions() As Dictionary(Of String, OPModules.OPFlexModuleItem)
        Get

            ' Registration runs only when the base property returns Nothing; on any read where it
            ' already returns a dictionary, the block is skipped, so entries are not added again.
            If MyBase.OPUserDefFunctions Is Nothing Then

                'Function to export Material-List
                Call Me.addOPUserDefFunction("MaterialListXLS_DwgToXlsx", "Function creating a Material-List as XLSX", My.Resources.MaterialListXLS_DwgToXlsx_24x24, AddressOf MaterialListXLS_DwgToXlsx, False)

                'Function to export Lines to XLSX
                Call Me.addOPUserDefFunction("LineListXLS_DwgToXlsx", "Function that exportes LineList-data to XLSX", My.Resources.LineListXLS_DwgToXlsx_24x24, AddressOf LineListXLS_DwgToXlsx, False)

                'Function to import Lines to DWG from XLSX
                Call Me.addOPUserDefFunction("LineListXLS_XlsxToDwg", "Function that importes LineList-data from XLSX", My.Resources.LineListXLS_XlsxToDwg_24x24, AddressOf LineListXLS_XlsxToDwg, True)

                'Function to Break Lines
                Call Me.addOPUserDefFunction("ObjectBreak", "Function to run command _BREAK for lines/polylines containing Pipe-Data.", My.Resources.OP_BreakObject_24x24, AddressOf breakCurveObject, True)

                'Function to Rename Line-Attributes...sometimes necessary after ACADE Import
                Call Me.addOPUserDefFunction("LineAtt_to_BlockAtt", "Function to transfer Line-OP-Data to Block-Attributes.", My.Resources.OP_LineAtt_to_BlockAtt_24x24, AddressOf transferLineATTtoBlockAtt, False)

                'Function Select Objects with same LTG_Properties
                Call Me.addOPUserDefFunction("SelectObjects_from_SelectedLtgProperties", "Function to select Lines and Block-Insertions with Properties (POE_DN/POE_LINE_ID/POE_PIPE_CLASS) equal to the currently selected Objects.", My.Resources.OP_SelectByLineProperties_24x24, AddressOf selectObjectsFromLtgProperties, True)

                'Function to Update Line-Attributes...for older Drawings
                Call Me.addOPUserDefFunction("Update Objects from V1 to V2", "Function to update line objects from V1 to V2.", My.Resources.OP_UpdateFrom1to2_64x64, AddressOf updateLinesFromV1toV2, True)

                'Function to export Instrument Tags to XLSX
                Call Me.addOPUserDefFunction("InstrumentListXLS_DwgToXlsx", "Function that exportes InstrumentList-data to XLSX", My.Resources.ItemListXLS_DwgToXlsx_24x24, AddressOf ItemListXLS_DwgToXlsx, False)

                'Function to import Instrument Tags to DWG from XLSX
                Call Me.addOPUserDefFunction("InstrumentListXLS_XlsxToDwg", "Function that importes InstrumentList-data from XLSX", My.Resources.ItemListXLS_XlsxToDwg_24x24, AddressOf ItemListXLS_XlsxToDwg, True)

            End If

            ' Returns the base dictionary, which now holds the entries added above, not a copy
            ' built here.
            Return MyBase.OPUserDefFunctions
        End Get
    End Property

#End Region

#End Region

End Class
