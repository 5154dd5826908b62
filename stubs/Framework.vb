' STAND-IN for the object-properties framework that loads the plug-in (namespaces
' TORTERIO.TORTERIOObjectProperties_BASE, TORTERIO.TORTERIOAcadConn, TORTERIO.TORTERIOTools and
' TORTERIOPropGridTools). The framework cannot be had here; this is own code written from the
' plug-in's calls. A module's data lives in XData: application "TORTERIO_ObjectProperties...." plus
' the module type's full name, then one text (1000) "NAME=value" per browsable read/write property.

Namespace TORTERIO.TORTERIOObjectProperties_BASE

    <Serializable>
    Public MustInherit Class ObjectPropertiesBase

        Public Enum BlockRotationOption
            TowardsBlockY
            oneRegularRotated
        End Enum

        Private pUserDefFunctions As Dictionary(Of String, OPModules.OPFlexModuleItem)

        <ComponentModel.Browsable(False)> Public Property ObjectID As ObjectId

        <ComponentModel.Browsable(False)> Public ReadOnly Property OPModuleItem As OPModules.OPModuleItem
            Get
                Return OPModules.getOPModuleItem(Me.GetType)
            End Get
        End Property

        <ComponentModel.Browsable(False)> Public MustOverride ReadOnly Property OPModule_Name As String
        <ComponentModel.Browsable(False)> Public MustOverride ReadOnly Property OPModule_DisplayName As String
        <ComponentModel.Browsable(False)> Public MustOverride ReadOnly Property OPModule_GroupName As String
        <ComponentModel.Browsable(False)> Public MustOverride ReadOnly Property OPModule_Description As String
        <ComponentModel.Browsable(False)> Public MustOverride ReadOnly Property OPModule_ID As String
        <ComponentModel.Browsable(False)> Public MustOverride ReadOnly Property OPModule_LabelBlockNames As List(Of String)
        <ComponentModel.Browsable(False)> Public MustOverride Property OPModule_LabelBlockRotationOption As BlockRotationOption
        <ComponentModel.Browsable(False)> Public MustOverride Property OPModule_LabelBlockName As String
        <ComponentModel.Browsable(False)> Public MustOverride Property OPModule_LabelBlockLayer As String
        <ComponentModel.Browsable(False)> Public MustOverride Property OPModule_LabelBlockScale As Double
        <ComponentModel.Browsable(False)> Public MustOverride Property OPModule_LabelBlockRot90 As Double

        Public MustOverride Function isDataValid() As Boolean
        Public MustOverride Function resetToDefaults() As Boolean

        ''' <summary>Nothing until the first addOPUserDefFunction.</summary>
        <ComponentModel.Browsable(False)> Public Overridable ReadOnly Property OPUserDefFunctions As Dictionary(Of String, OPModules.OPFlexModuleItem)
            Get
                Return pUserDefFunctions
            End Get
        End Property

        Protected Sub addOPUserDefFunction(name As String, description As String, icon As System.Drawing.Bitmap, userFunction As Action, colorBackground As Boolean)
            If pUserDefFunctions Is Nothing Then pUserDefFunctions = New Dictionary(Of String, OPModules.OPFlexModuleItem)
            pUserDefFunctions.Add(name, New OPModules.OPFlexModuleItem(name, description, icon, userFunction, colorBackground))
        End Sub

        ''' <summary>The properties a module keeps on its objects: browsable and writable.</summary>
        Friend Shared Function storedProperties(moduleType As Type) As List(Of ComponentModel.PropertyDescriptor)
            Return ComponentModel.TypeDescriptor.GetProperties(moduleType).Cast(Of ComponentModel.PropertyDescriptor).Where(Function(p) p.IsBrowsable AndAlso Not p.IsReadOnly).ToList
        End Function

        ''' <summary>
        ''' A new instance of the module with its defaults and the values stored on the object, or
        ''' Nothing when the object carries no data of that module.
        ''' </summary>
        Public Shared Function getDataFromObject(id As ObjectId, trans As Transaction, moduleItem As OPModules.OPModuleItem) As ObjectPropertiesBase
            Dim values As List(Of String) = OPCADTools.getAppTexts(trans.GetObject(id, OpenMode.ForRead).XData, moduleItem.XDataAppName)
            If values Is Nothing Then Return Nothing
            Dim item As ObjectPropertiesBase = CType(Activator.CreateInstance(moduleItem.ModuleType), ObjectPropertiesBase)
            item.resetToDefaults()
            Dim props As List(Of ComponentModel.PropertyDescriptor) = storedProperties(moduleItem.ModuleType)
            For Each entry As String In values
                Dim pos As Integer = entry.IndexOf("="c)
                If pos <= 0 OrElse pos = entry.Length - 1 Then Continue For
                Dim prop = props.FirstOrDefault(Function(p) p.Name = entry.Substring(0, pos))
                If prop IsNot Nothing Then prop.SetValue(item, prop.Converter.ConvertFromInvariantString(entry.Substring(pos + 1)))
            Next
            item.ObjectID = id
            Return item
        End Function

        ''' <summary>Writes the module's values onto ObjectID; with checkData, invalid data is not written.</summary>
        Public Function saveDataToObject(doc As Document, trans As Transaction, checkData As Boolean) As Boolean
            If checkData AndAlso Not isDataValid() Then Return False
            Dim obj As DBObject = trans.GetObject(ObjectID, OpenMode.ForWrite)
            OPCADTools.registerApp(trans, obj.Database, OPModuleItem.XDataAppName)
            Dim rb As New ResultBuffer(New TypedValue(1001, OPModuleItem.XDataAppName))
            For Each prop In storedProperties(Me.GetType)
                rb.Add(New TypedValue(1000, prop.Name & "=" & prop.Converter.ConvertToInvariantString(prop.GetValue(Me))))
            Next
            obj.XData = rb
            Return True
        End Function
    End Class

    Public Class OPModules
        Private Shared ReadOnly pItems As New Dictionary(Of Type, OPModuleItem)

        Public Shared Function getOPModuleItem(moduleType As Type) As OPModuleItem
            If Not pItems.ContainsKey(moduleType) Then pItems(moduleType) = New OPModuleItem(moduleType)
            Return pItems(moduleType)
        End Function

        Public Class OPModuleItem
            Public ReadOnly Property ModuleType As Type
            Friend Sub New(moduleType As Type)
                Me.ModuleType = moduleType
            End Sub
            Public ReadOnly Property XDataAppName As String
                Get
                    Return "TORTERIO_ObjectProperties...." & ModuleType.FullName
                End Get
            End Property
            Public ReadOnly Property LabelAppName As String
                Get
                    Return XDataAppName & "....OPLabel"
                End Get
            End Property
        End Class

        ''' <summary>One user-defined function of a module, offered as a button.</summary>
        Public Class OPFlexModuleItem
            Public ReadOnly Property Name As String
            Public ReadOnly Property Description As String
            Public ReadOnly Property Icon As System.Drawing.Bitmap
            Public ReadOnly Property UserFunction As Action
            ''' <summary>colorBackground colours the palette's button; no palette is drawn here.</summary>
            Friend Sub New(name As String, description As String, icon As System.Drawing.Bitmap, userFunction As Action, colorBackground As Boolean)
                Me.Name = name
                Me.Description = description
                Me.Icon = icon
                Me.UserFunction = userFunction
            End Sub
        End Class
    End Class

    Public Class OPCADTools

        ''' <summary>The texts stored under that application, or Nothing when it has no entry.</summary>
        Friend Shared Function getAppTexts(xdata As ResultBuffer, appName As String) As List(Of String)
            If xdata Is Nothing Then Return Nothing
            Dim texts As List(Of String) = Nothing
            Dim inApp As Boolean = False
            For Each tv As TypedValue In xdata
                If tv.TypeCode = 1001 Then
                    inApp = (tv.Value.ToString = appName)
                    If inApp Then texts = New List(Of String)
                ElseIf inApp Then
                    texts.Add(If(tv.Value, "").ToString)
                End If
            Next
            Return texts
        End Function

        Public Shared Sub registerApp(trans As Transaction, db As Database, appName As String)
            Dim table As RegAppTable = trans.GetObject(db.RegAppTableId, OpenMode.ForRead)
            If table.Has(appName) Then Return
            table.UpgradeOpen()
            Dim record As New RegAppTableRecord With {.Name = appName}
            table.Add(record)
            trans.AddNewlyCreatedDBObject(record, True)
        End Sub

        Private Shared Function selectByApp(ed As Editor, appName As String) As ObjectIdCollection
            Dim found As New ObjectIdCollection
            Dim db As Database = ed.Document.Database
            Using trans As Transaction = db.TransactionManager.StartTransaction
                For Each id In TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trans, db, OpenMode.ForRead)
                    If id.IsValid AndAlso Not id.IsErased AndAlso getAppTexts(trans.GetObject(id, OpenMode.ForRead).XData, appName) IsNot Nothing Then found.Add(id)
                Next
            End Using
            Return found
        End Function

        ''' <summary>All live objects carrying the module's data (the plug-in asks for no interactive selection).</summary>
        Public Shared Function OPSelection_OPModule_Geom(ed As Editor, moduleItem As OPModules.OPModuleItem, interactive As Boolean, prompt As String, Optional msgType As TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIOTools.TORTERIOMessaging.MsgTypes.Default) As ObjectIdCollection
            Return selectByApp(ed, moduleItem.XDataAppName)
        End Function

        ''' <summary>All live label blocks of the module.</summary>
        Public Shared Function OPSelection_OPModule_Label(ed As Editor, moduleItem As OPModules.OPModuleItem, interactive As Boolean, prompt As String, msgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectIdCollection
            Return selectByApp(ed, moduleItem.LabelAppName)
        End Function

        ''' <summary>Asks for one object until it carries the module's data, or Enter/ESC ends.</summary>
        Public Shared Function OPSelectSingle_OPModule(ed As Editor, moduleItem As OPModules.OPModuleItem, prompt As String, rejectMessage As String, msgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As PromptEntityResult
            Do
                Dim res As PromptEntityResult = ed.GetEntity(prompt)
                If res.Status <> PromptStatus.OK Then Return res
                Using trans As Transaction = ed.Document.Database.TransactionManager.StartTransaction
                    If getAppTexts(trans.GetObject(res.ObjectId, OpenMode.ForRead).XData, moduleItem.XDataAppName) IsNot Nothing Then Return res
                End Using
                ed.WriteMessage(rejectMessage & vbLf)
            Loop
        End Function

        Public Shared Sub transferExtensionDictionary(trans As Transaction, source As DBObject, destination As DBObject)
            destination.ExtensionDictionary = source.ExtensionDictionary
        End Sub

        Public Shared Function isBrowsable(prop As ComponentModel.PropertyDescriptor) As Boolean
            Return prop.IsBrowsable
        End Function
    End Class

End Namespace

Namespace TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOAcConn
        Public Shared ReadOnly Property AcadDocument_Current As Document
            Get
                Return Application.DocumentManager.MdiActiveDocument
            End Get
        End Property
        Public Shared ReadOnly Property AcadDocEditor_Current As Editor
            Get
                Return AcadDocument_Current.Editor
            End Get
        End Property
        Public Shared ReadOnly Property AcadDocDatabase_Current As Database
            Get
                Return AcadDocument_Current.Database
            End Get
        End Property

        Public Shared Sub AcSendMessage(message As String, newLineBefore As Boolean, newLineAfterOnly As Boolean, newLineAfter As Boolean)
            AcadDocEditor_Current.WriteMessage(If(newLineBefore, vbLf, "") & message & If(newLineAfter, vbLf, ""))
        End Sub

        Public Shared Sub AcSendCommandPrompt()
            AcadDocEditor_Current.WriteMessage(vbLf)
        End Sub

        ''' <summary>The command line has no window to take the focus.</summary>
        Public Shared Sub AcSetFocus()
        End Sub
    End Class

    Public Class TORTERIOAcTools

        Private Shared Function modelSpaceEntities(trans As Transaction, db As Database, dxfName As String, layerPattern As String) As IEnumerable(Of ObjectId)
            Return getModelSpace(trans, db, OpenMode.ForRead).Where(Function(id) id.IsValid AndAlso Not id.IsErased AndAlso id.ObjectClass.DxfName = dxfName AndAlso
                                                                    (CType(trans.GetObject(id, OpenMode.ForRead), Entity).Layer Like layerPattern))
        End Function

        ''' <summary>
        ''' All objects of that DXF type on layers fitting the pattern, or, interactive, the selected ones
        ''' of that type. The drawing has only model space, so modelSpaceOnly holds either way.
        ''' </summary>
        Public Shared Function getSelectionSet_ByObjectType(ed As Editor, dxfName As String, layerPattern As String, modelSpaceOnly As Boolean, interactive As Boolean, prompt As String) As SelectionSet
            Using trans As Transaction = ed.Document.Database.TransactionManager.StartTransaction
                Dim ids As List(Of ObjectId) = modelSpaceEntities(trans, ed.Document.Database, dxfName, layerPattern).ToList
                If interactive Then
                    Dim res As PromptSelectionResult = ed.GetSelection(prompt)
                    If res.Status <> PromptStatus.OK Then Return Nothing
                    ids = res.Value.GetObjectIds.Where(Function(id) ids.Contains(id)).ToList
                End If
                Return New SelectionSet(ids)
            End Using
        End Function

        ''' <summary>Block references whose name fits the pattern (Like, any case).</summary>
        Public Shared Function getSelectionSet_ByDynamicBlockNames(ed As Editor, trans As Transaction, namePattern As String, layerPattern As String, modelSpaceOnly As Boolean, interactive As Boolean, prompt As String) As ObjectIdCollection
            Dim found As New ObjectIdCollection
            For Each id In modelSpaceEntities(trans, ed.Document.Database, "INSERT", layerPattern)
                If CType(trans.GetObject(id, OpenMode.ForRead), BlockReference).Name.ToUpper Like namePattern.ToUpper Then found.Add(id)
            Next
            Return found
        End Function

        ''' <summary>Asks for one curve; another kind of object is refused and asked again. Enter/ESC gives Nothing.</summary>
        Public Shared Function selectSingleCurve(trans As Transaction, doc As Document, prompt As String, mode As Autodesk.AutoCAD.DatabaseServices.OpenMode, allowLocked As Boolean) As Curve
            Do
                Dim res As PromptEntityResult = doc.Editor.GetEntity(prompt)
                If res.Status <> PromptStatus.OK Then Return Nothing
                Dim curve = TryCast(trans.GetObject(res.ObjectId, mode), Curve)
                If curve IsNot Nothing Then Return curve
                doc.Editor.WriteMessage("Object is not a line/polyline." & vbLf)
            Loop
        End Function

        ''' <summary>
        ''' New pieces of the curve cut at the points in their order. A point closer than minDistance
        ''' to the point before it cuts nothing; a cut at an end gives a piece of length 0.
        ''' </summary>
        Public Shared Function getSplitCurves(trans As Transaction, doc As Document, curve As Curve, points As Point3dCollection, tolerance As Double, minDistance As Double) As DBObjectCollection
            Dim cuts As New Point3dCollection
            For i As Integer = 0 To points.Count - 1
                Dim p As Point3d = curve.GetClosestPointTo(points(i), False)
                If cuts.Count = 0 OrElse cuts(cuts.Count - 1).DistanceTo(p) >= minDistance Then cuts.Add(p)
            Next
            Return curve.GetSplitCurves(cuts)
        End Function

        Public Shared Function BlockRefGetAttRef(trans As Transaction, attributes As AttributeCollection, tag As String, mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As AttributeReference
            For Each id As ObjectId In attributes
                Dim att As AttributeReference = trans.GetObject(id, OpenMode.ForRead)
                If Not id.IsErased AndAlso String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return trans.GetObject(id, mode)
            Next
            Return Nothing
        End Function

        Public Shared Function BlockRefGetAttValue(trans As Transaction, attributes As AttributeCollection, tag As String) As String
            Dim att As AttributeReference = BlockRefGetAttRef(trans, attributes, tag, OpenMode.ForRead)
            Return If(att Is Nothing, "", att.TextString)
        End Function

        Public Shared Function getModelSpace(trans As Transaction, db As Database, mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As BlockTableRecord
            Return trans.GetObject(db.ModelSpaceId, mode)
        End Function

        ''' <summary>The object of that handle, or Nothing.</summary>
        Public Shared Function getObjectByHandle(trans As Transaction, db As Database, handle As Long, mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As DBObject
            Dim id As ObjectId = db.GetObjectId(handle)
            If Not id.IsValid OrElse id.IsErased Then Return Nothing
            Return trans.GetObject(id, mode)
        End Function
    End Class

End Namespace

Namespace TORTERIO.TORTERIOTools

    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            All = 0
            DEBUG_UserInfo
            Warning
            [Error]
            Err
            Exception
            TraceItem6
            [Default]
            fEvents
        End Enum

        Private Class Message
            Public Id As Long
            Public Text As String
            Public Type As MsgTypes
            Public Ex As System.Exception
        End Class

        Private Shared ReadOnly pMessages As New List(Of Message)
        Private Shared pLastId As Long = 0

        ''' <summary>A filter takes messages of its own type and of the types after it (All takes every one).</summary>
        Private Shared Function fits(m As Message, filter As MsgTypes) As Boolean
            Return m.Type = MsgTypes.All OrElse m.Type >= filter
        End Function

        Public Shared Sub MessageAdd(text As String, source As String, Optional ex As System.Exception = Nothing, Optional type As MsgTypes = MsgTypes.Default, Optional showAtOnce As Boolean = False, Optional tag As Object = Nothing)
            pLastId += 1
            pMessages.Add(New Message With {.Id = pLastId, .Text = text, .Type = type, .Ex = ex})
            If showAtOnce Then MessagesShow(pLastId - 1, type)
        End Sub

        Public Shared Sub MessageAdd2(text As String, ex As System.Exception, type As MsgTypes, Optional showAtOnce As Boolean = False, Optional tag As Object = Nothing)
            MessageAdd(text, "", ex, type, showAtOnce, tag)
        End Sub

        Public Shared Sub MessageAdd2(text As String, type As MsgTypes)
            MessageAdd(text, "", Nothing, type)
        End Sub

        ''' <summary>The id of the newest message that the type takes (0 when there is none).</summary>
        Public Shared Function MessagesLastID(Optional type As MsgTypes = MsgTypes.All) As Long
            Dim last = pMessages.LastOrDefault(Function(m) fits(m, type))
            Return If(last Is Nothing, 0, last.Id)
        End Function

        ''' <summary>True when a message was added after that id.</summary>
        Public Shared Function MessagesErrOccured(sinceId As Long) As Boolean
            Return pLastId > sinceId
        End Function

        ''' <summary>Prints the messages that the type takes, added after that id, on the command line.</summary>
        Public Shared Sub MessagesShow(sinceId As Long, Optional type As MsgTypes = MsgTypes.All, Optional owner As Object = Nothing, Optional asDialog As Boolean = False, Optional clearShown As Boolean = False)
            For Each m In pMessages.Where(Function(x) x.Id > sinceId AndAlso fits(x, type))
                Console.WriteLine(m.Text & If(m.Ex Is Nothing, "", " (" & m.Ex.Message & ")"))
            Next
        End Sub
    End Class

    Public Class TORTERIOString
        ''' <summary>The part at that index (0-based) of the text split at the separator, or "".</summary>
        Public Shared Function TORTERIO_StringPart(text As String, index As Integer, separator As String) As String
            Dim parts As String() = text.Split({separator}, StringSplitOptions.None)
            Return If(index >= 0 AndAlso index < parts.Length, parts(index), "")
        End Function
    End Class

End Namespace

Namespace TORTERIOPropGridTools

    ''' <summary>Display name of a property in the grid; the numbers give its place and the count.</summary>
    Public Class TORTERIOSortedDisplayNameAttribute
        Inherits ComponentModel.DisplayNameAttribute
        Public Sub New(displayName As String, position As Integer, count As Integer)
            MyBase.New(displayName)
        End Sub
    End Class

    Public Class TORTERIOSortedCategoryAttribute
        Inherits ComponentModel.CategoryAttribute
        Public Sub New(category As String, position As Integer, count As Integer)
            MyBase.New(category)
        End Sub
    End Class

    ''' <summary>The grid's plain text editor.</summary>
    Public Class TORTERIOEditorMOBJ
        Inherits System.Drawing.Design.UITypeEditor
    End Class

    ''' <summary>Converts text to the property's type (String, Double, Double?) and back; empty text is Nothing.</summary>
    Public Class TORTERIOTypeConverterMOBJ
        Inherits ComponentModel.TypeConverter
        Private ReadOnly pType As Type

        Public Sub New(propertyType As Type)
            pType = propertyType
        End Sub

        Public Overrides Function ConvertFrom(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            Dim text As String = TryCast(value, String)
            If text Is Nothing Then Return MyBase.ConvertFrom(context, culture, value)
            If text.Trim = "" Then Return Nothing
            Dim target As Type = If(Nullable.GetUnderlyingType(pType), pType)
            If target Is GetType(String) Then Return text
            Return Convert.ChangeType(Double.Parse(text.Trim, Globalization.NumberStyles.Float, If(culture, Globalization.CultureInfo.CurrentCulture)), target, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
