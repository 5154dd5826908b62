' Imports an Excel line list into the piping geometry of the current AutoCAD drawing, and maps one
' drawing object's properties onto a worksheet row by its column headers. The import reads the
' module's geometry from the drawing once. It then walks the rows of the "POE_LINE_LIST" sheet,
' and for each tagged row it finds the objects whose fluid code, unit, section and line number
' match and updates them. All updates run inside one document lock and one transaction, and a
' status is written into each row. The workbook is saved only after that transaction has
' committed. Messages logged during the run are shown at the end.
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Math
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports Autodesk.AutoCAD.Geometry
Imports OfficeOpenXml

Partial Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase
    ''' <summary>
    ''' Runs the whole import in order: pick the file, open the sheet, check its structure, collect
    ''' the drawing geometry, then process the rows. When the structure check fails nothing further
    ''' runs, and the final message carries no error suffix.
    ''' </summary>
    Public Sub LineListXLS_XlsxToDwg()
        ' Remembers the newest message ID before any work starts, so that at the end only the
        ' messages added during this run are shown.
        Dim iMsgID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.DEBUG_UserInfo)
        Dim XlsFileName As String = Me.getXlsxFileName("", "Select File to update drawing-data from:")
        Dim sMsgXLS2DWG As String = "Excel import finished"
        ' A blank or whitespace-only name, or a path that does not exist, takes the cancel branch
        ' at the bottom. No workbook is opened in that case and no final status message is sent.
        If XlsFileName.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(XlsFileName) Then
            Dim xlPkg As ExcelPackage = Nothing
            Dim xlSave As Boolean = False
            Try
                xlPkg = New ExcelPackage(My.Computer.FileSystem.GetFileInfo(XlsFileName))
                Dim ws As ExcelWorksheet = xlPkg.Workbook.Worksheets("POE_LINE_LIST")
                If Me.testXlsStructure(ws) Then
                    ' The geometry is read from the drawing once, and every row is matched against
                    ' this in-memory list rather than against the drawing.
                    Dim GeomsFromDwg As List(Of ObjectProperties2_LTG) = Me.getGeomFromDrawing
                    If Not GeomsFromDwg Is Nothing AndAlso GeomsFromDwg.Count > 0 Then
                        ' Data rows start at cXLSStartRow; the header row passed to the
                        ' helpers is cXLSHeaderRow.
                        Dim row As Integer = cXLSStartRow
                        ' Counts consecutive rows that have no tag. Any tagged row resets it to
                        ' zero, so gaps between data blocks are stepped over.
                        Dim rCountEmptyCells As Integer = 0
                        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                        Dim oDoc As Autodesk.AutoCAD.ApplicationServices.Document = TORTERIOAcConn.AcadDocument_Current
                        Dim t As Transaction = Nothing
                        Try
                            ' One lock and one transaction cover every row. An exception on any
                            ' row before the commit therefore discards the geometry changes made
                            ' for the earlier rows as well, because disposing an uncommitted
                            ' transaction aborts it.
                            docLock = oDoc.LockDocument
                            t = oDoc.Database.TransactionManager.StartTransaction
                            Do
                                Dim c As ExcelRange = ws.Cells(row, 2) 'POE_TAG
                                ' Column 2 holds the tag. A row is processed only when this cell
                                ' has a value with non-blank text, even if its key columns are
                                ' filled.
                                If Not c Is Nothing AndAlso Not c.Value Is Nothing AndAlso c.Text.Trim.Length > 0 Then
                                    'cells may not be empty
                                    Dim oFound As List(Of ObjectProperties2_LTG) = Me.findGeomFromXlsInfo(ws, cXLSHeaderRow, row, GeomsFromDwg)

                                    ' One row can update several objects, because every object
                                    ' that shares all four key values is returned.
                                    If Not oFound Is Nothing AndAlso oFound.Count > 0 Then
                                        Me.updateGeomFromXlsInfo(oDoc, t, ws, cXLSHeaderRow, row, oFound)
                                        ' The status is written only to the in-memory sheet. It
                                        ' reaches the file only if the workbook is saved in the
                                        ' outer Finally.
                                        ws.Cells(row, cXLS2FilenameColumn).Value = "GeomUpdated"
                                    Else
                                        ws.Cells(row, cXLS2FilenameColumn).Value = "Geom not found"
                                    End If
                                    rCountEmptyCells = 0
                                Else
                                    rCountEmptyCells += 1
                                    ' The loop stops on the 11th consecutive untagged row.
                                    ' Example: data ends at row 19 and rows 20 to 30 are empty, so
                                    ' the counter reaches 11 at row 30 and the loop exits. A tag
                                    ' in row 29 would have reset the counter and the scan would
                                    ' continue.
                                    If rCountEmptyCells > 10 Then
                                        Exit Do
                                    End If
                                End If
                                row = row + 1
                            Loop
                            ' The commit happens only after the whole sheet has been walked.
                            ' xlSave is set after it, so a commit that throws leaves the workbook
                            ' unsaved.
                            t.Commit()
                            sMsgXLS2DWG &= " successfully."
                            xlSave = True
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd("Error updating info's in module: '" & Me.OPModule_DisplayName & "'.",
                                                    "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex,
                                                    TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
                            ' On this path the transaction is never committed. The Finally
                            ' disposes it, which rolls back the geometry changes, and xlSave stays
                            ' False, so the row statuses are not written to the file either.
                            sMsgXLS2DWG &= " with errors (during geometry update)."
                        Finally
                            ' The transaction is disposed before the document lock because it was
                            ' started while the lock was held.
                            If Not t Is Nothing Then
                                t.Dispose()
                                t = Nothing
                            End If
                            If Not docLock Is Nothing Then
                                docLock.Dispose()
                                docLock = Nothing
                            End If
                        End Try
                    Else
                        TORTERIOMessaging.MessageAdd("No geometry objects for type '" & Me.OPModule_DisplayName & "' found in drawing, function cancelled.",
                                                "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", Nothing,
                                                TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
                    End If
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Error reading file '" & XlsFileName & "'.",
                                        "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex,
                                        TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
                sMsgXLS2DWG &= " with errors (during XLSX-Read)."
            Finally
                If Not xlPkg Is Nothing Then
                    ' The workbook is saved only after a successful commit. If the save fails, the
                    ' error is reported, but the drawing changes are already committed and remain.
                    If xlSave Then
                        Try
                            xlPkg.Save()
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd("Error saving file '" & XlsFileName & "'.",
                                                    "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex,
                                                    TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
                            sMsgXLS2DWG &= " with errors (during XLSX-Update)."
                        End Try
                    End If
                    ' Errors during disposal are swallowed so that the status message below is
                    ' still sent.
                    Try
                        xlPkg.Dispose()
                    Catch ex As Exception
                    Finally
                        xlPkg = Nothing
                    End Try
                End If

                ' Sent from the Finally block, so the message also goes out after a read error.
                ' The text then ends with the suffix of whichever step failed.
                TORTERIOAcConn.AcSendMessage(sMsgXLS2DWG, True, False, True)
            End Try
        Else
            TORTERIOMessaging.MessageAdd("No (valid) file selected, function cancelled.",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", Nothing,
                                    TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
        End If
        ' Opens the message list only when at least one new message was logged since the ID was
        ' captured at the start.
        If iMsgID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.DEBUG_UserInfo) Then
            TORTERIOMessaging.MessagesShow(iMsgID, TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, Nothing, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Selects the module's geometry, reads each object's stored properties and adds the entity's
    ''' layer name to them. It returns an empty list, never Nothing, when nothing is selected. After
    ''' an exception it returns the objects read so far.
    ''' </summary>
    Private Function getGeomFromDrawing() As List(Of ObjectProperties2_LTG)
        Dim OPLTGobjects As New List(Of ObjectProperties2_LTG)

        Dim OPids As ObjectIdCollection = OPCADTools.OPSelection_OPModule_Geom(TORTERIOAcConn.AcadDocEditor_Current, Me.OPModuleItem, False, "", TORTERIOMessaging.MsgTypes.DEBUG_UserInfo)

        If Not OPids Is Nothing AndAlso OPids.Count > 0 Then
            Dim t As Transaction = Nothing
            ' The database is taken from the first ID, and all selected IDs are read through it.
            Dim db As Database = OPids.Item(0).Database
            Try
                ' The transaction is only used for reading and is disposed without a commit.
                t = db.TransactionManager.StartTransaction
                For Each objid As ObjectId In OPids
                    ' Invalid and erased IDs are skipped without a message.
                    If objid.IsValid AndAlso Not objid.IsErased Then
                        Dim OPLTGitem As ObjectProperties2_LTG = ObjectPropertiesBase.getDataFromObject(objid, t, Me.OPModuleItem)
                        If Not OPLTGitem Is Nothing Then
                            ' The layer name comes from the entity itself, not from the stored
                            ' property data. An object that is not an Entity makes the cast throw,
                            ' which ends the loop in the Catch below.
                            OPLTGitem.LayerName = DirectCast(t.GetObject(objid, OpenMode.ForRead), Entity).Layer
                            OPLTGobjects.Add(OPLTGitem)
                        End If
                    End If
                Next
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unknown Error getting geometry details.",
                                     "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", ex,
                                     TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
            Finally
                If Not t Is Nothing Then
                    t.Dispose()
                    t = Nothing
                End If
            End Try
        End If
        Return OPLTGobjects
    End Function
    ''' <summary>
    ''' Builds a sorted list keyed by SortKeyWithSize plus pSep plus a counter, which makes items
    ''' with equal sort keys coexist. Example: three items with sort key "X" get the keys "X" &amp;
    ''' pSep &amp; "1", "X" &amp; pSep &amp; "2" and "X" &amp; pSep &amp; "3", in list order.
    ''' </summary>
    Private Function getGeomObjectsSorted(ByRef Lst As List(Of ObjectProperties2_LTG)) As SortedList(Of String, ObjectProperties2_LTG)
        Dim GeomSorted As New SortedList(Of String, ObjectProperties2_LTG)
        For Each oitem As ObjectProperties2_LTG In Lst
            Dim SortKey As Integer = 1
            Dim keystring As String = oitem.SortKeyWithSize & Me.pSep & SortKey
            ' The counter restarts at 1 for each item and is raised until a free key is found. The
            ' probing cost therefore grows with the number of duplicates.
            Do While GeomSorted.ContainsKey(keystring)
                SortKey += 1
                keystring = oitem.SortKeyWithSize & Me.pSep & SortKey.ToString
            Loop
            GeomSorted.Add(keystring, oitem)
        Next
        Return GeomSorted
    End Function
    ''' <summary>
    ''' Returns every drawing object whose fluid code, unit, section and line number equal the row's
    ''' values. The result is empty when the headers do not provide exactly these four keys.
    ''' </summary>
    Private Function findGeomFromXlsInfo(ByRef XlsSheet As ExcelWorksheet,
                                         ByVal HeaderRowIndex As Integer,
                                         ByVal CurrentRowIndex As Integer,
                                         ByRef OPobjects As List(Of ObjectProperties2_LTG)) As List(Of ObjectProperties2_LTG)
        Dim OPObjFound As New List(Of ObjectProperties2_LTG)
        Dim xlFluidCode As String = ""
        Dim xlUnit As String = ""
        Dim xlSection As String = ""
        Dim xlLineNumber As String = ""

        Dim XlsFoundCount As Integer = 0
        ' Exactly four header hits are required. A key header that appears twice gives a count of
        ' 5, which fails the check just as a missing one does.
        Dim XlsFoundCountNeeded As Integer = 4

        For FieldIdx As Integer = 1 To 8
            ' Only columns 1 to 8 of the header row are searched for the keys. Convert.ToString
            ' turns an empty cell into an empty string, so blank headers and blank key values take
            ' part as "".
            Dim sColHead As String = Convert.ToString(XlsSheet.Cells(HeaderRowIndex, FieldIdx).Value).Trim.ToUpper
            ' Example: "Fluid Code" becomes "FLUIDCODE" and "Line Number" becomes "LINENUMBER". A
            ' header such as "Line No." becomes "LINENO" and matches no key here.
            sColHead = sColHead.Replace(" ", "").Replace(".", "")
            Select Case sColHead
                Case "FLUIDCODE"
                    xlFluidCode = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value).Trim.ToUpper
                    XlsFoundCount += 1
                Case "UNIT"
                    xlUnit = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value).Trim.ToUpper
                    XlsFoundCount += 1
                Case "SECTION"
                    xlSection = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value).Trim.ToUpper
                    XlsFoundCount += 1
                Case "LINENUMBER"
                    xlLineNumber = Convert.ToString(XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value).Trim.ToUpper
                    XlsFoundCount += 1
            End Select
        Next
        If XlsFoundCount = XlsFoundCountNeeded Then
            For Each OPObjItm As ObjectProperties2_LTG In OPobjects
                ' The comparison ignores case on both sides. Only the Excel values are trimmed, so
                ' drawing values with surrounding spaces do not match.
                If OPObjItm.POE_FLUID.ToUpper = xlFluidCode Then
                    If OPObjItm.POE_UNIT.ToUpper = xlUnit Then
                        If OPObjItm.POE_SECTION.ToUpper = xlSection Then
                            If OPObjItm.POE_NO.ToUpper = xlLineNumber Then
                                OPObjFound.Add(OPObjItm)
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' This method runs once per tagged row, so a sheet with a bad structure logs this
            ' message for each such row.
            TORTERIOMessaging.MessageAdd("Invalid structure of XLSX, fields needed for selection not (all) present in the file." & vbCrLf &
                                    "Fields needed: 'Fluid Code', 'Unit', 'Section', 'Line Number'.",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg", Nothing,
                                    TORTERIOMessaging.MsgTypes.DEBUG_UserInfo, False, Nothing)
        End If
        Return OPObjFound
    End Function
    ''' <summary>
    ''' Writes one drawing object's properties into a worksheet row, choosing the property by the
    ''' normalized text of each column header. The method always returns True.
    ''' </summary>
    Private Function updateXlsFromGeomInfo(ByRef XlsSheet As ExcelWorksheet, 'xls workbook mit eingelesenen daten
                                       ByVal HeaderRowIndex As Integer, 'rowindex for columnheaders in xlssheet
                                       ByVal CurrentRowIndex As Integer, 'rowindex to update in xlssheet
                                       ByRef OPItem As ObjectProperties2_LTG, 'item with data to update
                                       ByVal AcadDocFilename As String) As Boolean
        Dim OK As Boolean = True

        ' Only columns 1 to 48 are mapped. Columns whose header matches no test are left
        ' untouched.
        For FieldIdx As Integer = 1 To 48
            Dim oColHeadContent As Object = XlsSheet.Cells(HeaderRowIndex, FieldIdx).Value
            Dim sColHead As String = ""
            If Not oColHeadContent Is Nothing Then
                sColHead = oColHeadContent.ToString.Trim.ToUpper
            Else
                ' When the header cell is empty, the cell one row above is used instead. This
                ' covers two-level headers where the heading sits only in the upper row.
                oColHeadContent = XlsSheet.Cells(HeaderRowIndex - 1, FieldIdx).Value
                If Not oColHeadContent Is Nothing Then
                    sColHead = oColHeadContent.ToString.Trim.ToUpper
                End If
            End If
            If sColHead = "" Then Continue For
            ' Ampersands are removed here as well, unlike in the key search. Example: "PWHT &
            ' Hardness Test" becomes "PWHTHARDNESSTEST", which matches "PWHT*HARDN*TEST*".
            sColHead = sColHead.Replace(" ", "").Replace(".", "").Replace("&", "")
            ' The first test that matches wins, and Like uses * for any run of characters. Exact
            ' tests come before wider patterns: "FLOW" is tested before "FLOW*UNIT", and "SIZE"
            ' before "SIZE*DESIGN*PRESSURE*".
            If sColHead = "SIZE" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_DN
            ElseIf sColHead = "FLUIDCODE" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_FLUID
            ElseIf sColHead = "UNIT" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_UNIT
            ElseIf sColHead = "SECTION" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_SECTION
            ElseIf sColHead Like "*LINEN*" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_NO
            ElseIf sColHead = "PIPECLASS" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_PIPE_CLASS
            ElseIf sColHead Like "INSUL*CLASSTYPE" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_INSUL_TYPE
            ElseIf sColHead Like "INSUL*TH*" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_INSUL_THK
            ElseIf sColHead = "FROM" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_FROM
            ElseIf sColHead = "TO" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TO
            ElseIf sColHead Like "HEATING*TYPE" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_HEATTRAC_HeatingType
            ElseIf sColHead Like "HOLDING*TEMPERATURE" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_HEATTRAC_HoldTemp
            ElseIf sColHead Like "NPS*TRAC*QUANT*PIPE" Then 'NPS(WO/HEAT TRACING piping)TRAC(ING) Quantity of pipe in feet(Heat tracing)
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_HEATTRAC_NPSTracQuantPipe
            ElseIf sColHead Like "PAINT*SYST*" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_PaintSyst
            ElseIf sColHead Like "FLUID*NAME" Then 'Fluid Name Enter fluid name?
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_FluidName
            ElseIf sColHead = "OPERATION" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_Operation
            ElseIf sColHead = "PHASE" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_Phase
            ElseIf sColHead = "FLOW" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_Flow
            ElseIf sColHead Like "FLOW*UNIT" Then 'Flow Unit (kg/h, STm3/h, ANm3/h, kg/h) Enter flow unit? (kg/h, STm3/h, ANm3/h, kg/h)
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_FlowUnit
            ElseIf sColHead = "DENSITY" Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div2_Density
            ElseIf sColHead Like "DESIGN*MIN*" AndAlso FieldIdx >= 20 AndAlso FieldIdx <= 26 Then 'Design Temp oC_Min
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TempData_DesignTempMin
            ElseIf sColHead Like "DESIGN*MAX*" AndAlso FieldIdx >= 20 AndAlso FieldIdx <= 26 Then 'Design Temp oC_Max
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TempData_DesignTempMax
            ElseIf sColHead Like "OPERATING*MIN*" AndAlso FieldIdx >= 20 AndAlso FieldIdx <= 26 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TempData_OperatingTempMin
            ElseIf sColHead Like "OPERATING*NORM*" AndAlso FieldIdx >= 20 AndAlso FieldIdx <= 26 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TempData_OperatingTempNorm
            ElseIf sColHead Like "OPERATING*MAX*" AndAlso FieldIdx >= 20 AndAlso FieldIdx <= 26 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TempData_OperatingTempMax
            ElseIf sColHead Like "DESIGN*MIN*" AndAlso FieldIdx >= 27 AndAlso FieldIdx <= 31 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_PressureData_DesignPressureMin
            ElseIf sColHead Like "DESIGN*MAX*" AndAlso FieldIdx >= 27 AndAlso FieldIdx <= 31 Then 'kPa
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_PressureData_DesignPressureMax
            ElseIf sColHead Like "OPERATING*MIN*" AndAlso FieldIdx >= 27 AndAlso FieldIdx <= 31 Then 'kPa
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_PressureData_OperatingPressureMin
            ElseIf sColHead Like "OPERATING*NORM*" AndAlso FieldIdx >= 27 AndAlso FieldIdx <= 31 Then 'kPa
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_PressureData_OperatingPressureNorm
            ElseIf sColHead Like "OPERATING*MAX*" AndAlso FieldIdx >= 27 AndAlso FieldIdx <= 31 Then 'kPa
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_PressureData_OperatingPressureMax
            ElseIf sColHead Like "BASE*MATERIAL*" AndAlso FieldIdx >= 32 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div3_BaseMaterial
            ElseIf sColHead Like "CORR*ALLOW*" AndAlso FieldIdx >= 32 Then 'Base Material Corr. Allowance
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div3_CorrAllowed
            ElseIf sColHead Like "STRESS*CATEGORY*" AndAlso FieldIdx >= 32 Then 'Stress Category (RCN, I, O, III)
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div3_StressCat
            ElseIf sColHead Like "STRESS*SYS*TEM*NUMB*" AndAlso FieldIdx >= 32 Then 'Stress System Number
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div3_StressSystemNumber
            ElseIf sColHead = "PRESSURE" AndAlso FieldIdx >= 32 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TestingParam_Pressure
            ElseIf sColHead = "MEDIUM" AndAlso FieldIdx >= 32 Then 'Air, Water, ...
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TestingParam_Medium
            ElseIf sColHead = "NDT" AndAlso FieldIdx >= 32 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TestingParam_NDT
            ElseIf sColHead Like "PWHT*HARDN*TEST*" AndAlso FieldIdx >= 32 Then
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_TestingParam_PWHT
            ElseIf sColHead Like "FLUID*GROUP*" AndAlso FieldIdx >= 32 Then 'Fluid Group
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div4_FluidGroup
            ElseIf sColHead Like "SIZE*DESIGN*PRESSURE*" AndAlso FieldIdx >= 32 Then
                '(in/kPa)Size Stage 1/Maximum Design Pressure#
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div4_SizeMDesignPressure
            ElseIf sColHead Like "DGVO*CATEG*" AndAlso FieldIdx >= 32 Then
                '(A,B,C,D) DGVO Category
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Classification_DGVOCat
            ElseIf sColHead Like "MODULE*INSPECT*" AndAlso FieldIdx >= 32 Then
                '(M/I)Module or Inspect
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Classification_ModuleOrInspect
            ElseIf sColHead Like "ISOMETR*DRAWING*" AndAlso FieldIdx >= 32 Then
                'Isometric Drawing
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div5_IsoDwgNo
            ElseIf sColHead Like "REMARK*" AndAlso FieldIdx >= 32 Then
                'Remarks, Hold Test, PWHT
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div5_Remarks
            ElseIf sColHead Like "PRESSURE*TEST*SYST*" AndAlso FieldIdx >= 32 Then
                'Pressure test System
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div5_PressureTestSystem
            ElseIf sColHead Like "ISBL*OSBL*" AndAlso FieldIdx >= 32 Then
                'ISBL/OSBL
                XlsSheet.Cells(CurrentRowIndex, FieldIdx).Value = OPItem.POE_Div5_IsblOsbl
            End If
        Next
        ' Column 50 lies outside the mapped range of 1 to 48, so the drawing file name never
        ' overwrites a mapped value.
        XlsSheet.Cells(CurrentRowIndex, 50).Value = AcadDocFilename
        Return OK
    End Function
End Class
