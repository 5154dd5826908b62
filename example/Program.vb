' The example host: it does the CAD program's part (a drawing and its command line) and the
' framework's part (the palette that sets a module's properties, places labels and offers the
' modules' functions) so that the plug-in can be tried. Commands are read from standard input.
Public Module Program

    ''' <summary>
    ''' The drawing every command works on. OpenDrawing sets it and also hands it to the document
    ''' manager as the active document.
    ''' </summary>
    Public Doc As Document
    ''' <summary>
    ''' Invariant culture, so "1.5" parses and prints with a dot on any machine. It is used for
    ''' points, OPSET values and LIST output.
    ''' </summary>
    Private ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ''' <summary>
    ''' The first argument names the drawing. Without one, Drawing1.dwg is resolved against the
    ''' current directory. The exit code is 0 whichever way the loop ends.
    ''' </summary>
    Function Main(args As String()) As Integer
        OpenDrawing(If(args.Length > 0, args(0), "Drawing1.dwg"))
        Do
            Console.Write("Command: ")
            Dim line As String = Console.In.ReadLine()
            ' ReadLine gives Nothing at the end of input, which ends the session the same way QUIT
            ' does.
            If line Is Nothing Then Exit Do
            ' Echoing the raw line makes the output read as a transcript when commands come from a
            ' redirected file.
            Console.WriteLine(line)
            line = line.Trim
            If line.ToUpperInvariant = "QUIT" Then Exit Do
            If line = "" Then Continue Do
            Try
                ' An exception from a command is printed and the loop goes on, so one bad command
                ' does not end the session.
                RunCommand(line)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
        Loop
        Return 0
    End Function

    ''' <summary>Starts an empty drawing of that name and makes it current.</summary>
    Public Sub OpenDrawing(drawingPath As String)
        ' The relative name is made absolute, and its folder is created if it is missing.
        Dim path As String = IO.Path.GetFullPath(drawingPath)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Doc = New Document(path)
        Application.DocumentManager.MdiActiveDocument = Doc
    End Sub

    ''' <summary>Splits off the first word; rest gets what follows it.</summary>
    Private Function NextWord(text As String, ByRef rest As String) As String
        text = text.Trim
        Dim pos As Integer = text.IndexOf(" "c)
        rest = If(pos < 0, "", text.Substring(pos + 1).Trim)
        Return If(pos < 0, text, text.Substring(0, pos))
    End Function

    Private Function ParsePoint(text As String) As Point3d
        ' "1,2" gives (1,2,0) and "1,2,3" gives (1,2,3). Fewer than two numbers throws, and Main
        ' prints the error.
        Dim v As Double() = text.Split(","c).Select(Function(p) Double.Parse(p, Inv)).ToArray
        Return New Point3d(v(0), v(1), If(v.Length > 2, v(2), 0))
    End Function

    Private Function FindId(handle As String) As ObjectId
        ' Handles are read as hex, e.g. "2A3" is 675, the same form Append and LIST print.
        Dim id As ObjectId = Doc.Database.GetObjectId(Convert.ToInt64(handle, 16))
        If Not id.IsValid OrElse id.IsErased Then Throw New ArgumentException("No object with handle " & handle)
        Return id
    End Function

    Private Function ModuleType(name As String) As Type
        ' Modules are found by their simple class name in the plug-in assembly, among types
        ' deriving from ObjectPropertiesBase.
        Dim t As Type = GetType(TORTERIO.TalriVan.ObjectProperties_LTG).Assembly.GetTypes.FirstOrDefault(
            Function(x) x.Name = name AndAlso GetType(ObjectPropertiesBase).IsAssignableFrom(x))
        If t Is Nothing Then Throw New ArgumentException("No module " & name)
        Return t
    End Function

    Private Function NewModule(t As Type) As ObjectPropertiesBase
        Dim item As ObjectPropertiesBase = CType(Activator.CreateInstance(t), ObjectPropertiesBase)
        ' A fresh module gets its defaults before any caller reads its settings or functions.
        item.resetToDefaults()
        Return item
    End Function

    ''' <summary>"A=1;B=2" as pairs, in their order.</summary>
    Private Function Assignments(text As String) As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        ' Parts without "=" are dropped, and empty text yields an empty list.
        For Each part In text.Split(";"c).Where(Function(p) p.Contains("="))
            Dim pos As Integer = part.IndexOf("="c)
            ' The split is at the first "=", so "A=x=y" gives key A and value "x=y". The key is
            ' trimmed and the value is kept as typed.
            list.Add(New KeyValuePair(Of String, String)(part.Substring(0, pos).Trim, part.Substring(pos + 1)))
        Next
        Return list
    End Function

    Public Sub RunCommand(line As String)
        Dim rest As String = ""
        ' The command word is matched case-insensitively, and rest receives its arguments.
        Select Case NextWord(line, rest).ToUpperInvariant
            Case "LINE"
                Dim p1 As String = NextWord(rest, rest)
                Dim p2 As String = NextWord(rest, rest)
                Dim ent As New Line(ParsePoint(p1), ParsePoint(p2))
                ' The layer is all remaining text, so it may contain spaces.
                If rest <> "" Then ent.Layer = rest
                Append(ent)
            Case "INSERT"
                Dim name As String = NextWord(rest, rest)
                Dim ent As New BlockReference(ParsePoint(NextWord(rest, rest)), name)
                ' Passing "" as the ByRef argument only peeks at the next word, leaving rest
                ' untouched. A first word without "=" is taken as the layer, otherwise the text is
                ' read as attribute assignments.
                If rest <> "" AndAlso Not NextWord(rest, "").Contains("=") Then ent.Layer = NextWord(rest, rest)
                Append(ent)
                For Each pair In Assignments(rest)
                    ' Each attribute sits at the insertion point, on the block's layer, in the
                    ' drawing's current text style.
                    ent.AttributeCollection.AppendAttribute(New AttributeReference(ent.Position, pair.Value, pair.Key, Doc.Database.Textstyle) With {.Layer = ent.Layer})
                Next
            Case "SELECT"
                If rest = "" Then
                    Dim res = Doc.Editor.SelectImplied
                    ' Handles are printed in hex, and nothing is listed when the implied selection
                    ' status is not OK.
                    Console.WriteLine("Selected: " & If(res.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK, String.Join(" ", res.Value.GetObjectIds.Select(Function(i) Hex(i.Handle.Value))), ""))
                Else
                    ' Every handle is resolved first, so an unknown one throws before the
                    ' selection changes.
                    Doc.Editor.SetImpliedSelection(rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf FindId).ToArray)
                End If
            Case "LIST"
                List()
            Case "OPSET"
                Dim t As Type = ModuleType(NextWord(rest, rest))
                Dim handle As String = NextWord(rest, rest)
                ' "-" sets properties on a detached module through reflection, and nothing is
                ' stored. A key that is not a public property leaves GetProperty with Nothing, and
                ' the command ends in an error.
                If handle = "-" Then
                    Dim item As ObjectPropertiesBase = NewModule(t)
                    For Each pair In Assignments(rest)
                        Dim prop = t.GetProperty(pair.Key)
                        prop.SetValue(item, Convert.ChangeType(pair.Value, prop.PropertyType, Inv))
                    Next
                Else
                    SetProperties(t, FindId(handle), Assignments(rest))
                End If
            Case "OPLABEL"
                Dim t As Type = ModuleType(NextWord(rest, rest))
                Dim target As ObjectId = FindId(NextWord(rest, rest))
                ' All text after the target handle is the label position.
                PlaceLabel(t, target, ParsePoint(rest))
            Case "OPRUN"
                Dim item As ObjectPropertiesBase = NewModule(ModuleType(NextWord(rest, rest)))
                If rest = "" Then
                    ' Without a function name, the module's functions are listed.
                    For Each f In item.OPUserDefFunctions.Values
                        Console.WriteLine(String.Format("{0} - {1} (icon {2}x{3})", f.Name, f.Description, f.Icon.Width, f.Icon.Height))
                    Next
                Else
                    ' The function is looked up by the given name as key and invoked.
                    item.OPUserDefFunctions(rest).UserFunction.Invoke()
                End If
            Case Else
                Console.WriteLine("Unknown command.")
        End Select
    End Sub

    Private Sub Append(ent As Entity)
        Using tr As Transaction = Doc.TransactionManager.StartTransaction
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Doc.Database, OpenMode.ForWrite).AppendEntity(ent)
            tr.Commit()
        End Using
        ' The handle is printed after the commit, once the entity belongs to the database.
        Console.WriteLine("Handle: " & Hex(ent.Handle.Value))
    End Sub

    ''' <summary>The palette: converts each value with the property's TypeConverter and saves all, or nothing.</summary>
    Private Sub SetProperties(t As Type, id As ObjectId, values As List(Of KeyValuePair(Of String, String)))
        Using tr As Transaction = Doc.TransactionManager.StartTransaction
            ' Data already stored on the object is edited in place. Otherwise a default module is
            ' attached to the id.
            Dim item As ObjectPropertiesBase = ObjectPropertiesBase.getDataFromObject(id, tr, OPModules.getOPModuleItem(t))
            If item Is Nothing Then
                item = NewModule(t)
                item.ObjectID = id
            End If
            ' The TypeDescriptor lookup by name is case-sensitive, and it carries the read-only
            ' and browsable flags checked next.
            Dim props = ComponentModel.TypeDescriptor.GetProperties(item)
            For Each pair In values
                Dim prop = props(pair.Key)
                If prop Is Nothing OrElse prop.IsReadOnly OrElse Not prop.IsBrowsable Then
                    Console.WriteLine("Unknown property '" & pair.Key & "', nothing stored.")
                    ' Returning inside Using disposes the transaction uncommitted, so values set
                    ' earlier in this call are not saved.
                    Return
                End If
                Try
                    ' The property's converter parses invariant text, e.g. "2.5" for a Double
                    ' property.
                    prop.SetValue(item, prop.Converter.ConvertFromInvariantString(pair.Value))
                Catch ex As Exception
                    Console.WriteLine("Invalid value '" & pair.Value & "' for " & pair.Key & ", nothing stored.")
                    Return
                End Try
            Next
            item.saveDataToObject(Doc, tr, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Places the module's label block from its settings, with the label XData pointing at the object.</summary>
    Private Sub PlaceLabel(t As Type, target As ObjectId, position As Point3d)
        Dim item As ObjectPropertiesBase = NewModule(t)
        Dim label As New BlockReference(position, item.OPModule_LabelBlockName) With {
            .Scale = item.OPModule_LabelBlockScale, .Rotation = item.OPModule_LabelBlockRot90 * Math.PI / 180}
        If item.OPModule_LabelBlockLayer <> "" Then label.Layer = item.OPModule_LabelBlockLayer
        ' The label gets a handle when it is appended, before its XData is written.
        Append(label)
        Using tr As Transaction = Doc.TransactionManager.StartTransaction
            Dim appName As String = item.OPModuleItem.LabelAppName
            ' The application name is registered before XData names it. Code 1001 holds that name,
            ' and 1005 holds the target's handle in hex.
            OPCADTools.registerApp(tr, Doc.Database, appName)
            label.XData = New ResultBuffer(New TypedValue(1001, appName), New TypedValue(1005, Hex(target.Handle.Value)))
            tr.Commit()
        End Using
    End Sub

    Private Sub List()
        Using tr As Transaction = Doc.TransactionManager.StartTransaction
            For Each id As ObjectId In TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Doc.Database, OpenMode.ForRead)
                ' Erased entries in model space are skipped.
                If id.IsErased Then Continue For
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                Dim head As String = Hex(id.Handle.Value) & " " & id.ObjectClass.DxfName & " layer=" & ent.Layer
                If TypeOf ent Is Line Then
                    Dim ln As Line = ent
                    Console.WriteLine(head & " " & ln.StartPoint.ToString & "-" & ln.EndPoint.ToString)
                ElseIf TypeOf ent Is BlockReference Then
                    Dim br As BlockReference = ent
                    ' Rotation is turned back to degrees, e.g. 1.5708 radians prints as about 90.
                    Console.WriteLine(head & " name=" & br.Name & " at " & br.Position.ToString & String.Format(Inv, " scale={0} rotation={1}", br.Scale, br.Rotation * 180 / Math.PI))
                    For Each attId As ObjectId In br.AttributeCollection
                        Dim att As AttributeReference = tr.GetObject(attId, OpenMode.ForRead)
                        Console.WriteLine("  ATTRIB " & att.Tag & "=" & att.TextString & If(att.Invisible, " (hidden)", ""))
                    Next
                Else
                    Console.WriteLine(head)
                End If
                If ent.XData IsNot Nothing Then
                    For Each tv As TypedValue In ent.XData
                        ' A 1001 value starts an application group. Every other value is indented
                        ' under it with its type code.
                        Console.WriteLine(If(tv.TypeCode = 1001, "  XDATA ", "    " & tv.TypeCode & " ") & Convert.ToString(tv.Value, Inv))
                    Next
                End If
            Next
        End Using
    End Sub

End Module
