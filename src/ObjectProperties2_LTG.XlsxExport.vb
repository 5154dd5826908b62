Imports TORTERIO.TORTERIOAcadConn
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports System.Exception
Imports Autodesk.AutoCAD
Imports System.IO
Imports OfficeOpenXml
Imports System.Runtime.InteropServices.Marshal

Partial Public Class ObjectProperties2_LTG
    Inherits TORTERIO.TORTERIOObjectProperties_BASE.ObjectPropertiesBase

#Region "Properties"

    ''' <summary>
    ''' TB must already have every column set here. The handle is stored as hex text (handle 255
    ''' becomes 'FF'), the same form used for the handle list in the line-list sheet.
    ''' </summary>
    Private Sub addDataTableValues(ByRef TB As DataTable,
                                   ByRef LtgObj As ObjectProperties2_LTG)

        Dim row As DataRow = TB.NewRow
        row.Item("OBJ_HANDLE") = Hex(LtgObj.ObjectID.Handle.Value)
        row.Item("OBJ_LAYER") = LtgObj.LayerName
        row.Item("POE_LINE_ID") = LtgObj.POE_LINE_ID
        row.Item("POE_DN1") = getDN1(LtgObj.POE_DN)
        row.Item("POE_DN2") = getDN2(LtgObj.POE_DN)
        ' Sort keys come from the split sizes, so a single size gets 0 for POE_DN2SORT.
        row.Item("POE_DN1SORT") = getDNSort(getDN1(LtgObj.POE_DN))
        row.Item("POE_DN2SORT") = getDNSort(getDN2(LtgObj.POE_DN))
        row.Item("POE_FLUID") = LtgObj.POE_FLUID
        row.Item("POE_UNIT") = LtgObj.POE_UNIT
        row.Item("POE_SECTION") = LtgObj.POE_SECTION
        row.Item("POE_NO") = LtgObj.POE_NO
        row.Item("POE_PIPE_CLASS") = LtgObj.POE_PIPE_CLASS
        row.Item("POE_INSUL_TYPE") = LtgObj.POE_INSUL_TYPE
        row.Item("POE_INSUL_THK") = LtgObj.POE_INSUL_THK
        row.Item("POE_PID") = LtgObj.POE_PID
        row.Item("POE_FROM") = LtgObj.POE_FROM
        row.Item("POE_TO") = LtgObj.POE_TO

        TB.Rows.Add(row)

    End Sub

    Private Function getDN1(ByVal DN As String) As String
        Dim ret As String = ""

        ' DN must not be Nothing. 'AxB' or 'AXB' split at the x. 'A"/B"' splits after the inch
        ' mark. 'A/B' splits only when no inch mark is present, so fractions such as 1-1/2" stay
        ' whole. Examples: '100x50' gives '100', '2"/1"' gives '2"', '100/50' gives '100',
        ' '1-1/2"' stays as is.
        Dim DN_Trimmed As String = DN.Trim
        ' first check if standard(with x in between, no slashes)
        If DN_Trimmed.Contains("x") Then
            ret = Split(DN, "x")(0)
        ElseIf DN_Trimmed.Contains("X") Then
            ret = Split(DN, "X")(0)
        ElseIf DN_Trimmed.Contains("""/") Then
            ' The split removes the inch mark of the first size, so it is added back.
            ret = Split(DN_Trimmed, """/")(0) & """"

            'dev-2A-2018-07-03: changed logic to test first for imperial so "/" if only allowed with "imperial"
        ElseIf (Not DN_Trimmed.Contains("""")) AndAlso DN_Trimmed.Contains("/") Then
            ret = Split(DN_Trimmed, "/")(0)

        Else
            ret = DN_Trimmed
        End If

        Return ret.Trim

    End Function

    ''' <summary>
    ''' Uses the same branch order as getDN1, and a single size gives an empty string. '2"/1"' gives
    ''' '1"', because the second part keeps its own inch mark.
    ''' </summary>
    Private Function getDN2(ByVal DN As String) As String
        Dim ret As String = ""

        Dim DN_Trimmed As String = DN.Trim
        ' first check if standard(with x in between, no slashes)
        If DN_Trimmed.Contains("x") Then
            ' Contains guarantees the separator, so index 1 exists. Anything after a second x is
            ' dropped: '100x50x25' gives '50'.
            ret = Split(DN, "x")(1)
        ElseIf DN_Trimmed.Contains("X") Then
            ret = Split(DN, "X")(1)
        ElseIf DN_Trimmed.Contains("""/") Then
            ret = Split(DN_Trimmed, """/")(1)

            'dev-2A-2018-07-03: changed logic to test first for imperial so "/" if only allowed with "imperial"
        ElseIf (Not DN_Trimmed.Contains("""")) AndAlso DN_Trimmed.Contains("/") Then
            ret = Split(DN_Trimmed, "/")(1)

        Else
            ret = ""
        End If

        Return ret.Trim

    End Function

    ''' <summary>
    ''' Gives a numeric key for ordering sizes: imperial values are turned into centimetres and
    ''' metric values are taken as they are. Empty input gives 0, which is what single-size rows get
    ''' for POE_DN2SORT.
    ''' </summary>
    Private Function getDNSort(ByVal DN As String) As Double
        Dim retVal As Double = 0.0

        ' check input
        If String.IsNullOrEmpty(DN) Then
            Return retVal
        End If

        ' imperial or metric?
        If DN.Contains("""") Then
            ' imperial
            ' get only part before first ", concated to 2 parts thru " ", 1st part into cm
            Dim ImpValue As String = TORTERIOString.TORTERIO_StringPart(DN, 0, """")
            ImpValue = ImpValue.Trim
            ' Hyphen and space both separate the whole inches from the fraction, so '1-1/2"' and
            ' '1 1/2"' both give 1*2.54 + 1/2*2.54 = 3.81.
            ImpValue = ImpValue.Replace("-", " ")
            If ImpValue.Contains(" ") Then
                Dim ImpParts() As String = Split(ImpValue, " ")
                ' Val reads only the leading number and ignores the rest, e.g. '2abc' gives 2.
                retVal = Val(ImpParts(0)) * 2.54

                ' 2nd part may contain number like x/x or maybe anything else
                Dim ImpPart2 As String = Mid(ImpValue, ImpValue.IndexOf(" ") + 1)
                ImpPart2 = ImpPart2.Trim
                If ImpPart2.Contains("/") Then
                    Dim Imp2Parts() As String = Split(ImpPart2, "/")
                    ' maybe check on dividing by 0?  Throw error in such case?
                    Try
                        Dim value2 = Val(Imp2Parts(0)) / Val(Imp2Parts(1)) * 2.54
                        retVal += value2
                    Catch ex As Exception
                        ' just ignor exception
                    End Try
                End If
            ElseIf ImpValue.Contains("/") Then
                ' only imperial part like 1-1/2
                Dim ImpParts() As String = ImpValue.Replace("""", "").Split("/"c)
                ' maybe check on dividing by 0?  Throw error in such case?
                If Val(ImpParts(1)) <> 0.0 Then
                    ' Reached only for a fraction with no whole-inch part, since hyphens became
                    ' spaces above: '1/2"' gives 1.27.
                    retVal = Val(ImpParts(0)) / Val(ImpParts(1)) * 2.54
                Else
                    ' ignore wrongly formatted values so 2\" equals 2 again
                    retVal = Val(ImpParts(0))
                End If
            Else
                ' standard imperial
                retVal = Val(DN) * 2.54
            End If

        Else
            ' metric so just value
            retVal = Val(DN)
        End If

        Return retVal

    End Function

#End Region

#Region "Create new Standard XLSX helper functions"

    ''' <summary>
    ''' Returns an open package on a copy of the template, or Nothing if the file exists and is
    ''' kept, or if the delete, copy or open fails. Each failure adds a message. The caller owns the
    ''' returned package and must dispose it.
    ''' </summary>
    Private Function createMtoXlsxFile(ByVal TemplateXlsxName As String,
                                    ByVal DestFolderName As String,
                                    ByRef MtoHeaderDetail As F_MTO_to_XLSX.MtoDetails,
                                    ByRef LtgDataRow As DataRowView,
                                    ByRef OverwriteExistingFile As Boolean) As OfficeOpenXml.ExcelPackage

        ' create new MTO Xlsx-file and open for return

        Dim retValXlsx As OfficeOpenXml.ExcelPackage = Nothing

        ' (first) construct rootname of file so fileexists check can be done
        ' names setup as
        ' <DLG_PROJECT_NAME>_BOM_<POE_LINE_ID>_<DLG_REV_NR>_<DLG_REV_DATE>

        ' project name
        Dim FilePart1ProjName As String = createValidFilename(MtoHeaderDetail.ProjectName)
        Dim FilePart2Phase As String = "BOM"
        Dim FilePart3LineID As String = createValidFilename(LtgDataRow.Item("POE_LINE_ID").ToString)
        Dim FilePart4RevNr As String = createValidFilename(MtoHeaderDetail.RevisionNumber)
        ' yyyyMMdd gives eight digits with no separators.
        Dim FilePart5RevDate As String = Format(MtoHeaderDetail.RevisionDate, "yyyyMMdd")

        Dim FileExt As String = ".xlsx"

        Dim destXlsxName As String = My.Computer.FileSystem.CombinePath(DestFolderName,
                                                                       FilePart1ProjName & "_" &
                                                                       FilePart2Phase & "_" &
                                                                       FilePart3LineID & "_" &
                                                                       FilePart4RevNr & "_" &
                                                                       FilePart5RevDate &
                                                                       FileExt)

        ' check on already existing file
        If My.Computer.FileSystem.FileExists(destXlsxName) Then
            ' ask user to ignore, replace or cancel??
            ' if not part of params as overwrite flag (clean of files will be done before with final question
            ' before clean anyhow)??
            If Not OverwriteExistingFile Then
                ' If not already set by and for other rows, ask question
                OverwriteExistingFile = (MsgBox("Overwrite existing File(s)", MsgBoxStyle.YesNo) = MsgBoxResult.Yes)
            End If
            If OverwriteExistingFile Then
                ' delete existing file
                Try
                    My.Computer.FileSystem.DeleteFile(destXlsxName)
                Catch ex As Exception
                    ' I tried though, but file is opened...
                End Try
            End If
        End If

        ' check again on existance of file
        If Not My.Computer.FileSystem.FileExists(destXlsxName) Then
            ' no file (this may be from checking or user decision(s), so go on

            ' create copy of empty template
            Try
                ' Copy errors are swallowed; the existence test below decides what happens next.
                My.Computer.FileSystem.CopyFile(TemplateXlsxName, destXlsxName)
            Catch ex As Exception
                ' Ignore, it is tested on existence after this try
            End Try

            If My.Computer.FileSystem.FileExists(destXlsxName) Then
                ' go head and open new excel-package for (immediate) return
                Try
                    Dim tmp2XlsxPkg As New OfficeOpenXml.ExcelPackage(My.Computer.FileSystem.GetFileInfo(destXlsxName))
                    If Not tmp2XlsxPkg Is Nothing Then
                        retValXlsx = tmp2XlsxPkg
                    Else
                        TORTERIOMessaging.MessageAdd("XLSX-File '" & destXlsxName & "' could not be opened/accessed, function cancelled.",
                                                "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile",
                                                Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("XLSX-File '" & destXlsxName & "' could not be opened/accessed, function cancelled.",
                                            "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile",
                                            ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            Else
                TORTERIOMessaging.MessageAdd("Template '" & TemplateXlsxName & "' could not be copied to '" & destXlsxName & "', function cancelled.",
                                        "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile",
                                        Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        Else
            ' destination file already existed, function canceled
            TORTERIOMessaging.MessageAdd("Destination file '" & destXlsxName & "' already exists, function cancelled.",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.createMtoXlsxFile",
                                    Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

        Return retValXlsx

    End Function

    ''' <summary>
    ''' Walks the template grid and replaces placeholders. DLG_ placeholders replace the whole cell
    ''' text, so anything else in that cell is dropped. POE_ placeholders are replaced in place, so
    ''' several can share one cell with other text. Any exception stops the walk and returns False;
    ''' cells handled up to then stay changed.
    ''' </summary>
    Private Function fillMtoXlsxHeader(ByRef XlsxSheet As ExcelWorksheet,
                                       ByRef LtgDataRow As DataRowView,
                                       ByRef MtoHeaderDetails As F_MTO_to_XLSX.MtoDetails,
                                       ByVal MaxRowCounter As Integer,
                                       ByVal MaxColCounter As Integer) As Boolean

        Dim retVal As Boolean = True

        Try
            ' needed items entirely depends on XlsxFile content given by template XLSX-file 
            ' note: excel sheet coordinates are 1 up compared to system arrays
            ' so loop from 1 to max
            For xCounter As Integer = 1 To MaxColCounter
                For yCounter As Integer = 1 To MaxRowCounter
                    Dim cellContents As Object = XlsxSheet.Cells(yCounter, xCounter).Value
                    If Not cellContents Is Nothing Then
                        ' may 'contain' "template" which needs to replace
                        Dim copyCellContents As String = cellContents.ToString

                        ' easiest would be first test for starting char "<" and ending ">"
                        If copyCellContents.Contains("<") AndAlso copyCellContents.Contains(">") Then
                            ' possible start of replace 
                            ' so use ordered combinations for 'replacables'

                            ' for MtoFileDetail-objectitems
                            If copyCellContents.Contains("<DLG_PROJECT_NAME>") Then
                                ' Because this replaces the whole text, the checks that follow
                                ' look at the project name itself.
                                copyCellContents = MtoHeaderDetails.ProjectName
                            End If

                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_LINE_ID>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_LINE_ID>", LtgDataRow.Item("POE_LINE_ID").ToString)
                            End If

                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_DN1>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_DN1>", LtgDataRow.Item("POE_DN1").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_FLUID>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_FLUID>", LtgDataRow.Item("POE_FLUID").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_UNIT>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_UNIT>", LtgDataRow.Item("POE_UNIT").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_SECTION>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_SECTION>", LtgDataRow.Item("POE_SECTION").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_NO>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_NO>", LtgDataRow.Item("POE_NO").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_PIPE_CLASS>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_PIPE_CLASS>", LtgDataRow.Item("POE_PIPE_CLASS").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_INSUL_TYPE>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_INSUL_TYPE>", LtgDataRow.Item("POE_INSUL_TYPE").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_INSUL_THK>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_INSUL_THK>", LtgDataRow.Item("POE_INSUL_THK").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_FROM>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_FROM>", LtgDataRow.Item("POE_FROM").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_TO>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_TO>", LtgDataRow.Item("POE_TO").ToString)
                            End If
                            ' for LtgDataRow-items
                            If copyCellContents.Contains("<POE_PID>") Then
                                copyCellContents = Replace(copyCellContents, "<POE_PID>", LtgDataRow.Item("POE_PID").ToString)
                            End If

                            ' all revision related items
                            If copyCellContents.Contains("<DLG_REV_NR>") Then
                                copyCellContents = MtoHeaderDetails.RevisionNumber
                            End If

                            If copyCellContents.Contains("<DLG_REV_DATE>") Then
                                ' No zero padding: day 5 of month 3 gives '5.3.' followed by the
                                ' four-digit year.
                                copyCellContents = MtoHeaderDetails.RevisionDate.Day.ToString & "." & MtoHeaderDetails.RevisionDate.Month.ToString & "." & MtoHeaderDetails.RevisionDate.Year.ToString
                            End If

                            If copyCellContents.Contains("<DLG_REV_REVISOR>") Then
                                copyCellContents = MtoHeaderDetails.RevisionRevisor
                            End If

                            If copyCellContents.Contains("<DLG_REV_DESCRIPTION>") Then
                                copyCellContents = MtoHeaderDetails.RevisionDescription
                            End If

                        End If

                        ' Writing back only changed text leaves numbers and dates in untouched
                        ' cells with their original type.
                        If copyCellContents <> XlsxSheet.Cells(yCounter, xCounter).Value.ToString Then
                            XlsxSheet.Cells(yCounter, xCounter).Value = copyCellContents
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' simply error and forget??
            TORTERIOMessaging.MessageAdd("Unknown error filling header data in Xlsx for LineID '" & LtgDataRow.Item("POE_LINE_ID").ToString & "'.",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.fillMtoXlsxHeader",
                                    ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            retVal = False
        End Try

        Return retVal

    End Function

    Private Function fillMtoXlsxDataRow(ByRef XlsxSheet As ExcelWorksheet,
                                        ByRef LtgDataRow As DataRowView,
                                        ByVal CurrentRow As Integer,
                                        ByVal MaxColCounter As Integer) As Boolean

        ' SUMCOUNT is prefixed with '0' so an empty value gives 0 instead of failing: '' gives 0,
        ' '12' gives '012' = 12, and '-3' gives '0-3' = 0. The row must contain every column read
        ' here.
        Dim retVal As Boolean = fillMtoXlsxDataRow(XlsxSheet,
                                    CurrentRow,
                                    LtgDataRow.Item("POE_LINE_ID").ToString,
                                    LtgDataRow.Item("POE_PIPE_CLASS").ToString,
                                    LtgDataRow.Item("POE_MTO_SC").ToString,
                                    LtgDataRow.Item("POE_TAG_NUMBER").ToString,
                                    LtgDataRow.Item("POE_FUNCTION").ToString,
                                    LtgDataRow.Item("POE_NUMBER").ToString,
                                    LtgDataRow.Item("POE_DN1").ToString,
                                    LtgDataRow.Item("POE_DN2").ToString,
                                    CInt(Val("0" & LtgDataRow.Item("SUMCOUNT").ToString)),
                                    LtgDataRow.Item("POE_REMARK").ToString)

        Return retVal

    End Function

    Private Function fillMtoXlsxDataRow(ByRef XlsxSheet As ExcelWorksheet,
                                            ByVal CurrentRow As Integer,
                                            ByVal LineID As String,
                                            ByVal PipeClass As String,
                                            ByVal MtoSC As String,
                                            ByVal TagNr As String,
                                            ByVal FunctionStr As String,
                                            ByVal NumberStr As String,
                                            ByVal DN1 As String,
                                            ByVal DN2 As String,
                                            ByVal Count As Integer,
                                            ByVal Remark As String) As Boolean


        Dim retVal As Boolean = True

        Try
            ' record or specific layer install, row should exist on forehand as the layers defined in dbConfig already.
            Dim RowHeight As Double = XlsxSheet.Row(CurrentRow).Height

            XlsxSheet.Cells(CurrentRow, 1).Value = PipeClass.Trim
            XlsxSheet.Cells(CurrentRow, 2).Value = MtoSC.Trim
            ' Column 3 always gets the text '1', not a number.
            XlsxSheet.Cells(CurrentRow, 3).Value = "1"
            ' 4 = tagnumber
            If FunctionStr.Trim.Length > 0 OrElse NumberStr.Trim.Length > 0 Then
                XlsxSheet.Cells(CurrentRow, 4).Value = FunctionStr.Trim & "-" & NumberStr.Trim
            Else
                XlsxSheet.Cells(CurrentRow, 4).Value = TagNr.Trim
            End If
            XlsxSheet.Cells(CurrentRow, 5).Value = DN1.Trim
            ' For MtoSC 'T' (case and surrounding spaces ignored) with no second size, DN1 is
            ' repeated in column 6.
            If MtoSC.Trim.ToUpper = "T" AndAlso DN2.Trim.Length = 0 Then
                XlsxSheet.Cells(CurrentRow, 6).Value = DN1.Trim
            Else
                XlsxSheet.Cells(CurrentRow, 6).Value = DN2.Trim
            End If
            ' 7 = ratio, not used in this sheet
            XlsxSheet.Cells(CurrentRow, 7).Value = ""
            ' 8 = Funtion not used here
            XlsxSheet.Cells(CurrentRow, 8).Value = ""
            ' A count of 0 or less writes nothing and leaves whatever the template cell held.
            If Count > 0 Then
                XlsxSheet.Cells(CurrentRow, 9).Value = Count
            End If
            ' 10 = remark. In first version once per linelist owner, so collect from all linelistitems all remarks and extend prepare string?
            Dim prepareRemark As String
            prepareRemark = Remark.Trim
            ' first test part of LTG to be added (tests depends of some MtoSC's and main function of LTG
            ' is to change/add related items, so addapt/test in code where callout to this routine is called
            If {"P", "E9", "SUP", "T", "X"}.Contains(MtoSC.Trim.ToUpper) Then
                prepareRemark = "Zeile prüfen;" & prepareRemark
            ElseIf MtoSC.Trim.ToUpper = "B1" OrElse MtoSC.Trim.ToUpper = "B" Then
                prepareRemark = "Sätze;" & prepareRemark
            End If
            ' The cleanup collapses repeated separators and strips them from both ends: ';a;;b;'
            ' gives 'a;b'.
            Do While prepareRemark.Contains(";;")
                prepareRemark = Replace(prepareRemark, ";;", ";")
            Loop
            Do While prepareRemark.StartsWith(";")
                prepareRemark = Mid(prepareRemark, 2)
            Loop
            Do While prepareRemark.EndsWith(";")
                prepareRemark = Mid(prepareRemark, 1, prepareRemark.Length - 1)
            Loop
            XlsxSheet.Cells(CurrentRow, 10).Value = prepareRemark.Trim
            XlsxSheet.Row(CurrentRow).Height = RowHeight

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unknown error filling datarow in Xlsx for LineID '" & LineID & "' / Row:" & CurrentRow.ToString & ".",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.fillMtoXlsxDataRow",
                                    ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            retVal = False
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' LtgDataRow is read only for the error message.
    ''' </summary>
    Private Function fillMtoXlsxDataRowEmpty(ByRef XlsxSheet As ExcelWorksheet,
                        ByRef LtgDataRow As DataRow,
                        ByVal CurrentRow As Integer,
                        ByVal MaxColCounter As Integer) As Boolean

        Dim retVal As Boolean = True

        Try
            For xCounter As Integer = 1 To MaxColCounter
                XlsxSheet.Cells(CurrentRow, xCounter).Clear()
            Next
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unknown error clearing datarow in Xlsx for LineID '" & LtgDataRow.Item("POE_LINE_ID").ToString & "' / Row:" & CurrentRow.ToString & ".",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.fillMtoXlsxDataRowEmpty",
                                    ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            retVal = False
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Keeps ASCII letters, digits and $(){}#-_ and spells out German umlauts and ß. Everything
    ''' else, including spaces and dots, is dropped: 'Projekt Ölwerk 2.0' gives 'ProjektOElwerk20'.
    ''' An empty or fully filtered name gives ''. FileName must not be Nothing.
    ''' </summary>
    Private Function createValidFilename(ByVal FileName As String) As String
        Dim newFileName As String = ""

        ' first create string with only valid chars, then check if first char is valid!!
        ' may inculde later the trim-spaces and '.' to be replaced with '-')
        ' for now with durth unique filename only simplye

        Dim checkTo As Integer = FileName.Length
        For counter As Integer = 1 To checkTo
            Dim currentChar As Char = CChar(Mid(FileName, counter, 1))
            If "1234567890abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ$(){}#-_".Contains(CStr(currentChar)) Then
                newFileName &= currentChar
            ElseIf currentChar = "ä" Then
                newFileName &= "ae"
            ElseIf currentChar = "ö" Then
                newFileName &= "oe"
            ElseIf currentChar = "ü" Then
                newFileName &= "ue"
            ElseIf currentChar = "ß" Then
                newFileName &= "ss"
            ElseIf currentChar = "Ä" Then
                newFileName &= "AE"
            ElseIf currentChar = "Ö" Then
                newFileName &= "OE"
            ElseIf currentChar = "Ü" Then
                newFileName &= "UE"
            Else
                ' ignore all other, may change to replace with '-'
            End If
        Next

        Return newFileName
    End Function

#End Region

#Region "LineList to XLS"


    Public Sub LineListXLS_DwgToXlsx()
        ' get module and module info for call
        Dim CoreMessageHandling As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)

        ' 1) ask for file to save data to
        Dim CurrentXlsxFile As String = getXlsxFileName("", "Select File to save drawing-data to:")

        ' The workbook must already exist; this routine only fills an existing file and never
        ' creates one.
        If CurrentXlsxFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(CurrentXlsxFile) Then
            ' Files is selected, but have to check rest only after this!

            Dim excelPkg As ExcelPackage = Nothing
            Dim hasChanged As Boolean = False
            ' separate try block for opening file
            Try
                excelPkg = New ExcelPackage(My.Computer.FileSystem.GetFileInfo(CurrentXlsxFile))

                Dim currentSheet As ExcelWorksheet
                ' The workbook must contain a sheet with exactly this name.
                currentSheet = excelPkg.Workbook.Worksheets.Item("POE_LINE_LIST")

                If testXlsStructure(currentSheet) Then
                    ' 2) get all data from drawing and (first of all) sort geometry data in small tables
                    ' prepend to table sortkey for dn-combination, then extra (sub)dn not just a simple sort

                    ' get objects from drawing and fill insertion containers with combined info
                    Dim CurrentDwgName As String = TORTERIOAcConn.AcadDocDatabase_Current.Filename
                    Dim GeomColl As List(Of ObjectProperties2_LTG)
                    GeomColl = getGeomFromDrawing()

                    If Not GeomColl Is Nothing AndAlso GeomColl.Count > 0 Then
                        ' remove sorting of geometry info and check if sorted lineidname and extra 
                        ' geometry need to be in separate lines
                        Dim GeomCollSorted As SortedList(Of String, ObjectProperties2_LTG) = getGeomObjectsSorted(GeomColl)
                        ' set first data row, when changed write row#
                        Dim currentRowcounter As Integer = 12
                        Dim CurrentSortVal As String = ""

                        ' 3) Do loop over geometry containers and add info lines with LineID subsequent DN-group, code goes here
                        For Each CurrentLtg As ObjectProperties2_LTG In GeomCollSorted.Values
                            Debug.Print(CurrentLtg.POE_DN & "//" & CurrentLtg.SortKey & "//" & CurrentLtg.SortKeyWithSize)

                            Dim LtgHandle As String = Hex(CurrentLtg.ObjectID.Handle.Value)

                            ' only on sortkey (no other call, so checked if recordline was already written)
                            If CurrentLtg.SortKey <> CurrentSortVal Then
                                currentRowcounter += 1
                                ' add general data from keyinfo = lineid + sizes, not equal to SortKeyWithSize!
                                updateXlsFromGeomInfo(currentSheet, cXLSHeaderRow, currentRowcounter, CurrentLtg, CurrentDwgName)

                                CurrentSortVal = CurrentLtg.SortKey
                            End If

                            ' should always added
                            ' Overwrites added param of GeomInfo LtgObj!!! (and not used from LtgObj
                            Dim currentHandles As String = currentSheet.Cells(currentRowcounter, 51).Text.Trim
                            ' Both the list and the handle are wrapped in ';' so only whole
                            ' entries match: handle '1A' is not found inside '11A;2B'.
                            If Not (";" & currentHandles & ";").Contains(";" & LtgHandle & ";") Then
                                If currentHandles <> "" Then
                                    currentHandles &= ";"
                                End If
                                currentHandles &= LtgHandle
                            End If
                            currentSheet.Cells(currentRowcounter, 51).Value = currentHandles

                            ' should also be added always
                            Dim CurrentLayers As String = currentSheet.Cells(currentRowcounter, 52).Text.Trim
                            ' Same whole-entry match as for handles. The cell is written only when
                            ' the layer is new.
                            If (";" & CurrentLayers & ";").Contains(";" & CurrentLtg.LayerName & ";") Then
                            Else
                                If CurrentLayers <> "" Then
                                    CurrentLayers &= ";"
                                End If
                                CurrentLayers &= CurrentLtg.LayerName
                                currentSheet.Cells(currentRowcounter, 52).Value = CurrentLayers
                            End If

                            ' _Update from POID's in AutoCAD?? or just use the POID when reading Sheet so first add POID-data in Ltg-class??

                            ' get info from Autocad directly...
                            updateXlsFromGeomInfo_PID(currentSheet, cXLSHeaderRow, currentRowcounter, CurrentLtg)


                            ' mark file as changed if needed (first loop done now (and something found to be real or not)
                            hasChanged = True
                        Next CurrentLtg

                        ' after write, check 'filler rows' AFTER the current records are added, 
                        ' (add partially 2!x empty rows as filler from last GeomdataRecord Added row
                        currentRowcounter += 1

                        ' 5) Loop over end of file add filler rows after last record until first two filled lines encountered
                        ' dump function and add empty rows from first referring to new sheet, 
                        Dim currentFillerRowcounter As Integer = 0
                        ' A row with non-empty cells in columns 1 to 60 gets those cells blanked
                        ' and resets the count. The loop ends after 11 consecutive rows with no
                        ' content in those columns.
                        Do
                            Dim RowTemplateOK As Boolean = True
                            ' check is current row is filled with data, if just one col found it is not 
                            For colCounter As Integer = 1 To 60
                                If Not currentSheet.Cells(currentRowcounter, colCounter).Value Is Nothing Then
                                    If currentSheet.Cells(currentRowcounter, colCounter).Value.ToString() <> "" Then
                                        currentSheet.Cells(currentRowcounter, colCounter).Value = ""
                                        RowTemplateOK = False
                                    End If
                                End If
                            Next
                            If RowTemplateOK Then
                                currentFillerRowcounter += 1
                            Else
                                currentFillerRowcounter = 0
                            End If
                            If currentFillerRowcounter > 10 Then
                                Exit Do
                            End If
                            currentRowcounter += 1
                        Loop

                    Else
                        TORTERIOMessaging.MessageAdd("No geometry objects for type '" & OPModule_DisplayName & "' found in drawing, function cancelled.",
                                                "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_XlsxToDwg",
                                                Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If

                    ' This is set even when no geometry was found, so the opened workbook is saved
                    ' whenever the structure test passed.
                    hasChanged = True

                End If

            Catch ex As Exception
                If ex.GetType().Name.ToUpper() Like "IOEXCEPTION" Then
                    TORTERIOMessaging.MessageAdd("Error saving file '" & CurrentXlsxFile & "', the file seems to be opened.",
                                            "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx",
                                            ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd("Unknown error exporting to file '" & CurrentXlsxFile & "'.",
                                            "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx",
                                            ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                hasChanged = False
            Finally
                ' show in integration message, not in rows, custom message?
                Dim FinalMsg As String = "Excel export finished"

                ' Save, dispose and the final message happen only when the package was opened.
                ' Dispose runs even if Save failed.
                If Not excelPkg Is Nothing Then
                    If hasChanged Then
                        Try
                            excelPkg.Save()
                            FinalMsg &= " successfully."
                        Catch exi As Exception
                            TORTERIOMessaging.MessageAdd("Error saving file '" & CurrentXlsxFile & "'.",
                                                    "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx",
                                                    exi, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            FinalMsg &= " with errors."
                        End Try
                    End If
                    Try
                        excelPkg.Dispose()
                    Catch exp As Exception
                        ' nothing really to do, just try
                    Finally
                        excelPkg = Nothing
                    End Try
                    TORTERIOAcConn.AcSendMessage(FinalMsg, True, False, True)
                End If
            End Try

        Else
            ' cancel action
            TORTERIOMessaging.MessageAdd("No (valid) file selected, function cancelled.",
                                    "TORTERIO.TalriVan.ObjectProperties_LTG.LineListXLS_DwgToXlsx",
                                    Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

        If TORTERIOMessaging.MessagesErrOccured(CoreMessageHandling) Then
            TORTERIOMessaging.MessagesShow(CoreMessageHandling, TORTERIOMessaging.MsgTypes.All, Nothing, False, False)
        End If

    End Sub

#End Region


End Class
