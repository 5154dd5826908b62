' STAND-IN for the CAD program's drawing database API (Autodesk.AutoCAD.DatabaseServices, .Geometry,
' .Colors). The CAD program cannot be had here; this is a plain in-memory drawing with only the
' members that the plug-in and the framework stand-in call. Lines are the one curve type.

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function DistanceTo(other As Point3d) As Double
            Return Math.Sqrt((other.X - X) ^ 2 + (other.Y - Y) ^ 2 + (other.Z - Z) ^ 2)
        End Function

        ''' <summary>Only the identity matrix exists here (WCS = UCS), so the point stays as it is.</summary>
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return Me
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>The identity transformation; the drawing knows no other coordinate system.</summary>
    Public Structure Matrix3d
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d
            End Get
        End Property
    End Structure

    Public Class Point3dCollection
        Inherits ObjectModel.Collection(Of Point3d)
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Colors
    ''' <summary>An entity's colour; pieces of a broken line take it over as it is.</summary>
    Public Class Color
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum LineWeight
        ByLayer = -1
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Class RXClass
        Public ReadOnly Property DxfName As String
        Friend Sub New(name As String)
            DxfName = name
        End Sub
    End Class

    ''' <summary>Points at one object of the drawing; the default value points at none.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(o As DBObject)
            Obj = o
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return Obj.Handle
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Obj.Database
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Obj.DxfName)
            End Get
        End Property
        Public Overrides Function Equals(other As Object) As Boolean
            Return TypeOf other Is ObjectId AndAlso DirectCast(other, ObjectId).Obj Is Obj
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, Obj.GetHashCode)
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            MyBase.New(New List(Of ObjectId)(ids))
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue)
        Private ReadOnly pValues As New List(Of TypedValue)
        Public Sub New(ParamArray values As TypedValue())
            pValues.AddRange(values)
        End Sub
        Public Sub Add(value As TypedValue)
            pValues.Add(value)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return pValues.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pValues.GetEnumerator
        End Function
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable

        Private pXData As New List(Of TypedValue)

        Public Property Database As Database
        Public Property Handle As Handle
        Public Property IsWriteEnabled As Boolean
        Public Property IsErased As Boolean
        Friend Property OwnerId As ObjectId
        ''' <summary>Nothing in this drawing creates extension dictionaries; the id is only carried over.</summary>
        Public Property ExtensionDictionary As ObjectId

        Friend MustOverride ReadOnly Property DxfName As String

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If Database Is Nothing Then Return New ObjectId
                Return New ObjectId(Me)
            End Get
        End Property

        ''' <summary>
        ''' The getter gives the entries of all applications (Nothing when there are none). The setter
        ''' replaces the entries of each application named (code 1001) in the buffer and keeps the
        ''' others; every application must be registered in the drawing's RegAppTable.
        ''' </summary>
        Public Property XData As ResultBuffer
            Get
                If pXData.Count = 0 Then Return Nothing
                Return New ResultBuffer(pXData.ToArray)
            End Get
            Set(value As ResultBuffer)
                If value Is Nothing Then Return
                Dim groups As New List(Of List(Of TypedValue))
                For Each tv As TypedValue In value
                    If tv.TypeCode = 1001 Then
                        If Database IsNot Nothing AndAlso Not Database.RegApps.Has(tv.Value.ToString) Then
                            Throw New InvalidOperationException("eRegappIdNotFound: " & tv.Value.ToString)
                        End If
                        groups.Add(New List(Of TypedValue))
                    ElseIf groups.Count = 0 Then
                        Throw New InvalidOperationException("XData must start with an application name (1001).")
                    End If
                    groups(groups.Count - 1).Add(tv)
                Next
                Dim kept As New List(Of TypedValue)
                Dim skip As Boolean = False
                For Each tv As TypedValue In pXData
                    If tv.TypeCode = 1001 Then skip = groups.Any(Function(g) g(0).Value.ToString = tv.Value.ToString)
                    If Not skip Then kept.Add(tv)
                Next
                For Each g In groups
                    kept.AddRange(g)
                Next
                pXData = kept
            End Set
        End Property

        Public Sub UpgradeOpen()
            IsWriteEnabled = True
        End Sub

        ''' <summary>
        ''' Erases without looking at IsWriteEnabled, as do this stub's property setters; AutoCAD
        ''' throws eNotOpenForWrite when an object opened only for read is changed.
        ''' </summary>
        Public Sub [Erase]()
            IsErased = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Public Property Layer As String = "0"
        Public Property Color As New Colors.Color
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property LinetypeId As ObjectId
        Public Property LinetypeScale As Double = 1.0

        Public Property LayerId As ObjectId
            Get
                ' Creates a layer record on first use of an unknown name. In AutoCAD, giving an
                ' entity a layer name that is not in the layer table throws eKeyNotFound, so the
                ' stub accepts layers that the real drawing would refuse.
                Return Database.GetLayerId(Layer)
            End Get
            Set(value As ObjectId)
                Layer = DirectCast(value.Obj, LayerTableRecord).Name
            End Set
        End Property

        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property

        ''' <summary>There is no screen to draw on.</summary>
        Public Sub Draw()
        End Sub
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
        Public MustOverride Function GetDistAtPoint(point As Point3d) As Double
        Public MustOverride Function GetDistanceAtParameter(value As Double) As Double
        Public MustOverride ReadOnly Property EndParam As Double
        ''' <summary>New pieces between the points, which must lie on the curve in rising order.</summary>
        Public MustOverride Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
    End Class

    ''' <summary>A straight line; its parameter is the distance from the start point.</summary>
    Public Class Line
        Inherits Curve

        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1
            EndPoint = pointer2
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property

        Private ReadOnly Property Length As Double
            Get
                Return StartPoint.DistanceTo(EndPoint)
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Length
            End Get
        End Property

        Private Function PointAtDist(dist As Double) As Point3d
            If Length = 0 Then Return StartPoint
            Dim f As Double = dist / Length
            Return New Point3d(StartPoint.X + (EndPoint.X - StartPoint.X) * f, StartPoint.Y + (EndPoint.Y - StartPoint.Y) * f, StartPoint.Z + (EndPoint.Z - StartPoint.Z) * f)
        End Function

        Public Overrides Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            If Length = 0 Then Return StartPoint
            Dim dx = EndPoint.X - StartPoint.X, dy = EndPoint.Y - StartPoint.Y, dz = EndPoint.Z - StartPoint.Z
            Dim dist As Double = ((givenPoint.X - StartPoint.X) * dx + (givenPoint.Y - StartPoint.Y) * dy + (givenPoint.Z - StartPoint.Z) * dz) / Length
            If Not extend Then dist = Math.Max(0, Math.Min(Length, dist))
            Return PointAtDist(dist)
        End Function

        Public Overrides Function GetDistAtPoint(point As Point3d) As Double
            ' Returns the straight distance from the start point even when the point is off the
            ' line. AutoCAD throws eInvalidInput for a point that does not lie on the curve.
            Return StartPoint.DistanceTo(point)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Return value
        End Function

        Public Overrides Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim pieces As New DBObjectCollection
            Dim from As Point3d = StartPoint
            For i As Integer = 0 To points.Count - 1
                pieces.Add(New Line(from, points(i)))
                from = points(i)
            Next
            pieces.Add(New Line(from, EndPoint))
            Return pieces
        End Function
    End Class

    Public Class AttributeReference
        Inherits Entity

        Public Property Tag As String = ""
        Public Property TextString As String = ""
        Public Property Invisible As Boolean
        Public Property Height As Double = 1.0
        Public Property Rotation As Double
        ''' <summary>Position and text style are not kept: nothing here draws the text.</summary>
        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            TextString = text
            Me.Tag = tag
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly pOwner As BlockReference
        Private ReadOnly pAttributes As New List(Of AttributeReference)

        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            pAttributes.Add(attribute)
            attribute.OwnerId = pOwner.ObjectId
            If pOwner.Database IsNot Nothing Then pOwner.Database.AddObject(attribute)
            Return attribute.ObjectId
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pAttributes.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pAttributes.Select(Function(a) a.ObjectId).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Property Name As String
        Public Property Position As Point3d
        ''' <summary>Radians.</summary>
        Public Property Rotation As Double
        ''' <summary>One scale for X, Y and Z.</summary>
        Public Property Scale As Double = 1.0
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(position As Point3d, name As String)
            Me.Position = position
            Me.Name = name
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly pEntities As New List(Of Entity)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property

        ''' <summary>
        ''' Does not check that the record is open for write, and gives the entity a fresh handle
        ''' even when it is already in a drawing. AutoCAD throws eNotOpenForWrite in the first case
        ''' and eAlreadyInDb in the second.
        ''' </summary>
        Public Function AppendEntity(ent As Entity) As ObjectId
            Database.AddObject(ent)
            ent.OwnerId = ObjectId
            pEntities.Add(ent)
            Return ent.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pEntities.Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property
    End Class

    Public Class RegAppTableRecord
        Inherits DBObject
        Public Property Name As String
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "APPID"
            End Get
        End Property
    End Class

    Public Class RegAppTable
        Inherits DBObject
        Private ReadOnly pNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property

        Public Function Has(name As String) As Boolean
            Return pNames.Contains(name)
        End Function

        Public Function Add(record As RegAppTableRecord) As ObjectId
            If Not IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
            If Not pNames.Add(record.Name) Then Throw New InvalidOperationException("eDuplicateRecordName")
            Database.AddObject(record)
            Return record.ObjectId
        End Function
    End Class

    ''' <summary>A drawing: its objects by handle, model space, the RegAppTable and the layers.</summary>
    Public Class Database
        Private ReadOnly pObjects As New Dictionary(Of Long, DBObject)
        Private ReadOnly pLayers As New Dictionary(Of String, LayerTableRecord)(StringComparer.OrdinalIgnoreCase)
        Private pNextHandle As Long = &H10
        Friend ReadOnly RegApps As New RegAppTable
        Private ReadOnly pModelSpace As New BlockTableRecord

        Public ReadOnly Property Filename As String
        Public ReadOnly Property TransactionManager As TransactionManager

        Public Sub New(fileName As String)
            Me.Filename = fileName
            TransactionManager = New TransactionManager
            AddObject(RegApps)
            AddObject(pModelSpace)
        End Sub

        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return RegApps.ObjectId
            End Get
        End Property

        Public ReadOnly Property ModelSpaceId As ObjectId
            Get
                Return pModelSpace.ObjectId
            End Get
        End Property

        ''' <summary>Text styles are not kept; the default id stands for the current one.</summary>
        Public ReadOnly Property Textstyle As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property

        Friend Sub AddObject(o As DBObject)
            o.Database = Me
            o.Handle = New Handle(pNextHandle)
            pObjects.Add(pNextHandle, o)
            pNextHandle += 1
        End Sub

        Friend Function GetLayerId(name As String) As ObjectId
            If Not pLayers.ContainsKey(name) Then
                pLayers(name) = New LayerTableRecord With {.Name = name}
                AddObject(pLayers(name))
            End If
            Return pLayers(name).ObjectId
        End Function

        ''' <summary>The object of that handle, or the default id when there is none.</summary>
        Public Function GetObjectId(handle As Long) As ObjectId
            Dim o As DBObject = Nothing
            If pObjects.TryGetValue(handle, o) Then Return o.ObjectId
            Return New ObjectId
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
        Public Function StartOpenCloseTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>Changes apply at once; Commit keeps them and nothing is rolled back.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly pOpenedForWrite As New List(Of DBObject)

        ''' <summary>
        ''' Hands back an erased object like any other. AutoCAD's GetObject throws eWasErased for an
        ''' erased id unless the overload that opens erased objects is used.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New InvalidOperationException("eNullObjectId")
            If mode = OpenMode.ForWrite AndAlso Not id.Obj.IsWriteEnabled Then
                id.Obj.IsWriteEnabled = True
                pOpenedForWrite.Add(id.Obj)
            End If
            Return id.Obj
        End Function

        ''' <summary>
        ''' Does nothing here. In AutoCAD it registers the new object with the transaction, which
        ''' then closes the object when the transaction commits or ends.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each o In pOpenedForWrite
                o.IsWriteEnabled = False
            Next
            pOpenedForWrite.Clear()
        End Sub
    End Class

End Namespace
