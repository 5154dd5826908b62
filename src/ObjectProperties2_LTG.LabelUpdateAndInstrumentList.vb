' Migrates label XData from one registered application name to another, and moves instrument-list
' data between drawing blocks and the "InstrumentList" sheet of an existing XLSX workbook through
' EPPlus. The export reads attribute values of matching dynamic blocks into memory, keys them by
' an accept counter and passes each row to updateXls2FromGeomInfo. The import walks the sheet's
' handle column and passes each row to updateGeomFromXls2. Both check the sheet with
' testXls2Structure first, dispose the transaction before saving and disposing the package in
' Finally, and show the message log at the end if it grew during the call.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Partial Public Class ObjectProperties2_LTG
 Inherits ObjectPropertiesBase

#Region "functions"
#End Region

#Region "Common-Commands, Methods and Functions"
 ''' <summary>
 ''' Works inside the caller's transaction and never commits it, so the rewritten XData only
 ''' persists when the caller commits TrAct.
 ''' </summary>
 Public Sub updateLabelsFromV1toV2(ByRef AcadDoc As Document, ByRef TrAct As Transaction)
  Try
   Dim OPM_LTG As OPModules.OPModuleItem = OPModules.getOPModuleItem(GetType(ObjectProperties_LTG))

   Dim AcadEdit As Editor = AcadDoc.Editor
   ' Looks up label blocks of the module registered for ObjectProperties_LTG, the V1 class, not
   ' this V2 class.
   Dim SSet_Label As ObjectIdCollection = OPCADTools.OPSelection_OPModule_Label(AcadEdit, OPM_LTG, False, "", TORTERIOMessaging.MsgTypes.TraceItem6)
   If (Not SSet_Label Is Nothing) AndAlso (SSet_Label.Count > 0) Then
    For Each objID_I As ObjectId In SSet_Label
     If objID_I.IsValid AndAlso Not objID_I.IsErased Then
      Dim BlReference_OPLabel As BlockReference = TrAct.GetObject(objID_I, OpenMode.ForWrite)

      Dim XDataOPLabel As ResultBuffer = BlReference_OPLabel.XData
      Dim XDataFound_OPLabelV1 = False
      Dim XDataFound_OPLabelV2 = False
      Dim XDataRebuilt As New ResultBuffer
      Dim XDataRebuilt_OK = False
      ' Entries are collected only from the V1 app-name entry up to the next application's entry.
      ' The app-name entry is written under the V2 name, and the values after it are copied
      ' unchanged.
      For Each TVItem As TypedValue In XDataOPLabel
       If TVItem.TypeCode = 1001 AndAlso TVItem.Value.ToString = "TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties_LTG....OPLabel" Then
        XDataFound_OPLabelV1 = True
       ElseIf TVItem.TypeCode = 1001 AndAlso TVItem.Value.ToString = "TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel" Then
        XDataFound_OPLabelV2 = True
        XDataFound_OPLabelV1 = False
        Exit For
       ElseIf TVItem.TypeCode = 1001 Then
        XDataFound_OPLabelV1 = False
       End If
       If XDataFound_OPLabelV1 Then
        XDataRebuilt_OK = True
        If TVItem.TypeCode = 1001 Then
         XDataRebuilt.Add(New TypedValue(TVItem.TypeCode, "TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel"))
        Else
         XDataRebuilt.Add(New TypedValue(TVItem.TypeCode, TVItem.Value))
        End If
       End If
      Next
      ' The write happens only when a V1 group was copied and no V2 group exists.
      If XDataRebuilt_OK AndAlso Not XDataFound_OPLabelV2 Then
       Dim AcadRegAppTable As RegAppTable = TrAct.GetObject(BlReference_OPLabel.Database.RegAppTableId, OpenMode.ForRead)
       ' An XData application name must be registered in the RegAppTable before XData using it is
       ' assigned. The table is upgraded to write only when a record has to be added.
       If Not AcadRegAppTable.Has("TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel") Then
        Dim NewRegAppTableRecord As New RegAppTableRecord
        NewRegAppTableRecord.Name = "TORTERIO_ObjectProperties....TORTERIO.TalriVan.ObjectProperties2_LTG....OPLabel"
        If Not AcadRegAppTable.IsWriteEnabled Then AcadRegAppTable.UpgradeOpen()
        AcadRegAppTable.Add(NewRegAppTableRecord)
        TrAct.AddNewlyCreatedDBObject(NewRegAppTableRecord, True)
       End If
       ' Assigning XData replaces only the groups whose application names it contains, so the V1
       ' group stays on the block beside the new V2 copy.
       BlReference_OPLabel.XData = XDataRebuilt
      End If
      Debug.Print("")
     End If
    Next
   End If
  Catch ex As Exception
   ' An exception ends processing of the remaining labels. Labels already changed in TrAct keep
   ' their changes.
   MessageAdd2("Unknown error occured.", ex, TORTERIOMessaging.MsgTypes.Err, False)
  End Try
 End Sub
#End Region

#Region "XLSX-Functions, common part"
 ''' <summary>
 ''' Writes into an existing workbook. A path that does not exist cancels the export instead of
 ''' creating a file.
 ''' </summary>
 Public Sub ItemListXLS_DwgToXlsx()
  Dim LastErrorID_Old As Long = TORTERIOMessaging.MessagesLastID()
  Dim XlSFileName As String = getXlsxFileName("", "Select File to save drawing-data to:")

  If XlSFileName.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(XlSFileName) Then
   Dim XlS As OfficeOpenXml.ExcelPackage = Nothing
   Dim SaveXlsData As Boolean = False

   Dim AcadDb As Database = TORTERIOAcConn.AcadDocDatabase_Current
   Dim AcTrans As Transaction = Nothing

   Try
    XlS = New OfficeOpenXml.ExcelPackage(My.Computer.FileSystem.GetFileInfo(XlSFileName))
    Dim XlSSheet As OfficeOpenXml.ExcelWorksheet = XlS.Workbook.Worksheets("InstrumentList")

    If testXls2Structure(XlSSheet) Then
     ' The transaction is only read from and is disposed without Commit in Finally, so the drawing
     ' is not changed.
     If AcTrans Is Nothing Then AcTrans = TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.StartTransaction
     ' Collects references to dynamic blocks whose names match "POE_52_*".
     Dim SSet_ItemList As ObjectIdCollection = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(TORTERIOAcConn.AcadDocEditor_Current, AcTrans, "POE_52_*", "*", True, False, "")
     If Not SSet_ItemList Is Nothing AndAlso SSet_ItemList.Count > 0 Then
      Dim SortedList_ItemListData As New SortedList(Of String, SortedList(Of String, String))
      Dim Idx As Integer = 0

      For Each objID_Item As ObjectId In SSet_ItemList
       If objID_Item.IsValid AndAlso Not objID_Item.IsErased Then
        Dim BlkRef_Item As BlockReference = AcTrans.GetObject(objID_Item, OpenMode.ForRead)

        Dim SortedList_Attributes As New SortedList(Of String, String)

        For Each objID_Att As ObjectId In BlkRef_Item.AttributeCollection
         If objID_Att.IsValid AndAlso Not objID_Att.IsErased Then
          Dim AttRef_Att As AttributeReference = AcTrans.GetObject(objID_Att, OpenMode.ForRead)

          ' Tags are compared in upper case. For a repeated tag, the first value is kept and the
          ' repeat is reported.
          If SortedList_Attributes.ContainsKey(AttRef_Att.Tag.ToUpper) Then
           MessageAdd2("Multiple attribute with same name in block '" & BlkRef_Item.Name & "' / Handle: &h" & Hex(BlkRef_Item.Handle.Value), TORTERIOMessaging.MsgTypes.Err)
          Else
           SortedList_Attributes.Add(AttRef_Att.Tag.ToUpper, AttRef_Att.TextString)
          End If
         End If
        Next

        Dim UniqKey As String = ""
        Dim tagLTG As ObjectProperties2_LTG = Nothing

        ' A block is exported only if its handle attribute is filled and getLtgFromHandle resolves
        ' it. Blocks without attributes are skipped silently.
        If Not SortedList_Attributes Is Nothing AndAlso SortedList_Attributes.Count > 0 Then
         If SortedList_Attributes.ContainsKey(cXLS2AttNameHandle) Then
          Dim BlRefHandlePipe As String = SortedList_Attributes.Item(cXLS2AttNameHandle)
          If Not String.IsNullOrWhiteSpace(BlRefHandlePipe) Then
           tagLTG = Me.getLtgFromHandle(AcadDb, AcTrans, SortedList_Attributes(cXLS2AttNameHandle))
           If Not tagLTG Is Nothing Then
            Idx += 1
            ' The key is the ten-digit accept count, so the SortedList keeps selection order. For
            ' example, the third accepted block gets "0000000003".
            UniqKey = Format(Idx, "0000000000")
           End If
          Else
           MessageAdd2("Invalid handle to pipe in block '" & BlkRef_Item.Name & "' / Handle: &h" & Hex(BlkRef_Item.Handle.Value), TORTERIOMessaging.MsgTypes.Err)
          End If
         Else
          MessageAdd2("No attribute for handle to pipe in block '" & BlkRef_Item.Name & "' / Handle: &h" & Hex(BlkRef_Item.Handle.Value), TORTERIOMessaging.MsgTypes.Err)
         End If
        End If

        If Not SortedList_Attributes Is Nothing AndAlso SortedList_Attributes.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(UniqKey) Then
         If Not SortedList_ItemListData.ContainsKey(UniqKey) Then
          ' Stores the block's own handle in hex with a "&h" prefix. For example, handle 255
          ' becomes "&hFF".
          SortedList_Attributes.Add("BLREFHANDLE", "&h" & Hex(BlkRef_Item.Handle.Value))
          SortedList_ItemListData.Add(UniqKey, SortedList_Attributes)
         Else
          MessageAdd2("Multiple blocks with same key '" & UniqKey & "'", TORTERIOMessaging.MsgTypes.Err)
         End If
        Else
         'no message, because not every block has to be handled
        End If
       End If
      Next

      If SortedList_ItemListData.Count > 0 Then
       ' Data rows start at cXLS2StartRow below header row cXLS2HeaderRow, the same rows the
       ' import scans and testXls2Structure checks.
       Dim RowNo_Ini As Integer = cXLS2StartRow
       For Each kvp As KeyValuePair(Of String, SortedList(Of String, String)) In SortedList_ItemListData
        ' Each entry fills the next row down from cXLS2StartRow. Headers in cXLS2HeaderRow are
        ' passed so columns can be located.
        updateXls2FromGeomInfo(AcadDb, AcTrans, XlSSheet, cXLS2HeaderRow, RowNo_Ini, kvp)
        RowNo_Ini += 1
        SaveXlsData = True
       Next
      Else
       MessageAdd2("No (valid) geometry objects for item-list to be exported, function cancelled.", MsgTypes.Err)
      End If
     Else
      MessageAdd2("No geometry objects for item-list found in drawing (blocks 'POE_52_*'), function cancelled.", MsgTypes.Err)
     End If
    Else
     MessageAdd2("Excel file content does not match.", MsgTypes.Err)
    End If

   Catch ex As Exception
    ' Any error clears SaveXlsData so the Finally block does not try to save.
    If ex.GetType.Name.ToUpper Like "IOEXCEPTION" Then
     ' Like without wildcards compares the whole type name, so only an exception whose type is
     ' named IOException gets the "file opened" message. Its subclasses fall to the generic
     ' message.
     MessageAdd("Error saving file '" & XlSFileName & "', the file seems to be opened.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx", ex, MsgTypes.Err)
    Else
     MessageAdd2("Unknown error", ex, MsgTypes.Err)
    End If
    SaveXlsData = False
   Finally
    Dim txtExportStatus As String = "Excel export finished"
    ' The transaction is released before the workbook is saved.
    If Not AcTrans Is Nothing Then
     AcTrans.Dispose()
     AcTrans = Nothing
    End If
    If Not XlS Is Nothing Then
     ' The status suffix is added only when a save was attempted. Without any written row, the
     ' message stays "Excel export finished".
     If SaveXlsData Then
      Try
       XlS.Save()
       txtExportStatus = txtExportStatus & " successfully."
      Catch ex As Exception
       MessageAdd("Error saving file '" & XlSFileName & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx", ex, MsgTypes.Err)
       txtExportStatus = txtExportStatus & " with errors."
      End Try
     End If

     Try
      XlS.Dispose()
     Catch ex As Exception
     Finally
      XlS = Nothing
     End Try
     ' The status is only shown when the package was created. If opening the file failed, only the
     ' error log appears.
     TORTERIOAcConn.AcSendMessage(txtExportStatus, True, False, True)
    End If
   End Try
  Else
   MessageAdd("No (valid) file selected, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx", Nothing, MsgTypes.Err)
  End If

  If TORTERIOMessaging.MessagesErrOccured(LastErrorID_Old) Then TORTERIOMessaging.MessagesShow(LastErrorID_Old, MsgTypes.Err, Nothing, False, False)

 End Sub
 ''' <summary>
 ''' Reads handles from the sheet and updates the referenced blocks in one transaction, which is
 ''' committed only if at least one block reference was handled.
 ''' </summary>
 Public Sub ItemListXLS_XlsxToDwg()
  Dim LastErrorID_Old As Long = TORTERIOMessaging.MessagesLastID()
  Dim XlSFileName As String = getXlsxFileName("", "Select File to update drawing-data from:")

  Dim UpdateInfo As String = "Excel import finished"

  If XlSFileName.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(XlSFileName) Then
   Dim XlS As OfficeOpenXml.ExcelPackage = Nothing
   Dim SaveXlsData As Boolean = False

   Dim AcadDocument As Document = TORTERIOAcConn.AcadDocument_Current
   Dim AcadDatabase As Database = TORTERIOAcConn.AcadDocDatabase_Current
   Dim AcadTrans As Transaction = Nothing

   Try
    XlS = New OfficeOpenXml.ExcelPackage(My.Computer.FileSystem.GetFileInfo(XlSFileName))
    Dim XlSSheet As OfficeOpenXml.ExcelWorksheet = XlS.Workbook.Worksheets("InstrumentList")

    If testXls2Structure(XlSSheet) Then
     AcadTrans = AcadDatabase.TransactionManager.StartTransaction

     ' The scan starts at data row cXLS2StartRow in the handle column. Up to ten blank handle
     ' cells in a row are skipped, and the eleventh consecutive blank ends the scan. Any filled
     ' cell resets the count, even if its handle finds no object.
     Dim rowEmpty As Integer = 0
     Dim rowNo As Integer = cXLS2StartRow
     Do
      Dim XlRange As OfficeOpenXml.ExcelRange = XlSSheet.Cells(rowNo, cXLS2BlockHandleColumn)
      If Not XlRange Is Nothing AndAlso Not XlRange.Value Is Nothing AndAlso XlRange.Text.Trim.Length > 0 Then
       ' The cell text is converted with VB string-to-Long conversion. Text that cannot be
       ' converted throws, and the outer Catch ends the whole import without commit.
       Dim handle As Long = CType(XlRange.Value.ToString, Long)
       ' Handles that find no object, or objects that are not block references, are skipped but
       ' still count as filled rows.
       Dim objBase As DBObject = TORTERIOAcTools.getObjectByHandle(AcadTrans, AcadDatabase, handle, OpenMode.ForRead)
       If Not objBase Is Nothing Then
        Dim objBlref As BlockReference = TryCast(objBase, BlockReference)
        If Not objBlref Is Nothing Then
         updateGeomFromXls2(AcadTrans, objBlref, XlSSheet, cXLS2HeaderRow, rowNo)

         SaveXlsData = True
        End If
       End If
       rowEmpty = 0
      Else
       rowEmpty += 1
       If rowEmpty > 10 Then Exit Do
      End If
      rowNo += 1
     Loop

     ' The same flag drives both the drawing commit and the workbook save below.
     If SaveXlsData Then
      AcadTrans.Commit()
     End If
    Else
     MessageAdd2("Excel file content does not match.", MsgTypes.Err)
    End If
   Catch ex As Exception
    MessageAdd2("Unknown error", ex, MsgTypes.Err)
   Finally
    If Not AcadTrans Is Nothing Then
     AcadTrans.Dispose()
     AcadTrans = Nothing
    End If
    If Not XlS Is Nothing Then
     ' The status text gets a suffix only when the save fails. A successful save leaves it
     ' unchanged.
     If SaveXlsData Then
      Try
       XlS.Save()
      Catch ex As Exception
       MessageAdd("Error saving file '" & XlSFileName & "'.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex, MsgTypes.Err)
       UpdateInfo = UpdateInfo & " with errors (during XLSX-Update)."
      End Try
     End If

     Try
      XlS.Dispose()
     Catch ex As Exception
     Finally
      XlS = Nothing
     End Try
    End If

    TORTERIOAcConn.AcSendMessage(UpdateInfo, True, False, True)
   End Try
  Else
   MessageAdd("No (valid) file selected, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", Nothing, MsgTypes.Err)
  End If

  ' Unlike the export, this shows the log when any message was added since the start, not only
  ' error messages.
  If LastErrorID_Old < TORTERIOMessaging.MessagesLastID Then TORTERIOMessaging.MessagesShow(LastErrorID_Old, MsgTypes.Err, Nothing, False, False)
 End Sub
 ''' <summary>
 ''' Accepts the sheet only if it exists, since a missing "InstrumentList" worksheet arrives here as
 ''' Nothing, and if its header row holds "LINE-ID" in column 3, compared without case.
 ''' </summary>
 Private Function testXls2Structure(ByRef XlsSheet As OfficeOpenXml.ExcelWorksheet) As Boolean
  Dim testOK As Boolean = True

  'Check Base-Sheet
  If testOK Then
   testOK = Not XlsSheet Is Nothing
   If Not testOK Then
    MessageAdd2("XLSX-File is not a valid Item-List file (structure of the file does not meet the rules), function cancelled.", MsgTypes.Err)
   End If
  End If

  If testOK Then
   ' Text is the displayed cell value, so a cell reading "Line-ID" passes after upper-casing.
   testOK = (XlsSheet.Cells(cXLS2HeaderRow, 3).Text.ToUpper() = "LINE-ID")
   If Not testOK Then
    MessageAdd2("XLSX-File is not a valid Item-List file (structure of the file does not meet the rules, Cell 8,3 <> 'Line-ID'), function cancelled.", MsgTypes.Err)
   End If
  End If

  Return testOK
 End Function
#End Region

End Class
