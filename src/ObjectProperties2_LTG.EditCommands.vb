Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOObjectProperties_BASE
Imports System.ComponentModel
Imports System.Reflection


Partial Public Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase

#Region "Commands - Edit"

    ''' <summary>
    ''' Repeats curve selection and two break-point picks until the curve prompt returns nothing.
    ''' Each curve is replaced by its kept pieces in its own transaction, while the document lock is
    ''' held for the whole loop.
    ''' </summary>
    Public Sub breakCurveObject()
        Dim tActDoc As Document = Nothing                   'Current dwg
        Dim tDwgEd As Editor = Nothing
        Dim tDocLock As DocumentLock = Nothing              'lock the active document so that it can't be edited by accident
        Dim acTrans As Transaction = Nothing                'our Transaction object
        Dim tCurve As Curve
        Dim StartPoint As Point3d
        Dim EndPoint As Point3d

        Try
            'we "own" the active document which has to be unlocked again before leaving
            tActDoc = TORTERIOAcConn.AcadDocument_Current
            tDwgEd = tActDoc.Editor
            tDocLock = tActDoc.LockDocument
            'set focus to autocad
            TORTERIOAcConn.AcSetFocus()

            'LOOP

            Do
                'begin a transaction
                acTrans = tActDoc.Database.TransactionManager.StartTransaction
                'get selected object
                tCurve = TORTERIOAcTools.selectSingleCurve(acTrans, tActDoc, "Select Lines/Polylines to break (<ESC> to stop): ", OpenMode.ForRead, False)

                'check if object is present
                If tCurve IsNot Nothing Then 'objectid of entity

                    'get strartpoint
                    If getPoint(tDwgEd, vbCrLf & "Break-Point 1: ", New Point3d(), False, StartPoint) = True Then

                        ' Pressing Enter here returns the first point as the second, so both break
                        ' points are the same point.
                        If getPoint(tDwgEd, vbCrLf & "Break-Point 2: ", StartPoint, True, EndPoint) = True Then

                            'array for the two breakpoints if any - added here in waiting for =new= breakpoint functionality
                            Dim tBreakPoints As New Point3dCollection

                            ' getPoint answers in UCS coordinates, and the transform brings them
                            ' into WCS before projecting. Passing False keeps the projected point
                            ' on the curve itself, not on its extension.
                            Dim tPoint1 As Point3d = tCurve.GetClosestPointTo(StartPoint.TransformBy(tDwgEd.CurrentUserCoordinateSystem), False)
                            Dim tPoint2 As Point3d = tCurve.GetClosestPointTo(EndPoint.TransformBy(tDwgEd.CurrentUserCoordinateSystem), False)

                            ' Break points are ordered by distance along the curve, whatever order
                            ' they were picked in. For example, picks landing at 80 and 20 along
                            ' the curve are added as the 20 point, then the 80 point.
                            If tCurve.GetDistAtPoint(tPoint1) > tCurve.GetDistAtPoint(tPoint2) Then
                                tBreakPoints.Add(tPoint2)
                                tBreakPoints.Add(tPoint1)
                            Else
                                tBreakPoints.Add(tPoint1)
                                tBreakPoints.Add(tPoint2)
                            End If


                            'Check for already existing breakpoints along the curve and split the curve-object
                            Dim tSplittedCurves As DBObjectCollection = TORTERIOAcTools.getSplitCurves(acTrans, tActDoc, tCurve, tBreakPoints, 0.0001, tCurve.GetDistanceAtParameter(tCurve.EndParam) / 1000)

                            'At this point check for adding brekpoint too object-attibutes
                            'and reconstruct object
                            Debug.Print("")

                            ' Pieces go into the block table record that owns the original, so
                            ' they stay in the same space as the line they replace.
                            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(tCurve.BlockId, OpenMode.ForWrite)

                            If tSplittedCurves.Count > 0 Then
                                Dim tNewCurve As Curve = tSplittedCurves(0)
                                ' Zero-length pieces are skipped.
                                If tNewCurve.GetDistanceAtParameter(tNewCurve.EndParam) > 0 Then
                                    transferProperties(tCurve, tNewCurve)
                                    acBlkTblRec.AppendEntity(tNewCurve)
                                    acTrans.AddNewlyCreatedDBObject(tNewCurve, True)
                                    ' XData and the extension dictionary are copied only after the
                                    ' piece has been appended and added to the transaction.
                                    tNewCurve.XData = tCurve.XData
                                    OPCADTools.transferExtensionDictionary(acTrans, tCurve, tNewCurve)
                                End If
                            End If

                            If tSplittedCurves.Count > 1 Then
                                Dim tNewCurve As Curve = tSplittedCurves(1)
                                ' Three pieces mean the middle one lies between the two sorted
                                ' break points. It is disposed and never added, which leaves the
                                ' gap. With exactly two pieces, the second one is kept instead.
                                If tSplittedCurves.Count > 2 Then
                                    tNewCurve.Dispose()
                                Else
                                    If tNewCurve.GetDistanceAtParameter(tNewCurve.EndParam) > 0 Then
                                        transferProperties(tCurve, tNewCurve)
                                        acBlkTblRec.AppendEntity(tNewCurve)
                                        acTrans.AddNewlyCreatedDBObject(tNewCurve, True)
                                        tNewCurve.XData = tCurve.XData
                                        OPCADTools.transferExtensionDictionary(acTrans, tCurve, tNewCurve)
                                    End If
                                End If
                            End If

                            If tSplittedCurves.Count > 2 Then
                                Dim tNewCurve As Curve = tSplittedCurves(2)
                                If tNewCurve.GetDistanceAtParameter(tNewCurve.EndParam) > 0 Then
                                    transferProperties(tCurve, tNewCurve)
                                    acBlkTblRec.AppendEntity(tNewCurve)
                                    acTrans.AddNewlyCreatedDBObject(tNewCurve, True)
                                    tNewCurve.XData = tCurve.XData
                                    OPCADTools.transferExtensionDictionary(acTrans, tCurve, tNewCurve)
                                End If
                            End If

                            'erase this original object
                            If Not tCurve.IsWriteEnabled Then tCurve.UpgradeOpen()
                            ' The original is erased only after its pieces were added. It was
                            ' selected for read, hence the upgrade above.
                            tCurve.Erase()

                            'and commit the transaction and dispose it
                            acTrans.Commit()

                        Else
                            'No endpoint selected, so show message and cancel function
                            TORTERIOAcConn.AcSendMessage("No second point selected, function cancelled.", True, False, True)
                        End If


                    Else
                        'No breakpoint selected, so show message and cancel function
                        TORTERIOAcConn.AcSendMessage("No break-point selected, function cancelled.", True, False, True)
                    End If

                    ' When a point prompt is cancelled, the transaction is disposed without
                    ' commit, which discards it, and the loop asks for the next curve.
                    If acTrans IsNot Nothing Then
                        acTrans.Dispose()
                    End If

                Else
                    ' An empty result at the curve prompt ends the loop. The transaction still
                    ' open from this pass is disposed in Finally.
                    Exit Do
                End If


            Loop

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error orrcured during BreakCurveObject.", "TORTERIO.TalriVan.ObjectProperties_LTG.breakCurveObject", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        Finally
            'above code everything is done (al under try)
            'so no more cleaning need, except for the weak one.
            'This one is under the finally, used to clean up (task are done in all conditions under try and catch)
            If acTrans IsNot Nothing Then 'The transaction object is isusable when disposed
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If tDocLock IsNot Nothing Then 'shlould be done (in ever situation, under try or catch), DocumentLock object is isusable when disposed
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True with RetPoint set when a point is picked. Enter also returns True when
    ''' AllowRETURN is set, and RetPoint then becomes RetPointForRETURN. Escape, any other status
    ''' and any exception return False and leave RetPoint untouched.
    ''' </summary>
    Private Shared Function getPoint(ByRef AcadDocED As Editor, _
                                    ByVal MsgStr As String, _
                                    ByRef RetPointForRETURN As Point3d, _
                                    ByVal AllowRETURN As Boolean, _
                                    ByRef RetPoint As Point3d) As Boolean
        getPoint = False
        Try
            Dim prPntOpt As New PromptPointOptions(vbCr & MsgStr)
            ' Without AllowNone, Enter would not come back as PromptStatus.None, and the
            ' AllowRETURN fallback could never be reached.
            prPntOpt.AllowNone = True
            Dim prPntRes As PromptPointResult = AcadDocED.GetPoint(prPntOpt)
            If prPntRes.Status = PromptStatus.OK Then
                RetPoint = prPntRes.Value
                getPoint = True
            ElseIf prPntRes.Status = PromptStatus.None Then
                If AllowRETURN Then
                    RetPoint = RetPointForRETURN
                    getPoint = True
                Else
                    getPoint = False
                End If
            Else
                getPoint = False
            End If
        Catch ex As System.Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies only layer, color, lineweight, linetype and linetype scale. XData and the extension
    ''' dictionary are copied separately by the caller.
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
    ''' Copies the browsable property values of one picked line into matching attributes of
    ''' repeatedly selected blocks, and stores the line's handle in each block. Ends when a block
    ''' selection comes back empty.
    ''' </summary>
    Public Sub transferLineATTtoBlockAtt()
        Dim tActDoc As Document = Nothing                   'Current dwg
        Dim tDwgEd As Editor = Nothing
        Dim tDocLock As DocumentLock = Nothing              'lock the active document so that it can't be edited by accident
        Dim acTrans As Transaction = Nothing                'our Transaction object
        Dim tCurve As Curve
        Dim tData As Object
        Dim tOPCurveId As ObjectId

        Try
            'we "own" the active document which has to be unlocked again before leaving
            tActDoc = TORTERIOAcConn.AcadDocument_Current
            tDwgEd = tActDoc.Editor

            ' Runs only when no other command is active and the document is not locked; otherwise
            ' the command ends without a message.
            If tActDoc.CommandInProgress = "" AndAlso (tActDoc.LockMode = DocumentLockMode.None OrElse tActDoc.LockMode = DocumentLockMode.NotLocked) Then
                tDocLock = tActDoc.LockDocument
                'begin a readonly transaction
                acTrans = tActDoc.Database.TransactionManager.StartOpenCloseTransaction
                'get selected object
                tCurve = TORTERIOAcTools.selectSingleCurve(acTrans, tActDoc, "Select Lines/Polylines get Values from: ", OpenMode.ForRead, False)
                If tCurve IsNot Nothing Then 'objectid of entity
                    tOPCurveId = tCurve.ObjectId
                    ' Continues only when the data read back from the line is an
                    ' ObjectProperties2_LTG; any other result ends the command.
                    tData = getDataFromObject(tOPCurveId, acTrans, OPModules.getOPModuleItem(Me.GetType))
                    If tData IsNot Nothing AndAlso TypeOf tData Is ObjectProperties2_LTG Then
                        Dim tChanged As Boolean = False
                        Do
                            Dim tSelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(tDwgEd, "INSERT", "*", True, True, "Select Blocks to update Attributes: ")

                            If tSelSet IsNot Nothing AndAlso tSelSet.Count > 0 Then
                                For Each obId As ObjectId In tSelSet.GetObjectIds
                                    'Start transaction if not already started
                                    If acTrans Is Nothing Then
                                        ' After the first batch, the initial open-close
                                        ' transaction is disposed and cleared. Every later batch
                                        ' runs in a regular transaction started here.
                                        acTrans = tActDoc.Database.TransactionManager.StartTransaction
                                    End If
                                    Dim tBlockRef As BlockReference = TryCast(acTrans.GetObject(obId, OpenMode.ForRead), BlockReference)
                                    If tBlockRef IsNot Nothing AndAlso tBlockRef.AttributeCollection IsNot Nothing Then

                                        'First update all known propeties
                                        ' Every browsable property is written to the attribute
                                        ' whose tag equals the property name in upper case. A
                                        ' Nothing value is written as an empty string, and
                                        ' properties without a matching attribute are skipped.
                                        Dim tOPPropertyCollection As PropertyDescriptorCollection = TypeDescriptor.GetProperties(tData)
                                        For Each tOPProperty As PropertyDescriptor In tOPPropertyCollection
                                            If OPCADTools.isBrowsable(tOPProperty) Then
                                                Dim tDataTmp As Object = tOPProperty.GetValue(tData)
                                                Dim tString As String = ""
                                                If tDataTmp IsNot Nothing Then
                                                    tString = tDataTmp.ToString
                                                End If
                                                Dim tAttRef As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(acTrans, tBlockRef.AttributeCollection, tOPProperty.Name.ToUpper, OpenMode.ForWrite)
                                                If tAttRef IsNot Nothing Then
                                                    If tAttRef.TextString <> tString Then
                                                        tAttRef.TextString = tString
                                                        tAttRef.Draw()
                                                        tChanged = True
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' A block without the handle attribute gets a hidden one
                                        ' at its insertion point, on layer 0 and rotated with the
                                        ' block.
                                        Dim tAttRefHandle As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(acTrans, tBlockRef.AttributeCollection, cXLS2AttNameHandle, OpenMode.ForWrite)
                                        'Check if Handle-Attribute is present in Block-Def
                                        If tAttRefHandle Is Nothing Then
                                            'No, Handle-Attribute isn't present in the Block-Def so add one
                                            tAttRefHandle = New AttributeReference(tBlockRef.Position, "", cXLS2AttNameHandle, tBlockRef.Database.Textstyle)
                                            tAttRefHandle.Invisible = True
                                            tAttRefHandle.Height = 0.1
                                            tAttRefHandle.Rotation = tBlockRef.Rotation
                                            tAttRefHandle.Layer = "0"
                                            'must be set otherwise field-attribute can't be edited
                                            If Not tBlockRef.IsWriteEnabled Then tBlockRef.UpgradeOpen()
                                            tBlockRef.AttributeCollection.AppendAttribute(tAttRefHandle)
                                            acTrans.AddNewlyCreatedDBObject(tAttRefHandle, True)
                                        End If

                                        ' The handle is stored as "&h" plus upper-case hex, e.g. a
                                        ' handle value of 675 is written as "&h2A3". It is written
                                        ' only when it differs, so blocks that are already current
                                        ' don't count as changed.
                                        If tAttRefHandle.TextString <> "&h" & Hex(tOPCurveId.Handle.Value) Then
                                            tAttRefHandle.TextString = "&h" & Hex(tOPCurveId.Handle.Value)
                                            tChanged = True
                                        End If
                                    End If
                                Next

                                ' A missing handle attribute is always created above, so False
                                ' here means every selected block already held the current values.
                                If tChanged Then
                                    acTrans.Commit()
                                Else
                                    'Nothing changed, so show a message
                                    TORTERIOAcConn.AcSendMessage("Selected Blocks do not contain Attributes.", True, False, True)
                                End If

                                ' Clearing the reference makes the next pass start a new
                                ' transaction.
                                acTrans.Dispose()
                                acTrans = Nothing
                            Else
                                Exit Do
                            End If
                        Loop
                    End If
                End If
            Else
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error orrcured during BreakCurveObject.", "TORTERIO.TalriVan.ObjectProperties_LTG.breakCurveObject", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        Finally
            'above code everything is done (al under try)
            'so no more cleaning need, except for the weak one.
            'This one is under the finally, used to clean up (task are done in all conditions under try and catch)
            If acTrans IsNot Nothing Then 'The transaction object is isusable when disposed
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If tDocLock IsNot Nothing Then 'shlould be done (in ever situation, under try or catch), DocumentLock object is isusable when disposed
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Collects the picked pipes/lines, then further geometry and model-space blocks that match
    ''' their properties, and leaves all of them selected in the editor for the next command.
    ''' </summary>
    Public Sub selectObjectsFromLtgProperties()

        Dim tActDoc As Document = Nothing                                           'Current dwg
        Dim tDwgEd As Editor = Nothing
        Dim tDocLock As DocumentLock = Nothing                                      'lock the active document so that it can't be edited by accident
        Dim acTrans As Transaction = Nothing                                        'our Transaction object

        'Start with a clean collection
        selectObjectsFromLtgProperties_PropItem.resetCollections()
        Try

            'we "own" the active document which has to be unlocked again before leaving
            tActDoc = TORTERIOAcConn.AcadDocument_Current
            tDwgEd = tActDoc.Editor
            tDocLock = tActDoc.LockDocument
            'begin a transaction
            acTrans = tActDoc.Database.TransactionManager.StartTransaction
            Dim tOIDs As ObjectIdCollection = Nothing
            ' A pickfirst selection made before the command takes precedence. A single pipe/line
            ' is prompted for only when that selection is empty.
            Dim tSelected As PromptSelectionResult = tDwgEd.SelectImplied
            If tSelected IsNot Nothing AndAlso tSelected.Status = PromptStatus.OK AndAlso tSelected.Value.Count > 0 Then
                tOIDs = New ObjectIdCollection(tSelected.Value.GetObjectIds())
            Else
                'No objects selected, select one a single pipe
                Dim tEntRes As PromptEntityResult = OPCADTools.OPSelectSingle_OPModule(tDwgEd, OPModuleItem, "Select a pipe/line: ", "This was not a valid pipe/line.", TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                If tEntRes IsNot Nothing AndAlso tEntRes.Status = PromptStatus.OK AndAlso tEntRes.ObjectId.IsValid Then
                    tOIDs = New ObjectIdCollection
                    tOIDs.Add(tEntRes.ObjectId)
                Else
                    'No objects selected, so show message and cancel function
                    TORTERIOAcConn.AcSendMessage("No valid pipe/line selected, function cancelled.", True, False, True)

                End If
            End If

            If tOIDs IsNot Nothing AndAlso tOIDs.Count > 0 Then
                ' Picked objects are added with False; geometry and blocks found later are added
                ' with True.
                For Each tOid As ObjectId In tOIDs

                    'Add first objects ID and the search criteria (by geometry only or not)
                    selectObjectsFromLtgProperties_PropItem.addItem(acTrans, tOid, OPModuleItem, False)
                Next

                'Check if the search creteria where filled in
                If selectObjectsFromLtgProperties_PropItem.isValid Then

                    'Search and add more geom-elements
                    Dim tObjectsOIDs As ObjectIdCollection = OPCADTools.OPSelection_OPModule_Geom(tDwgEd, OPModuleItem, False, "", TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)

                    'Add them to the list if any
                    If tObjectsOIDs IsNot Nothing Then
                        For Each tOid As ObjectId In tObjectsOIDs
                            selectObjectsFromLtgProperties_PropItem.addItem(acTrans, tOid, OPModuleItem, True)
                        Next
                    End If

                    'Check if any blocks near to the geometry complyes with the property search criteria given
                    For Each tOid As ObjectId In TORTERIOAcTools.getModelSpace(acTrans, tActDoc.Database, OpenMode.ForRead)
                        ' Only block references in model space are passed to the filter, and
                        ' erased ones are skipped.
                        If tOid.IsValid AndAlso Not tOid.IsErased AndAlso tOid.ObjectClass.DxfName = "INSERT" Then
                            selectObjectsFromLtgProperties_PropItem.addItem(acTrans, tOid, OPModuleItem, True)
                        End If
                    Next
                    'End the transaction
                    acTrans.Dispose()
                    acTrans = Nothing
                    'and the selection will be passed on to the users next command
                    selectObjectsFromLtgProperties_PropItem.selectInEditor(tDwgEd)

                Else

                    ' Reached when none of the picked objects supplied valid search criteria.
                    TORTERIOMessaging.MessageAdd("Error: no LTG-Objects selected", "TORTERIO.TalriVan.ObjectProperties_LTG.selectObjectsFromLtgProperties", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)

                End If

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error orrcured during BreakCurveObject.", "TORTERIO.TalriVan.ObjectProperties_LTG.selectObjectsFromLtgProperties", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        Finally
            'above code everything is done (al under try)
            'so no more cleaning need, except for the weak one.
            'This one is under the finally, used to clean up (task are done in all conditions under try and catch)
            If acTrans IsNot Nothing Then 'The transaction object is isusable when disposed
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If tDocLock IsNot Nothing Then 'shlould be done (in ever situation, under try or catch), DocumentLock object is isusable when disposed
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Converts every ObjectProperties_LTG object to ObjectProperties2_LTG data, then updates
    ''' labels, all in one transaction. Any exception disposes it uncommitted, so nothing done
    ''' through tTrans is kept.
    ''' </summary>
    Public Sub updateLinesFromV1toV2()
        ' Last exception message ID before the run; it is compared after Finally to decide whether
        ' messages logged during the run are shown.
        Dim tSafeMessageCheck As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception)

        'work with active document
        Dim tActDoc As Document = TORTERIOAcConn.AcadDocument_Current
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrans As Transaction = Nothing

        Try
            Dim tObjects As List(Of ObjectProperties_LTG) = ObjectProperties_LTG.getGeomFromDrawing
            If tObjects IsNot Nothing AndAlso tObjects.Count > 0 Then
                ' The lock and the transaction are taken only when there is something to convert.
                tDocLock = tActDoc.LockDocument
                tTrans = tActDoc.Database.TransactionManager.StartTransaction
                For Each tProp_V1 As ObjectProperties_LTG In tObjects
                    Dim tProp_V2 As New ObjectProperties2_LTG
                    ' Defaults come first, so a V2 property with no same-named V1 property, or
                    ' whose V1 value is Nothing, keeps its default.
                    tProp_V2.resetToDefaults()
                    'Copy all properies from instance 1 to instance 2
                    Dim tPropArray_V1() As PropertyInfo = GetType(ObjectProperties_LTG).GetProperties()
                    Dim tPropArray_V2() As PropertyInfo = GetType(ObjectProperties2_LTG).GetProperties()
                    ' Keys are upper-cased so names match regardless of case. Add throws if two V2
                    ' properties differ only in case, and that aborts the whole conversion.
                    Dim tPropDictionary_V2 As New Dictionary(Of String, PropertyInfo)

                    For Each tPropItem_V2 As PropertyInfo In tPropArray_V2
                        tPropDictionary_V2.Add(tPropItem_V2.Name.ToUpper, tPropItem_V2)
                    Next

                    For Each tpropItem_V1 As PropertyInfo In tPropArray_V1
                        If tpropItem_V1.CanWrite AndAlso tPropDictionary_V2.ContainsKey(tpropItem_V1.Name.ToUpper) Then
                            Dim tDataTmp As Object = tpropItem_V1.GetValue(tProp_V1)
                            If tDataTmp IsNot Nothing Then
                                tPropDictionary_V2.Item(tpropItem_V1.Name.ToUpper).SetValue(tProp_V2, tDataTmp)
                            End If
                        End If
                    Next
                    tProp_V2.saveDataToObject(tActDoc, tTrans, True)
                Next
                updateLabelsFromV1toV2(tActDoc, tTrans)
                ' Labels are updated inside the same transaction, before the single commit.
                tTrans.Commit()
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No objects of type '" & GetType(ObjectProperties_LTG).Namespace & "' found. Function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error occured.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        Finally
            'above code everything is done (al under try)
            'so no more cleaning need, except for the weak one.
            'This one is under the finally, used to clean up (task are done in all conditions under try and catch)
            If tTrans IsNot Nothing Then 'The transaction object is isusable when disposed
                tTrans.Dispose()
                tTrans = Nothing
            End If
            If tDocLock IsNot Nothing Then 'shlould be done (in ever situation, under try or catch), DocumentLock object is isusable when disposed
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try

        If tSafeMessageCheck < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tSafeMessageCheck, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, Nothing, False, False)
        End If
    End Sub

#End Region

End Class
