' Exchanges line data between an Excel line-list worksheet (read through OfficeOpenXml) and the
' property objects of drawing elements. Each direction works on one worksheet row. It scans the
' header row, strips spaces, dots and ampersands from each upper-cased header, and uses the result
' to find the matching column. One path appends an item's PID into the row's PID cell. The other
' copies recognised cells into named properties by reflection on every given item, then saves each
' item back to the drawing inside the caller's transaction. A structure check and a file-open
' dialog support these steps before a sheet is processed.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOObjectProperties_BASE.ObjectPropertiesBase
Imports OfficeOpenXml
Imports System.ComponentModel
Imports System.Reflection

Partial Public Class ObjectProperties2_LTG
    Inherits ObjectPropertiesBase

#Region "Functions & Subs"

#Region "XLSX-Conversion"

    ''' <summary>
    ''' Merges OPItem's PID into the PID cell of CurrentRowIndex, so one spreadsheet row can collect
    ''' the PIDs of several drawing objects. Nothing is done when the trimmed PID is empty. RetVal
    ''' is never changed, so every path returns True.
    ''' </summary>
    Private Function updateXlsFromGeomInfo_PID(ByRef XlsSheet As ExcelWorksheet,
                                          HeaderRowIndex As Integer,
                                          CurrentRowIndex As Integer,
                                          ByRef OPItem As ObjectProperties2_LTG) As Boolean

        Dim RetVal As Boolean = True

        Dim ValuePIDString As String = OPItem.POE_PID.Trim

        If ValuePIDString <> "" Then

            ' Only columns 1 to 42 are searched for the header; a PID header further right is
            ' never found.
            For i As Integer = 1 To 42

                Dim tmpValue As Object = XlsSheet.Cells(HeaderRowIndex, i).Value
                Dim tmpPropName As String = ""

                ' An empty header cell makes the code read the cell one row above, because a
                ' vertically merged header keeps its text only in the upper cell.
                If tmpValue Is Nothing = False Then
                    tmpPropName = tmpValue.ToString.Trim.ToUpper

                Else
                    'check if it is 2 cells wide (vertical merged) and search in row-1
                    tmpValue = XlsSheet.Cells(HeaderRowIndex - 1, i).Value

                    If tmpValue Is Nothing = False Then tmpPropName = tmpValue.ToString.Trim.ToUpper

                End If

                If tmpPropName <> "" Then

                    ' Normalising lets spelling variants meet one Case label: "P.I.D." and "p i d"
                    ' both become "PID".
                    tmpPropName = tmpPropName.Replace(" ", "").Replace(".", "").Replace("&", "")

                    Select Case tmpPropName

                        Case "PID"

                            'get Cell Value from xlsx
                            Dim newPID As String = XlsSheet.Cells(CurrentRowIndex, i).Text

                            ' Wrapping both sides in slashes turns the test into a whole-token
                            ' match, compared without case. With a cell of "A1/B2", the value "B"
                            ' gives "/A1/B2/", which does not contain "/B/", so "B" is appended.
                            ' The value "b2" is found, and the cell stays unchanged.
                            If Not ("/" & newPID.ToUpper & "/").Contains("/" & ValuePIDString.ToUpper & "/") Then

                                ' A separator is added only when the cell already has text, so an
                                ' empty cell receives just the PID, with no leading slash.
                                If newPID <> "" Then newPID &= "/"

                                newPID &= ValuePIDString
                                XlsSheet.Cells(CurrentRowIndex, i).Value = newPID

                                ' The loop stops only after a write. If the PID is already present
                                ' in one PID column, scanning continues, and a later column with a
                                ' PID header can still be updated.
                                Exit For

                            End If

                    End Select

                End If

            Next

        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Copies the values of CurrentRowIndex into every item in OPItems, then writes each item back
    ''' to its drawing object through TrAct. Columns 1 to 48 are scanned, with the same header
    ''' normalisation and merged-header fallback as the PID routine. The result of each
    ''' cellToProperty call is ignored, and RetVal stays True.
    ''' </summary>
    Private Function updateGeomFromXlsInfo(ByRef AcadDoc As Document,
                                           ByRef TrAct As Transaction,
                                           ByRef XlsSheet As ExcelWorksheet,
                                           HeaderRowIndex As Integer,
                                           CurrentRowIndex As Integer,
                                           ByRef OPItems As List(Of ObjectProperties2_LTG)) As Boolean

        Dim RetVal As Boolean = True

        For i As Integer = 1 To 48

            Dim tmpValue As Object = XlsSheet.Cells(HeaderRowIndex, i).Value
            Dim tmpPropName As String = ""

            If tmpValue Is Nothing = False Then
                tmpPropName = CStr(tmpValue).Trim.ToUpper

            Else
                'check if it is 2 cells wide (vertical merged) and search in row-1
                tmpValue = XlsSheet.Cells(HeaderRowIndex - 1, i).Value

                If tmpValue Is Nothing = False Then tmpPropName = CStr(tmpValue).Trim.ToUpper

            End If

            If tmpPropName <> "" Then

                tmpPropName = tmpPropName.Replace(" ", "").Replace(".", "").Replace("&", "")

                ' Select Case True takes the first case whose condition holds, so the order of the
                ' cases matters. SIZE, PIPECLASS, the insulation columns and PID are recognised
                ' but deliberately copy nothing into the drawing.
                Select Case True

                    Case tmpPropName = "SIZE"

                    Case tmpPropName = "PIPECLASS"

                    Case tmpPropName Like "INSUL*CLASSTYPE"

                    Case tmpPropName Like "INSUL*TH*"

                    Case tmpPropName = "PID"

                    Case tmpPropName = "FROM"
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_FROM")

                    Case tmpPropName = "TO"
                        'Write Value To-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TO")

                    Case tmpPropName Like "HEATING*TYPE"
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_HEATTRAC_HeatingType")

                    Case tmpPropName Like "HOLDING*TEMPERATURE"
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_HEATTRAC_HoldTemp")

                    Case tmpPropName Like "NPS*TRAC*QUANT*PIPE"
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_HEATTRAC_NPSTracQuantPipe")

                    Case tmpPropName Like "PAINT*SYST*" 'PAINT SYSTEM
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_PaintSyst")

                    Case tmpPropName Like "FLUID*NAME"
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_FluidName")

                    ' The bare header words here use exact equality, so "FLOWUNIT" does not stop
                    ' at the FLOW case and reaches the FLOW*UNIT pattern below.
                    Case tmpPropName = "OPERATION" 'OPERATION
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_Operation")

                    Case tmpPropName = "PHASE" 'PHASE
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_Phase")

                    Case tmpPropName = "FLOW" 'FLOW
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_Flow")

                    Case tmpPropName Like "FLOW*UNIT" 'FLOW
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_FlowUnit")

                    Case tmpPropName = "DENSITY" '(Einheit kg/m3) 'DENSITY
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div2_Density")

                    ' Temperature and pressure groups share the same header words, so the column
                    ' position decides the target. "DESIGN MIN" in column 24 fills DesignTempMin,
                    ' and the same header in column 28 fills DesignPressureMin. Outside columns 22
                    ' to 31 these headers fall through to the later cases.
                    Case (tmpPropName Like "DESIGN*MIN*" AndAlso i >= 22 AndAlso i <= 26)
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TempData_DesignTempMin")

                    Case (tmpPropName Like "DESIGN*MAX*" AndAlso i >= 22 AndAlso i <= 26)
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TempData_DesignTempMax")

                    Case (tmpPropName Like "OPERATING*MIN*" AndAlso i >= 22 AndAlso i <= 26)
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TempData_OperatingTempMin")

                    Case (tmpPropName Like "OPERATING*NORM*" AndAlso i >= 22 AndAlso i <= 26)
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TempData_OperatingTempNorm")

                    Case (tmpPropName Like "OPERATING*MAX*" AndAlso i >= 22 AndAlso i <= 26)
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TempData_OperatingTempMax")

                    Case (tmpPropName Like "DESIGN*MIN*" AndAlso i >= 27 AndAlso i <= 31) 'DESIGN PRESSURE MIN
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_PressureData_DesignPressureMin")

                    Case (tmpPropName Like "DESIGN*MAX*" AndAlso i >= 27 AndAlso i <= 31) 'DESIGN PRESSURE MAX
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_PressureData_DesignPressureMax")

                    Case (tmpPropName Like "OPERATING*MIN*" AndAlso i >= 27 AndAlso i <= 31) 'OPERATING PRESSURE MIN
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_PressureData_OperatingPressureMin")

                    Case (tmpPropName Like "OPERATING*NORM*" AndAlso i >= 27 AndAlso i <= 31) 'OPERATING PRESSURE NORM
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_PressureData_OperatingPressureNorm")

                    Case (tmpPropName Like "OPERATING*MAX*" AndAlso i >= 27 AndAlso i <= 31) 'OPERATING PRESSURE MAX
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_PressureData_OperatingPressureMax")

                        '---------------------------------------------------------
                        'Rest
                    Case tmpPropName Like "BASE*MATERIAL*" AndAlso i >= 32
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div3_BaseMaterial")

                    Case tmpPropName Like "CORR*ALLOW*" AndAlso i >= 32 'CORROSION ALLOWANCE
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div3_CorrAllowed")

                    Case tmpPropName Like "STRESS*CATEGORY*" AndAlso i >= 32 'STRESS CATEGORY
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div3_StressCat")

                    Case tmpPropName Like "STRESS*SYS*TEM*NUMB*" AndAlso i >= 32 'STRESS SYSTEM NUMBER
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div3_StressSystemNumber")

                    Case tmpPropName = "PRESSURE" AndAlso i >= 32 'PRESSURE
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TestingParam_Pressure")

                    Case tmpPropName = "MEDIUM" AndAlso i >= 32
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TestingParam_Medium")

                    Case tmpPropName = "NDT" AndAlso i >= 32
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TestingParam_NDT")

                    Case tmpPropName Like "PWHT*HARDN*TEST*" AndAlso i >= 32
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_TestingParam_PWHT")

                    Case tmpPropName Like "FLUID*GROUP*" AndAlso i >= 32 'FLUID GROUP
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div4_FluidGroup")

                    ' The SIZE case above needs the whole header to equal "SIZE", so "SIZE M
                    ' DESIGN PRESSURE" is not taken by it and ends up here.
                    Case tmpPropName Like "SIZE*DESIGN*PRESSURE*" AndAlso i >= 32 'SIZE M DESIGN PRESSURE
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div4_SizeMDesignPressure")

                    Case tmpPropName Like "DGVO*CATEG*" AndAlso i >= 32 'DGVO CAT
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Classification_DGVOCat")

                    Case tmpPropName Like "MODULE*INSPECT*" AndAlso i >= 32 'MODULE or INSP
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Classification_ModuleOrInspect")

                    Case tmpPropName Like "ISOMETR*DRAWING*" AndAlso i >= 32 'ISOMETRIC DRAWING NO
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div5_IsoDwgNo")

                    ' The trailing wildcard accepts both "REMARK" and "REMARKS".
                    Case tmpPropName Like "REMARK*" AndAlso i >= 32 'REMARKS
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div5_Remarks")

                    Case tmpPropName Like "PRESSURE*TEST*SYST*" AndAlso i >= 32 'PRESSURE TESTING SYSTEM
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div5_PressureTestSystem")

                    Case tmpPropName Like "ISBL*OSBL*" AndAlso i >= 32 'ISBL/OSBL
                        'Write Value From-Property
                        cellToProperty(XlsSheet, CurrentRowIndex, i, OPItems, "POE_Div5_IsblOsbl")

                End Select

            End If

        Next

        ' Saving happens once, after all columns are processed, so each object is written with the
        ' complete set of row values and not once per column.
        For Each item In OPItems
            item.saveDataToObject(AcadDoc, TrAct, True)
        Next

        Return RetVal

    End Function

    ''' <summary>
    ''' Writes one cell into the property DestPropName of every item in OPItems. The property is
    ''' looked up by name at run time, so a misspelled name is only caught here, where it is
    ''' reported as an error. An empty cell (Value is Nothing) changes nothing and returns True. A
    ''' missing property or an exception returns False.
    ''' </summary>
    Private Function cellToProperty(ByRef XLSSheet As ExcelWorksheet,
                              RowIndex As Integer,
                              ColIndex As Integer,
                              ByRef OPItems As List(Of ObjectProperties2_LTG),
                              ByRef DestPropName As String) As Boolean

        Dim RetVal As Boolean = True

        Try

            Dim valueObj As Object = XLSSheet.Cells(RowIndex, ColIndex).Value

            If valueObj Is Nothing = False Then

                Dim valueString As String = ""

                valueString = XLSSheet.Cells(RowIndex, ColIndex).Value.ToString

                Dim newValue As Object = Nothing

                ' GetProperty without binding flags finds only public instance or static
                ' properties. The name must match exactly, including case.
                Dim TmpProp As PropertyInfo = GetType(ObjectProperties2_LTG).GetProperty(DestPropName)

                If TmpProp Is Nothing = False Then

                    Select Case True

                        ' Replacing commas with dots lets decimal commas parse, because Val only
                        ' accepts a dot. Val reads the leading numeric part and stops at the first
                        ' other character. "12,5" gives 12.5, "12,5 bar" gives 12.5, and "abc"
                        ' gives 0.
                        Case TmpProp.PropertyType.Equals(GetType(Double)) OrElse TmpProp.PropertyType.Equals(GetType(Double?))
                            newValue = Val(valueString.Replace(",", "."))

                        ' CInt rounds half to even after Val: "2,5" gives 2 and "3,5" gives 4.
                        Case TmpProp.PropertyType.Equals(GetType(Integer)) OrElse TmpProp.PropertyType.Equals(GetType(Integer?))
                            newValue = CInt(Val(valueString.Replace(",", ".")))

                        Case TmpProp.PropertyType.Equals(GetType(String))
                            newValue = valueString

                        ' Types other than Double, Integer and String are reported as a warning,
                        ' and the raw text is still passed on for assignment.
                        Case Else
                            TORTERIOMessaging.MessageAdd2("Error updating dwg from xlsx, row/col: " & RowIndex.ToString & "/" & ColIndex.ToString & vbCrLf &
                                                         "Property '" & DestPropName & "' ... unknown type", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                            newValue = valueString

                    End Select

                    ' Items are updated one after another. If SetValue fails for one item, the
                    ' earlier items keep the new value and the Catch block returns False.
                    For Each OPITEM In OPItems
                        TmpProp.SetValue(OPITEM, newValue)
                    Next

                Else
                    TORTERIOMessaging.MessageAdd2("Error updating dwg from xlsx, row/col: " & RowIndex.ToString & "/" & ColIndex.ToString & vbCrLf &
                                                   "Property '" & DestPropName & "' does not exist", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)

                    RetVal = False

                End If

            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error updating dwg from xlsx, row/col: " & RowIndex.ToString & "/" & ColIndex.ToString, ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            RetVal = False

        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Checks that a sheet exists and that its first header cell reads "SIZE". Each check runs only
    ''' if the previous one passed, so the cell read is never attempted on a missing sheet. The text
    ''' is upper-cased but not trimmed, so " SIZE" fails the check.
    ''' </summary>
    Private Function testXlsStructure(ByRef XlsSheet As ExcelWorksheet) As Boolean

        Dim RetVal As Boolean = True

        If RetVal Then
            RetVal = (XlsSheet Is Nothing = False)
            If RetVal = False Then TORTERIOMessaging.MessageAdd("XLSX-File is not a valid Line-List file (structure of the file does not meet the rules), function cancelled.",
                                                            "TORTERIO.TalriVan.ObjectProperties_LTG.testXlsStructure", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If

        If RetVal Then
            RetVal = XlsSheet.Cells(cXLSHeaderRow, 1).Text.ToUpper = "SIZE"
            If RetVal = False Then TORTERIOMessaging.MessageAdd("XLSX-File is not a valid Line-List file (structure of the file does not meet the rules, Cell 10,1 <> 'SIZE'), function cancelled.",
                                                            "TORTERIO.TalriVan.ObjectProperties_LTG.testXlsStructure", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Shows an open dialog restricted to existing .xlsx files and returns the chosen path, or ""
    ''' when the user cancels.
    ''' </summary>
    Private Function getXlsxFileName(preSelectedFile As String, DialogTitle As String) As String

        Dim RetVal As String = ""

        Dim dlg As New Windows.Forms.OpenFileDialog
        Dim PreSelectedFileInfo As IO.FileInfo = Nothing

        ' The dialog starts in the folder of preSelectedFile when one is given, otherwise in the
        ' folder of the current drawing. Lookup failures are swallowed, which leaves
        ' PreSelectedFileInfo as Nothing.
        If preSelectedFile.Trim.Length > 0 Then

            Try
                PreSelectedFileInfo = My.Computer.FileSystem.GetFileInfo(preSelectedFile)

            Catch ex As Exception
            End Try

        Else
            Try
                PreSelectedFileInfo = My.Computer.FileSystem.GetFileInfo(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name)

            Catch ex As Exception
            End Try

        End If

        ' Without a usable starting file the dialog opens at C:\. FileName is cleared in both
        ' branches, so only the folder is preselected and never a file.
        If PreSelectedFileInfo Is Nothing Then
            dlg.InitialDirectory = "C:\"
            dlg.FileName = ""

        Else
            dlg.InitialDirectory = PreSelectedFileInfo.Directory.FullName
            dlg.FileName = ""

        End If

        dlg.Filter = "Excel File (*.xlsx)|*.xlsx"
        dlg.CheckFileExists = True
        dlg.CheckPathExists = True
        dlg.DefaultExt = ".xlsx"
        dlg.Multiselect = False

        dlg.Title = DialogTitle

        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            RetVal = dlg.FileName
        End If

        Return RetVal

    End Function

#End Region

#End Region

End Class
