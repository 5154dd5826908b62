''' <summary>
''' One test's drawing in the example host, in a folder of its own, with the command line's input
''' given beforehand and its output captured.
''' </summary>
Public Class Session
    Implements IDisposable

    Private ReadOnly pOldOut As IO.TextWriter = Console.Out
    Private ReadOnly pOldIn As IO.TextReader = Console.In
    Private ReadOnly pOut As New IO.StringWriter
    ''' <summary>The runner reports from another thread, so what is written also goes on to its output.</summary>
    Private Class Tee
        Inherits IO.TextWriter
        Private ReadOnly pCopy As IO.TextWriter, pBuffer As IO.StringWriter
        Public Sub New(copy As IO.TextWriter, buffer As IO.StringWriter)
            pCopy = copy
            pBuffer = buffer
        End Sub
        Public Overrides ReadOnly Property Encoding As Text.Encoding
            Get
                Return Text.Encoding.UTF8
            End Get
        End Property
        Public Overrides Sub Write(value As Char)
            SyncLock pBuffer
                pBuffer.Write(value)
                pCopy.Write(value)
            End SyncLock
        End Sub
    End Class
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "talrivan-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Program.OpenDrawing(IO.Path.Combine(Folder, "Plant.dwg"))
        Console.SetOut(New Tee(pOldOut, pOut))
        Console.SetIn(New IO.StringReader(""))
    End Sub

    ''' <summary>The lines that the next prompts read.</summary>
    Public Sub Answers(ParamArray lines As String())
        Console.SetIn(New IO.StringReader(String.Join(vbLf, lines) & vbLf))
    End Sub

    ''' <summary>Runs a host command and gives what it printed.</summary>
    Public Function Run(command As String) As String
        Dim before As Integer = pOut.GetStringBuilder.Length
        Program.RunCommand(command)
        Return pOut.ToString.Substring(before)
    End Function

    ''' <summary>Runs a function whose file dialog gets that file (Nothing cancels it).</summary>
    Public Sub RunChoosing(command As String, file As String)
        Using answers As New DialogAnswers(DialogAnswers.File(file))
            Run(command)
        End Using
    End Sub

    ''' <summary>Runs LINE or INSERT and gives the new object's handle.</summary>
    Public Function Add(command As String) As String
        Return Run(command).Split({"Handle: "}, StringSplitOptions.None)(1).Trim
    End Function

    Public ReadOnly Property Output As String
        Get
            Return pOut.ToString
        End Get
    End Property

    Public Function Obj(handle As String) As DBObject
        Using tr As Transaction = Program.Doc.Database.TransactionManager.StartTransaction
            Return tr.GetObject(Program.Doc.Database.GetObjectId(Convert.ToInt64(handle, 16)), OpenMode.ForRead)
        End Using
    End Function

    ''' <summary>The module's data on that object as the framework reads it, or Nothing.</summary>
    Public Function Data(Of T As ObjectPropertiesBase)(handle As String) As T
        Using tr As Transaction = Program.Doc.Database.TransactionManager.StartTransaction
            Return ObjectPropertiesBase.getDataFromObject(Program.Doc.Database.GetObjectId(Convert.ToInt64(handle, 16)), tr, OPModules.getOPModuleItem(GetType(T)))
        End Using
    End Function

    Public Function Attribute(handle As String, tag As String) As String
        Using tr As Transaction = Program.Doc.Database.TransactionManager.StartTransaction
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(tr, CType(Obj(handle), BlockReference).AttributeCollection, tag)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(pOldOut)
        Console.SetIn(pOldIn)
    End Sub
End Class

''' <summary>
''' Answers the dialogs that a job opens, in turn, from a timer that ticks while the dialog runs: the
''' file dialog, the MTO header form and message boxes.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable

    Private ReadOnly pTimer As New Windows.Forms.Timer With {.Interval = 150}
    Private ReadOnly pAnswers As New Queue(Of Func(Of Windows.Forms.Form, Boolean))
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ParamArray answers As Func(Of Windows.Forms.Form, Boolean)())
        For Each a In answers
            pAnswers.Enqueue(a)
        Next
        AddHandler pTimer.Tick, AddressOf Tick
        pTimer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList
            If pAnswers.Count = 0 OrElse Not f.Visible Then Exit For
            ' A message box paints its text, so its string fields are read as well.
            Dim fields = f.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(x) x.FieldType Is GetType(String))
            Dim texts As String = String.Join("|", Controls(f).Select(Function(c) c.Text).Concat(fields.Select(Function(x) CStr(x.GetValue(f)))))
            If pAnswers.Peek()(f) Then
                Seen.Add(texts)
                pAnswers.Dequeue()
            End If
        Next
    End Sub

    Public ReadOnly Property Pending As Integer
        Get
            Return pAnswers.Count
        End Get
    End Property

    Private Shared Function Controls(c As Windows.Forms.Control) As IEnumerable(Of Windows.Forms.Control)
        Return c.Controls.Cast(Of Windows.Forms.Control).SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    Private Shared Function Click(f As Windows.Forms.Form, text As String) As Boolean
        Dim b = Controls(f).OfType(Of Windows.Forms.Button).FirstOrDefault(Function(x) x.Text.Replace("&", "") = text)
        If b Is Nothing Then Return False
        b.PerformClick()
        Return True
    End Function

    ''' <summary>Chooses that file in the file dialog; Nothing cancels it.</summary>
    Public Shared Function File(path As String) As Func(Of Windows.Forms.Form, Boolean)
        Return Function(f)
                   Dim names = Controls(f).Where(Function(c) c.GetType Is GetType(Windows.Forms.ComboBox)).ToList
                   If names.Count < 2 Then Return False
                   If path Is Nothing Then Return Click(f, "Cancel")
                   names(1).Text = path
                   Return Click(f, "Open")
               End Function
    End Function

    ''' <summary>Clicks the button of that text (a message box's Yes, No or OK; the MTO form's OK or Cancel).</summary>
    Public Shared Function Button(text As String) As Func(Of Windows.Forms.Form, Boolean)
        Return Function(f) Click(f, text)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        pTimer.Stop()
        pTimer.Dispose()
    End Sub
End Class
