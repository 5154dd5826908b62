' Groups drawing objects into selection sets keyed by their DN, LINE_ID and PIPE_CLASS values,
' then hands all the gathered objects to the AutoCAD editor as the implied selection. Block
' references supply the three values from attributes, and curves supply them through
' getDataFromObject. Each group lives in one shared sorted list, so the groups persist across
' addItem calls until resetCollections is called. A typical sequence is resetCollections, then
' addItem for each object, then isValid, and selectInEditor only when isValid returns True.
Imports System.Collections.Generic

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Partial Public Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase

#Region "Read Attributes, Extended Data"

    ''' <summary>
    ''' Returns the attribute's value, or an empty string if the lookup throws for any reason.
    ''' </summary>
    Private Function getAttValue(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, AttTag As String) As String
        Dim Res As String = ""
        Try
            Res = BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, AttTag)
        Catch ex As Exception
            Res = ""
        End Try
        Return Res
    End Function

#End Region

    'Use for select
    'Group by DN, LINE_ID and PIPE_CLASS
    'BlockRef with AttValues
    'Curve with NOD Values
    Friend Class selectObjectsFromLtgProperties_PropItem
        ''' <summary>
        ''' Shared by every caller and created lazily on the first add. The key from getKey means
        ''' the list is ordered by DN, then LINE_ID, then PIPE_CLASS.
        ''' </summary>
        Private Shared pselLtgProperties As SortedList(Of String, selectObjectsFromLtgProperties_PropItem) = Nothing
        Private Const pKeySeparator As String = "|"
        ''' <summary>
        ''' Private, so groups are created only by addItem, always starting with the one object that
        ''' caused the group to be made.
        ''' </summary>
        Private Sub New(ByVal DN As String, LINE_ID As String, PIPE_CLASS As String, ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId)
            pPOE_DN = DN
            pPOE_LINE_ID = LINE_ID
            pPOE_PIPE_CLASS = PIPE_CLASS
            pObjIDs = New ObjectIdCollection
            pObjIDs.Add(ObjID)
        End Sub
        Private pPOE_DN As String
        Private pPOE_LINE_ID As String
        Private pPOE_PIPE_CLASS As String
        Private pObjIDs As ObjectIdCollection = Nothing
        ''' <summary>
        ''' Drops the whole list; the next addItem starts again from an empty one.
        ''' </summary>
        Friend Shared Sub resetCollections()
            If Not pselLtgProperties Is Nothing Then
                pselLtgProperties.Clear()
                pselLtgProperties = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Returns True when the object was placed in a group, including when it was already in
        ''' that group. When addOnlyIfPropsMatching is True, an object whose key has no group yet is
        ''' left out and False is returned.
        ''' </summary>
        Private Shared Function addItem(ByVal DN As String, LINE_ID As String, PIPE_CLASS As String, ByRef ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                                        addOnlyIfPropsMatching As Boolean) As Boolean
            Dim Res As Boolean = False
            If pselLtgProperties Is Nothing Then pselLtgProperties = New SortedList(Of String, selectObjectsFromLtgProperties_PropItem)
            Dim key As String = getKey(DN, LINE_ID, PIPE_CLASS)
            If pselLtgProperties.ContainsKey(key) Then
                Dim SelLtgItem As selectObjectsFromLtgProperties_PropItem = pselLtgProperties(key)
                ' Skipping IDs already present keeps repeated adds of the same object from
                ' duplicating it in the final selection.
                If Not SelLtgItem.pObjIDs.Contains(ObjID) Then SelLtgItem.pObjIDs.Add(ObjID)
                Res = True
            Else
                If Not addOnlyIfPropsMatching Then
                    Dim SelLtgItem As New selectObjectsFromLtgProperties_PropItem(DN, LINE_ID, PIPE_CLASS, ObjID)
                    pselLtgProperties.Add(key, SelLtgItem)
                    Res = True
                End If
            End If
            Return Res
        End Function
        ''' <summary>
        ''' Reads the grouping values from the object and delegates to the private overload. Any
        ''' type other than a block reference or a curve yields False.
        ''' </summary>
        Friend Shared Function addItem(ByRef TrAct As Transaction, ByRef ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId, ByRef OPModuleItem As OPModules.OPModuleItem,
                                       addOnlyIfPropsMatching As Boolean) As Boolean
            Dim Res As Boolean = False
            Dim POE_DN As String = ""
            Dim POE_LINE_ID As String = ""
            Dim POE_PIPE_CLASS As String = ""
            Try
                Dim DBO As DBObject = TrAct.GetObject(ObjID, OpenMode.ForRead)
                If TypeOf DBO Is BlockReference Then
                    Dim BlRef As BlockReference = CType(DBO, BlockReference)
                    Dim RC As Boolean = True
                    ' RC stops at the first missing attribute. A block reference lacking any of
                    ' the three tags is not grouped at all.
                    If RC Then
                        Dim Att As AttributeReference = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "POE_DN", OpenMode.ForRead)
                        If Not Att Is Nothing Then POE_DN = Att.TextString Else RC = False
                    End If
                    If RC Then
                        Dim Att As AttributeReference = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "POE_LINE_ID", OpenMode.ForRead)
                        If Not Att Is Nothing Then POE_LINE_ID = Att.TextString Else RC = False
                    End If
                    If RC Then
                        Dim Att As AttributeReference = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "POE_PIPE_CLASS", OpenMode.ForRead)
                        If Not Att Is Nothing Then POE_PIPE_CLASS = Att.TextString Else RC = False
                    End If
                    If RC Then Res = addItem(POE_DN, POE_LINE_ID, POE_PIPE_CLASS, ObjID, addOnlyIfPropsMatching)
                ElseIf TypeOf DBO Is Curve Then
                    ' A curve is grouped only when getDataFromObject returns data for it.
                    Dim POEObject = DirectCast(getDataFromObject(ObjID, TrAct, OPModuleItem), ObjectProperties2_LTG)
                    If Not POEObject Is Nothing Then Res = addItem(POEObject.POE_DN, POEObject.POE_LINE_ID, POEObject.POE_PIPE_CLASS, ObjID, addOnlyIfPropsMatching)
                Else

                End If
            Catch ex As System.Exception
                ' The failure is logged rather than rethrown, and the object is treated as not
                ' added. For example, a handle value of 255 is shown as "&hFF".
                Dim hstr As String = " (Handle: unknown)."
                If ObjID.IsValid Then hstr = " (Handle: &h" & Hex(ObjID.Handle.Value) & ")."
                MessageAdd("Error getting info 'TalriVan' from object" & hstr,
                           "TORTERIO.TalriVan.ObjectProperties_LTG.selectObjectsFromLtgProperties_PropItem.addItem", ex, MsgTypes.Default, False, Nothing)
            End Try
            Return Res
        End Function

        ''' <summary>
        ''' False both before any add and after resetCollections.
        ''' </summary>
        Friend Shared Function isValid() As Boolean
            Return (Not pselLtgProperties Is Nothing AndAlso pselLtgProperties.Count > 0)
        End Function
        ''' <summary>
        ''' Expects the list to exist, so callers check isValid first. Objects are passed in key
        ''' order, and within each group in the order they were added.
        ''' </summary>
        Friend Shared Sub selectInEditor(ByRef AcadDocED As Editor)
            Dim totSelObjectIds As New ObjectIdCollection
            For Each SelProp As selectObjectsFromLtgProperties_PropItem In pselLtgProperties.Values
                For Each ObjID As ObjectId In SelProp.pObjIDs
                    totSelObjectIds.Add(ObjID)
                Next
            Next
            ' The upper bound is Count - 1, so three gathered IDs give an array of indices 0 to 2.
            Dim SSa(totSelObjectIds.Count - 1) As ObjectId
            totSelObjectIds.CopyTo(SSa, 0)
            AcadDocED.SetImpliedSelection(SSa)
            AcadDocED.UpdateScreen()
        End Sub
        ''' <summary>
        ''' Trimming and upper-casing make keys case- and padding-insensitive, so " dn50 ", "l1" and
        ''' "a" give "DN50|L1|A".
        ''' </summary>
        Friend Shared Function getKey(ByVal DN As String, LINE_ID As String, PIPE_CLASS As String) As String
            Return DN.Trim.ToUpper & pKeySeparator & LINE_ID.Trim.ToUpper & pKeySeparator & PIPE_CLASS.Trim.ToUpper
        End Function
    End Class

    'End of Class ObjectProperties2_LTG
End Class

