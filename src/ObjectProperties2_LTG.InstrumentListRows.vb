Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports OfficeOpenXml

Partial Public Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase

#Region "XLSX-Functions, InstrumentList"

    ''' <summary>
    ''' The V2 data of the line whose handle the text gives ("&amp;h" plus hex, as the attribute
    ''' cXLS2AttNameHandle holds it), or Nothing when there is no such line or it carries no V2 data.
    ''' </summary>
    Private Function getLtgFromHandle(ByRef AcadDb As Database, ByRef TrAct As Transaction, ByVal HandleText As String) As ObjectProperties2_LTG
        Dim ltg As ObjectProperties2_LTG = Nothing
        Try
            ' CType reads the "&h" prefix as hexadecimal: "&h2A3" gives 675.
            Dim ltgObj As DBObject = TORTERIOAcTools.getObjectByHandle(TrAct, AcadDb, CType(HandleText, Long), OpenMode.ForRead)
            If Not ltgObj Is Nothing Then
                ltg = TryCast(getDataFromObject(ltgObj.ObjectId, TrAct, Me.OPModuleItem), ObjectProperties2_LTG)
            End If
        Catch ex As Exception
            MessageAdd2("Invalid handle to pipe '" & HandleText & "'.", ex, MsgTypes.Err)
        End Try
        Return ltg
    End Function

    ''' <summary>
    ''' Writes one instrument into row CurrentRowIndex: under each heading of HeaderRowIndex the
    ''' attribute whose tag equals the heading (any case), under "Line-ID" the line ID of the line the
    ''' block points to, then the drawing's file name and the block's handle.
    ''' </summary>
    Private Function updateXls2FromGeomInfo(ByRef AcadDb As Database,
                                            ByRef TrAct As Transaction,
                                            ByRef XlsSheet As ExcelWorksheet,
                                            ByVal HeaderRowIndex As Integer,
                                            ByVal CurrentRowIndex As Integer,
                                            ByVal BlockData As KeyValuePair(Of String, SortedList(Of String, String))) As Boolean
        Dim Attributes As SortedList(Of String, String) = BlockData.Value
        For ColIdx As Integer = 1 To cXLS2FilenameColumn - 1
            Dim ColHead As String = XlsSheet.Cells(HeaderRowIndex, ColIdx).Text.Trim.ToUpper
            If ColHead = "LINE-ID" Then
                Dim Ltg As ObjectProperties2_LTG = getLtgFromHandle(AcadDb, TrAct, Attributes(cXLS2AttNameHandle))
                If Not Ltg Is Nothing Then XlsSheet.Cells(CurrentRowIndex, ColIdx).Value = Ltg.POE_LINE_ID
            ElseIf ColHead <> "" AndAlso Attributes.ContainsKey(ColHead) Then
                XlsSheet.Cells(CurrentRowIndex, ColIdx).Value = Attributes(ColHead)
            End If
        Next
        XlsSheet.Cells(CurrentRowIndex, cXLS2FilenameColumn).Value = AcadDb.Filename
        XlsSheet.Cells(CurrentRowIndex, cXLS2BlockHandleColumn).Value = Attributes("BLREFHANDLE")
        Return True
    End Function

    ''' <summary>
    ''' Each attribute of the block whose tag equals a heading of HeaderRowIndex gets the text of
    ''' that column in CurrentRowIndex, where it differs.
    ''' </summary>
    Private Function updateGeomFromXls2(ByRef TrAct As Transaction,
                                        ByRef BlRef As BlockReference,
                                        ByRef XlsSheet As ExcelWorksheet,
                                        ByVal HeaderRowIndex As Integer,
                                        ByVal CurrentRowIndex As Integer) As Boolean
        For ColIdx As Integer = 1 To cXLS2FilenameColumn - 1
            Dim ColHead As String = XlsSheet.Cells(HeaderRowIndex, ColIdx).Text.Trim
            If ColHead = "" Then Continue For
            Dim AttRef As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, ColHead, OpenMode.ForRead)
            Dim CellText As String = XlsSheet.Cells(CurrentRowIndex, ColIdx).Text
            If Not AttRef Is Nothing AndAlso AttRef.TextString <> CellText Then
                If Not AttRef.IsWriteEnabled Then AttRef.UpgradeOpen()
                AttRef.TextString = CellText
            End If
        Next
        Return True
    End Function

#End Region

End Class
