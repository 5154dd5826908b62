Imports OfficeOpenXml

''' <summary>Workbooks and user settings that the jobs read, made by the tests.</summary>
Public Module Workbooks

    ''' <summary>The plug-in's user settings.</summary>
    Public Function Settings() As Configuration.ApplicationSettingsBase
        Return GetType(TORTERIO.TalriVan.ObjectProperties2_LTG).Assembly.GetType("TORTERIO.TalriVan.My.MySettings").GetProperty("Default").GetValue(Nothing)
    End Function

    ''' <summary>Sets one of the plug-in's user settings, as an earlier run would have left it.</summary>
    Public Sub SetSetting(name As String, value As Object)
        Settings()(name) = value
    End Sub

    ''' <summary>A workbook whose sheets get the given cells, e.g. {"Sheet1", "A1", "text"}.</summary>
    Public Function MakeWorkbook(path As String, ParamArray cells As String()()) As String
        Using pkg As New ExcelPackage(New IO.FileInfo(path))
            For Each c In cells
                Dim ws = If(pkg.Workbook.Worksheets(c(0)), pkg.Workbook.Worksheets.Add(c(0)))
                ws.Cells(c(1)).Value = c(2)
            Next
            pkg.Save()
        End Using
        Return path
    End Function

    ''' <summary>The texts of a sheet's cells in rows from firstRow on, up to the first row whose column 2 is empty.</summary>
    Public Function ReadRows(path As String, sheet As Object, firstRow As Integer, lastCol As Integer) As List(Of String())
        Dim rows As New List(Of String())
        Using pkg As New ExcelPackage(New IO.FileInfo(path))
            Dim ws As ExcelWorksheet = pkg.Workbook.Worksheets(sheet)
            Dim r As Integer = firstRow
            Do While ws.Cells(r, 2).Text <> ""
                rows.Add(Enumerable.Range(1, lastCol).Select(Function(c) ws.Cells(r, c).Text).ToArray)
                r += 1
            Loop
        End Using
        Return rows
    End Function

    Public Function CellText(path As String, sheet As Object, address As String) As String
        Using pkg As New ExcelPackage(New IO.FileInfo(path))
            Return pkg.Workbook.Worksheets(sheet).Cells(address).Text
        End Using
    End Function

End Module
