' Exports a material take-off from the current drawing to Excel workbooks, one workbook per
' pipeline ID. MaterialListXLS_DwgToXlsx runs a chain of steps gated by one ok flag: it asks for
' MTO details and a template, reads pipe geometry into a line table and attributed block
' references into an MTO table, then adds placeholder and count-derived rows. Duplicate MTO rows
' are merged by summing SUMCOUNT. Each distinct line ID then gets a workbook whose header comes
' from its first line row and whose data rows come from the merged MTO rows. Both table builders
' define shared column names that the filters and sorts rely on.
Imports System.ComponentModel
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcXDataTools
Imports OfficeOpenXml
Imports TORTERIO.TORTERIOTools

Partial Public Class ObjectProperties2_LTG
    Inherits TORTERIO.TORTERIOObjectProperties_BASE.ObjectPropertiesBase

#Region "MTO"
    ''' <summary>
    ''' Entry point for the export. Each step runs only while ok is still True, so the first failure
    ''' skips every later step, and the command prompt is restored at the end in every case.
    ''' </summary>
    Public Sub MaterialListXLS_DwgToXlsx()
        ' Shared gate for every later step; any step that sets it to False skips all the steps
        ' after it.
        Dim ok As Boolean = True

        Dim XlsxMtoDetails As F_MTO_to_XLSX.MtoDetails = Nothing

        If ok = True Then
            'Get XLSX-Template File
            Dim FormSelFile As New F_MTO_to_XLSX()
            ' The dialog is shown through AutoCAD's modal dialog call. Its details are taken only
            ' on OK; any other result leaves XlsxMtoDetails as Nothing, so ok turns False.
            If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(FormSelFile) = System.Windows.Forms.DialogResult.OK Then
                XlsxMtoDetails = FormSelFile.CurrentDetails
            Else
                '--- abort ----
            End If
            ok = Not (XlsxMtoDetails Is Nothing)
        End If

        'XLSX-File suchen
        Dim XlsxTemplateFile As String = ""
        If ok Then
            'XLSX-TemplateFileName abholen
            XlsxTemplateFile = getXlsxFileName("", "Select XLSX-TemplateFile to create MTO-DataXLSX to:")
            ' A blank name or a path to a file that does not exist both stop the export here.
            ok = XlsxTemplateFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(XlsxTemplateFile)
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("TemplateFile not valid '" & XlsxTemplateFile & "', function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
        End If

        Dim XlsxDestPath As String = ""
        If ok Then
            ' Workbooks are written next to the current drawing: the folder comes from the
            ' directory part of the document's Name.
            XlsxDestPath = My.Computer.FileSystem.GetFileInfo(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name).DirectoryName
            ok = My.Computer.FileSystem.DirectoryExists(XlsxDestPath)
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination-Folder not valid '" & XlsxDestPath & "', function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
        End If

        'Daten abholen
        Dim ltgDataTable As DataTable = Nothing
        If ok Then
            ' The line table is built only when geometry was returned. An empty list leaves
            ' ltgDataTable as Nothing, which the check below treats the same as a table with no
            ' rows.
            Dim ObjList As List(Of ObjectProperties2_LTG) = getGeomFromDrawing()
            If ObjList.Count > 0 Then
                ltgDataTable = createLtgTableStructure()
                For Each ltgObj In ObjList
                    addDataTableValues(ltgDataTable, ltgObj)
                Next
            End If
            ok = Not (ltgDataTable Is Nothing) AndAlso ltgDataTable.Rows.Count > 0
            If ok = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd("No pipes/lines found or selected in current drawing, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
            End If
        End If
        'Mtodaten aus Blöcken abholen
        Dim MtoBlockDataTable As DataTable = Nothing
        If ok Then
            ' getMtoBlockData returns Nothing both on error and when no block qualifies, so either
            ' case stops the export here without a further message.
            MtoBlockDataTable = getMtoBlockData(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
            ok = Not (MtoBlockDataTable Is Nothing) AndAlso MtoBlockDataTable.Rows.Count > 0
        End If

        If ok Then
            ' Reduces the line table to distinct combinations of line ID, pipe class and DN1, so
            ' each combination gets exactly one set of seven placeholder rows below, whatever the
            ' number of pipe segments it has.
            Dim dvLtgLineID As DataView = ltgDataTable.AsDataView.ToTable(True, {"POE_LINE_ID", "POE_PIPE_CLASS", "POE_DN1"}).AsDataView
            dvLtgLineID.Sort = "POE_LINE_ID asc,POE_PIPE_CLASS asc,POE_DN1 asc"
            For Each drvLtgLine As DataRowView In dvLtgLineID
                ' Each placeholder row has a count of 0 and an empty tag, DN2 and remark. It is
                ' merged with a block row only when all compared columns match; otherwise it stays
                ' in the sheet as its own row with a sum of 0.
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "P", "", drvLtgLine("POE_DN1").ToString, "", 0, "")     'eigentliche Leitung als neue Zeile
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "E9", "", drvLtgLine("POE_DN1").ToString, "", 0, "")
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "SUP", "", drvLtgLine("POE_DN1").ToString, "", 0, "")     ' alle Tragkonstruktionen
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "T", "", drvLtgLine("POE_DN1").ToString, "", 0, "")     ' alle T-Abgänge
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "F", "", drvLtgLine("POE_DN1").ToString, "", 0, "")     ' alle Flanschsätze
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "G", "", drvLtgLine("POE_DN1").ToString, "", 0, "")     ' alle Dichtungen
                addMtoBlockData(MtoBlockDataTable, drvLtgLine("POE_LINE_ID").ToString, drvLtgLine("POE_PIPE_CLASS").ToString, "B", "", drvLtgLine("POE_DN1").ToString, "", 0, "")     ' alle Schraubensätze
            Next
        End If

        'neue Flansch/Dichtungssätze aus Count-Werten eintragen
        If ok Then
            ' VB evaluates the upper bound once, so the rows this loop adds are not visited again.
            ' Rows added above have no count columns set, so they would add nothing anyway.
            For cntRow As Integer = 0 To MtoBlockDataTable.Rows.Count - 1      '29/12/2019
                Dim drMtoBlock As DataRow = MtoBlockDataTable.Rows(cntRow)
                ' Prefixing "0" lets an empty or DBNull value (ToString gives "") become 0. For
                ' example "3" becomes "03", which is 3. A negative text such as "-2" becomes
                ' "0-2", which Val reads as 0, so no row is added.
                If Val("0" & drMtoBlock.Item("POE_MTO_CNT_FLANGE").ToString) > 0 Then
                    ' The new row carries the block's count as SUMCOUNT but no tag, DN2 or remark.
                    ' It therefore merges with the matching F, G or B placeholder added above for
                    ' the same line, class and DN1.
                    addMtoBlockData(MtoBlockDataTable, drMtoBlock.Item("POE_LINE_ID").ToString, drMtoBlock.Item("POE_PIPE_CLASS").ToString, "F", "", drMtoBlock.Item("POE_DN1").ToString, "", CInt(Val("0" & drMtoBlock.Item("POE_MTO_CNT_FLANGE").ToString)), "")     ' Flanschsätze
                End If
                If Val("0" & drMtoBlock.Item("POE_MTO_CNT_GASKET").ToString) > 0 Then
                    addMtoBlockData(MtoBlockDataTable, drMtoBlock.Item("POE_LINE_ID").ToString, drMtoBlock.Item("POE_PIPE_CLASS").ToString, "G", "", drMtoBlock.Item("POE_DN1").ToString, "", CInt(Val("0" & drMtoBlock.Item("POE_MTO_CNT_GASKET").ToString)), "")     ' Dichtungen
                End If
                If Val("0" & drMtoBlock.Item("POE_MTO_CNT_BOLT").ToString) > 0 Then
                    addMtoBlockData(MtoBlockDataTable, drMtoBlock.Item("POE_LINE_ID").ToString, drMtoBlock.Item("POE_PIPE_CLASS").ToString, "B", "", drMtoBlock.Item("POE_DN1").ToString, "", CInt(Val("0" & drMtoBlock.Item("POE_MTO_CNT_BOLT").ToString)), "")     ' Schraubensätze
                End If
            Next
        End If

        'check all categories in table and fillup sucherrors remarks
        If ok Then
            'check to get one sum per position 'LineID;;;MtoSC;TagNr;DN1' (during creating items for table with several rows, there could be inserted duplicate items with same 'LineID;;;MtoSC;TagNr;DN1'; e.g. Supports inserted duplicated for Shoe and a standard support)
            Dim ltgDvTable As DataView = MtoBlockDataTable.AsDataView

            'sortieren nach Leitung, PipeClass, dann Groesse absteigend, dann MTO-Typ, dann Tagnumber, dann zweite Groesse absteigend
            ltgDvTable.Sort = "POE_LINE_ID asc,POE_PIPE_CLASS asc,POE_DN1SORT desc,POE_MTO_SC asc,POE_TAG_NUMBER asc,POE_DN2SORT desc"   '03/08/2020

            'selber Typ and same Position and Size : erste Line werden addiert in SUMCOUNT
            Dim ltgDrv1 As DataRowView
            ' The sort makes rows with equal keys adjacent. Walking from the end compares each row
            ' with the one before it and folds a whole run into its first row. Deleting the later
            ' row never shifts index cnt-1.
            Dim ltgDrv2 As DataRowView
            ' Worked example: three adjacent equal rows with sums 1, 1, 0. At cnt=2 the middle row
            ' becomes 1+0=1 and the last row is deleted. At cnt=1 the first row becomes 1+1=2 and
            ' the middle row is deleted. One row with sum 2 is left.
            For cnt As Integer = ltgDvTable.Count - 1 To 1 Step -1
                ltgDrv1 = ltgDvTable.Item(cnt - 1)
                ltgDrv2 = ltgDvTable.Item(cnt)
                ' Eight columns must match, including POE_FUNCTION, POE_NUMBER and DN2, not just
                ' the key named in the comment above. DBNull and empty values both compare as "".
                If ltgDrv1.Item("POE_LINE_ID").ToString = ltgDrv2.Item("POE_LINE_ID").ToString AndAlso ltgDrv1.Item("POE_PIPE_CLASS").ToString = ltgDrv2.Item("POE_PIPE_CLASS").ToString AndAlso ltgDrv1.Item("POE_MTO_SC").ToString = ltgDrv2.Item("POE_MTO_SC").ToString AndAlso ltgDrv1.Item("POE_TAG_NUMBER").ToString = ltgDrv2.Item("POE_TAG_NUMBER").ToString AndAlso ltgDrv1.Item("POE_FUNCTION").ToString = ltgDrv2.Item("POE_FUNCTION").ToString AndAlso ltgDrv1.Item("POE_NUMBER").ToString = ltgDrv2.Item("POE_NUMBER").ToString AndAlso ltgDrv1.Item("POE_DN1").ToString = ltgDrv2.Item("POE_DN1").ToString AndAlso ltgDrv1.Item("POE_DN2").ToString = ltgDrv2.Item("POE_DN2").ToString Then
                    ltgDrv1.Item("SUMCOUNT") = CInt(Val("0" & ltgDrv1.Item("SUMCOUNT").ToString) + Val("0" & ltgDrv2.Item("SUMCOUNT").ToString))

                    ' Wrapping both sides in semicolons matches whole entries only. For remark
                    ' "A;B", adding "B" finds ";B;" and is skipped, while adding "C" gives
                    ' "A;B;C".
                    If (";" & ltgDrv1("POE_REMARK").ToString & ";").Contains(";" & ltgDrv2("POE_REMARK").ToString.Trim & ";") = False Then
                        ltgDrv1("POE_REMARK") = ltgDrv1("POE_REMARK").ToString & ";" & ltgDrv2("POE_REMARK").ToString.Trim
                    End If

                    ' These rows were only added and never accepted, so Delete removes them from
                    ' the table outright and the view drops them at once.
                    ltgDrv2.Delete()             'delete 2nd row
                End If
            Next

        End If

        If ok Then

            Dim OverwriteExistingFiles As Boolean = False
            ' One workbook is written per distinct line ID from the geometry table, in ascending
            ' order. MTO rows whose line ID has no pipe geometry are never exported.
            Dim ltgDataView As New DataView(ltgDataTable.AsDataView.ToTable(True, {"POE_LINE_ID"}),
                                            "",
                                            "POE_LINE_ID",
                                            DataViewRowState.CurrentRows)
            For Each ltgRowView As DataRowView In ltgDataView

                Dim lineDataView As New DataView(ltgDataTable)
                ' Single quotes are doubled so that a line ID containing a quote still forms a
                ' valid RowFilter literal. The ID comes from this same table, so the filtered view
                ' has at least one row.
                lineDataView.RowFilter = "POE_LINE_ID = '" & ltgRowView("POE_LINE_ID").ToString.Replace("'", "''") & "'"
                lineDataView.Sort = "POE_PIPE_CLASS asc, POE_DN1SORT DESC,POE_DN2SORT DESC"

                ' The first row after sorting, meaning the lowest pipe class and then the largest
                ' DN1, supplies the header data. The same flag variable is passed for every line.
                Dim xlsxFile As ExcelPackage = createMtoXlsxFile(XlsxTemplateFile, XlsxDestPath, XlsxMtoDetails, lineDataView(0), OverwriteExistingFiles)

                If Not (xlsxFile Is Nothing) Then

                    Dim xlsxWs As ExcelWorksheet
                    'Kopfdaten eintragen
                    xlsxWs = xlsxFile.Workbook.Worksheets(1)
                    ' A header failure sets ok to False, but the data rows are still filled and
                    ' the file is still saved. The loop stops only at the check after saving.
                    If fillMtoXlsxHeader(xlsxWs, lineDataView(0), XlsxMtoDetails, 30, 30) = False Then
                        TORTERIOMessaging.MessageAdd("Error filling XLSX-Header, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
                        ok = False
                    End If

                    'Datenzeilen eintragen
                    Dim MtoXlsDataView As New DataView(MtoBlockDataTable.AsDataView.ToTable)
                    MtoXlsDataView.RowFilter = "POE_LINE_ID = '" & ltgRowView("POE_LINE_ID").ToString.Replace("'", "''") & "'"
                    ' This uses the same order as the merge step apart from the last tiebreak
                    ' columns, so merged items appear grouped by class, size (largest first) and
                    ' MTO type.
                    MtoXlsDataView.Sort = "POE_PIPE_CLASS asc,POE_DN1SORT desc,POE_MTO_SC asc,POE_TAG_NUMBER asc,POE_DN2SORT desc"

                    ' Data rows start at worksheet row 16 and move down one row per MTO row, and
                    ' each row is given a fixed height.
                    Dim rowcount As Integer = 16
                    For Each mtoRowView As DataRowView In MtoXlsDataView
                        xlsxWs = xlsxFile.Workbook.Worksheets(1)
                        fillMtoXlsxDataRow(xlsxWs, mtoRowView, rowcount, 30)
                        xlsxFile.Workbook.Worksheets(1).Row(rowcount).Height = 22.6
                        rowcount += 1
                    Next

                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination XLSX-File not valid, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
                    ' A workbook that cannot be created stops the export for all remaining line
                    ' IDs, not just this one.
                    Exit For
                End If

                If Not (xlsxFile Is Nothing) Then
                    Try
                        ' The package is disposed after saving and set to Nothing. On a save error
                        ' it is disposed in the Catch, and the loop ends so no later lines are
                        ' written.
                        xlsxFile.Save()
                        TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.WriteMessage(vbCrLf & "XLSX written: " & xlsxFile.File.Name)
                        xlsxFile.Dispose()
                        xlsxFile = Nothing
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving XLSX-File for line '" & ltgRowView("POE_LINE_ID").ToString & "' , function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.MaterialListXLS_DwgToXlsx")
                        xlsxFile.Dispose()
                        Exit For
                    End Try
                End If

                If ok = False Then
                    Exit For
                End If

            Next
        End If

        ' Runs whether or not the export succeeded, so the user always gets the prompt back.
        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()

    End Sub

    ''' <summary>
    ''' Columns for block-derived MTO rows. DN1 and DN2 keep the text value, while the DN1SORT and
    ''' DN2SORT Double columns hold getDNSort results so that sizes sort numerically rather than as
    ''' text.
    ''' </summary>
    Private Function createMtoBlockTableStructure() As DataTable
        Dim newTable As New DataTable
        newTable.Columns.Add(New DataColumn("BL_HANDLE", GetType(String)))
        newTable.Columns.Add(New DataColumn("BL_NAME", GetType(String)))
        newTable.Columns.Add(New DataColumn("BL_LAYER", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_LINE_ID", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_PIPE_CLASS", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_MTO_SC", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_TAG_NUMBER", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_DN1", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_DN2", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_DN1SORT", GetType(Double)))     '03/08/2020
        newTable.Columns.Add(New DataColumn("POE_DN2SORT", GetType(Double)))     '03/08/2020
        newTable.Columns.Add(New DataColumn("POE_REMARK", GetType(String)))
        newTable.Columns.Add(New DataColumn("SUMCOUNT", GetType(Int32)))
        newTable.Columns.Add(New DataColumn("POE_MTO_CNT_FLANGE", GetType(Int32)))          '29/12/2019
        newTable.Columns.Add(New DataColumn("POE_MTO_CNT_GASKET", GetType(Int32)))          '29/12/2019
        newTable.Columns.Add(New DataColumn("POE_MTO_CNT_BOLT", GetType(Int32)))          '29/12/2019
        newTable.Columns.Add(New DataColumn("POE_FUNCTION", GetType(String)))          '08/04/2021
        newTable.Columns.Add(New DataColumn("POE_NUMBER", GetType(String)))            '08/04/2021
        Return newTable
    End Function

    ''' <summary>
    ''' Selects every block reference in the drawing and keeps those that carry the three key
    ''' attributes. An exception ends the scan with a message, and Nothing is returned. The
    ''' transaction is only read from and is always disposed.
    ''' </summary>
    Private Function getMtoBlockData(ByRef AcadDoc As Document) As DataTable
        Dim retMtoBlocksTable As DataTable = Nothing

        If (AcadDoc Is Nothing) = False Then

            Dim acTrans As Transaction = Nothing
            Try

                ' Selection is by object type INSERT with a wildcard name, so every block
                ' reference is a candidate. Blocks without the key attributes are filtered out
                ' below.
                Dim MtoblockSelset As SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*", True, False, "")
                If (MtoblockSelset Is Nothing) = False And MtoblockSelset.Count > 0 Then

                    retMtoBlocksTable = createMtoBlockTableStructure()

                    'Alle Blöcke durchgehen
                    acTrans = AcadDoc.TransactionManager.StartTransaction()

                    For Each acObjID As ObjectId In MtoblockSelset.GetObjectIds
                        If acObjID.IsValid AndAlso acObjID.IsErased = False Then

                            'Mtoblock-Daten holen
                            Dim mtoBlockRef As BlockReference = acTrans.GetObject(acObjID, OpenMode.ForRead)
                            ' Block references without attributes cannot carry MTO data and are
                            ' skipped without creating a row.
                            If (mtoBlockRef Is Nothing) = False AndAlso (mtoBlockRef.AttributeCollection Is Nothing) = False AndAlso mtoBlockRef.AttributeCollection.Count > 0 Then
                                Dim fillFields As Integer = 0
                                Dim mtoRow As DataRow = retMtoBlocksTable.NewRow
                                ' The handle is stored as hexadecimal text; for example, a handle
                                ' value of 42 becomes "2A".
                                mtoRow("BL_HANDLE") = Hex(mtoBlockRef.Handle.Value)
                                mtoRow("BL_LAYER") = mtoBlockRef.Layer
                                'Defaultvalues of new fields
                                mtoRow("POE_DN1SORT") = 0       '31/07/2020
                                mtoRow("POE_DN2SORT") = 0       '31/07/2020

                                For Each objAttributeId As ObjectId In mtoBlockRef.AttributeCollection
                                    If objAttributeId.IsValid AndAlso objAttributeId.IsErased = False Then
                                        Dim mtoBlockAttRef As AttributeReference = acTrans.GetObject(objAttributeId, OpenMode.ForRead)
                                        ' Blank attributes are ignored, so a key attribute that is
                                        ' present but empty does not count toward fillFields.
                                        If (mtoBlockAttRef Is Nothing) = False AndAlso mtoBlockAttRef.TextString.Trim.Length > 0 Then

                                            ' Tags are matched in upper case, so "poe_line_id" is
                                            ' accepted as well. Only the three key tags increment
                                            ' fillFields.
                                            Select Case mtoBlockAttRef.Tag.ToUpper
                                                Case "POE_LINE_ID"
                                                    mtoRow("POE_LINE_ID") = mtoBlockAttRef.TextString
                                                    fillFields += 1
                                                Case "POE_PIPE_CLASS"
                                                    mtoRow("POE_PIPE_CLASS") = mtoBlockAttRef.TextString
                                                    fillFields += 1
                                                Case "POE_MTO_SC"
                                                    mtoRow("POE_MTO_SC") = mtoBlockAttRef.TextString
                                                    fillFields += 1
                                                Case "POE_TAG_NUMBER"
                                                    mtoRow("POE_TAG_NUMBER") = mtoBlockAttRef.TextString
                                                Case "POE_DN"
                                                    'getdn from dn
                                                    mtoRow("POE_DN1") = getDN1(mtoBlockAttRef.TextString)
                                                    mtoRow("POE_DN1SORT") = getDNSort(getDN1(mtoBlockAttRef.TextString))        '31/07/2020
                                                    mtoRow("POE_DN2") = getDN2(mtoBlockAttRef.TextString)
                                                    mtoRow("POE_DN2SORT") = getDNSort(getDN2(mtoBlockAttRef.TextString))        '31/07/2020
                                                Case "POE_REMARK"
                                                    mtoRow("POE_REMARK") = mtoBlockAttRef.TextString
                                                Case "POE_MTO_CNT_FLANGE"
                                                    ' Trim and the "0" prefix turn blank or non-numeric
                                                    ' text into 0; for example " 4 " becomes "04", which
                                                    ' is 4.
                                                    mtoRow("POE_MTO_CNT_FLANGE") = CInt(Val("0" & mtoBlockAttRef.TextString.Trim))
                                                Case "POE_MTO_CNT_GASKET"
                                                    mtoRow("POE_MTO_CNT_GASKET") = CInt(Val("0" & mtoBlockAttRef.TextString.Trim))
                                                Case "POE_MTO_CNT_BOLT"
                                                    mtoRow("POE_MTO_CNT_BOLT") = CInt(Val("0" & mtoBlockAttRef.TextString.Trim))
                                                Case "POE_FUNCTION"         '08/04/2021
                                                    mtoRow("POE_FUNCTION") = mtoBlockAttRef.TextString.Trim
                                                Case "POE_NUMBER"           '08/04/2021
                                                    mtoRow("POE_NUMBER") = mtoBlockAttRef.TextString.Trim
                                                Case "POE_BLNAME"
                                                    mtoRow("BL_NAME") = mtoBlockAttRef.TextString.Trim
                                            End Select
                                        End If
                                    End If
                                Next

                                ' Three hits on the key tags mark the block as an MTO item. Any
                                ' other block reference is dropped.
                                If fillFields >= 3 Then
                                    'ok, valid type (P, E9, F, G, B, X, ...)

                                    'Special code to set 'X'-Pos to Remark ad set BL_NAME to Tagnumber
                                    'If val('POE_DN1SORT') < val('POE_DN2SORT') then swap'
                                    If mtoRow("POE_MTO_SC").ToString.ToUpper = "X" Then     '30/07/2020
                                        ' The order matters: the tag is copied into the remark
                                        ' before it is replaced by the block name from POE_BLNAME.
                                        ' If that attribute is missing, BL_NAME is still DBNull
                                        ' and the tag becomes empty.
                                        mtoRow("POE_REMARK") = mtoRow("POE_TAG_NUMBER")
                                        mtoRow("POE_TAG_NUMBER") = mtoRow("BL_NAME")
                                    End If
                                    ' Keeps the larger size in DN1. For example, DN1SORT 50 and
                                    ' DN2SORT 100 are swapped, and the sort values are recomputed
                                    ' from the swapped texts.
                                    If Val(mtoRow("POE_DN1SORT")) < Val(mtoRow("POE_DN2SORT")) Then
                                        Dim dn1 As String = mtoRow("POE_DN1").ToString
                                        Dim dn2 As String = mtoRow("POE_DN2").ToString
                                        mtoRow("POE_DN1") = dn2
                                        mtoRow("POE_DN1SORT") = getDNSort(dn2)     '31/07/2020
                                        mtoRow("POE_DN2") = dn1
                                        mtoRow("POE_DN2SORT") = getDNSort(dn1)    '31/07/2020
                                    End If

                                    ' Each block counts as one piece; the merge step in the export
                                    ' adds these up per item.
                                    mtoRow("SUMCOUNT") = 1
                                    retMtoBlocksTable.Rows.Add(mtoRow)
                                Else
                                    ' A row from NewRow that is never added does not belong to the
                                    ' table, so dropping the reference discards it.
                                    mtoRow = Nothing
                                End If

                            End If
                        End If
                    Next

                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Error reading MTO-Blocks, function cancelled.", "TORTERIO.TalriVan.ObjectProperties_LTG.getMtoBlockData", ex)
                retMtoBlocksTable = Nothing
            Finally
                If Not (acTrans Is Nothing) Then
                    acTrans.Dispose()
                    acTrans = Nothing
                End If
            End Try
        End If

        ' An empty table is turned into Nothing, so callers handle "no qualifying blocks" and
        ' "read error" through the same Nothing result.
        If Not (retMtoBlocksTable Is Nothing) AndAlso retMtoBlocksTable.Rows.Count <= 0 Then
            retMtoBlocksTable.Dispose()
            retMtoBlocksTable = Nothing
        End If

        Return retMtoBlocksTable
    End Function

    ''' <summary>
    ''' Adds one synthetic MTO row with the given count as SUMCOUNT and sort values computed from
    ''' the DN texts. Columns not set here, such as BL_HANDLE, the count columns, POE_FUNCTION and
    ''' POE_NUMBER, stay DBNull. An exception is logged and returns False instead of propagating.
    ''' </summary>
    Private Function addMtoBlockData(ByRef MtoBlockDataTable As DataTable, LineID As String, PipeClass As String, MtoSC As String, TagNr As String, DN1 As String, DN2 As String, Count As Integer, Remark As String) As Boolean
        Dim successful As Boolean = True
        Try
            Dim newMtoRow As DataRow = MtoBlockDataTable.NewRow
            newMtoRow("POE_LINE_ID") = LineID
            newMtoRow("POE_PIPE_CLASS") = PipeClass
            newMtoRow("POE_MTO_SC") = MtoSC
            newMtoRow("POE_TAG_NUMBER") = TagNr
            newMtoRow("POE_DN1") = DN1
            newMtoRow("POE_DN1SORT") = getDNSort(DN1)        '03/08/2020
            newMtoRow("POE_DN2") = DN2
            newMtoRow("POE_DN2SORT") = getDNSort(DN2)        '03/08/2020
            newMtoRow("POE_REMARK") = Remark
            newMtoRow("SUMCOUNT") = Count
            MtoBlockDataTable.Rows.Add(newMtoRow)
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error adding data to MtoBlockTable", "TORTERIO.TalriVan.ObjectProperties_LTG.addMtoBlockData", ex)
            successful = False
        End Try
        Return successful
    End Function
#End Region 'MTO

#Region "DATAGRID"

    ''' <summary>
    ''' Columns for the pipe geometry table. POE_LINE_ID, POE_PIPE_CLASS, POE_DN1 and the DN sort
    ''' columns use the same names as the MTO table, and the export's distinct, filter and sort
    ''' expressions depend on these names.
    ''' </summary>
    Private Function createLtgTableStructure() As DataTable
        Dim newTable As New DataTable
        newTable.Columns.Add(New DataColumn("OBJ_HANDLE", GetType(String)))
        newTable.Columns.Add(New DataColumn("OBJ_LAYER", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_LINE_ID", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_DN1", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_DN2", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_DN1SORT", GetType(Double)))
        newTable.Columns.Add(New DataColumn("POE_DN2SORT", GetType(Double)))
        newTable.Columns.Add(New DataColumn("POE_FLUID", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_UNIT", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_SECTION", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_NO", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_PIPE_CLASS", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_INSUL_TYPE", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_INSUL_THK", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_PID", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_FROM", GetType(String)))
        newTable.Columns.Add(New DataColumn("POE_TO", GetType(String)))
        Return newTable
    End Function

#End Region 'DATAGRID

End Class
