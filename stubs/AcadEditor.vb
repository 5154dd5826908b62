' STAND-IN for the CAD program's application and command-line API (Autodesk.AutoCAD.ApplicationServices,
' .EditorInput). The CAD program cannot be had here. The editor is a command line: prompts are
' written to standard output and each answer is one line of standard input: a point "x,y[,z]", an
' object by its handle, a selection as handles separated by spaces; an empty line is Enter
' (PromptStatus.None); "ESC" or the end of input is Cancel.

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Enum DocumentLockMode
        None = 0
        NotLocked = 1
        Write = 2
    End Enum

    Public Class DocumentLock
        Implements IDisposable
        Private pDoc As Document
        Friend Sub New(doc As Document)
            pDoc = doc
            doc.LockCount += 1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If pDoc IsNot Nothing Then pDoc.LockCount -= 1
            pDoc = Nothing
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Friend Property LockCount As Integer

        ''' <summary>A new, empty drawing; the path names it and its folder.</summary>
        Public Sub New(path As String)
            Name = path
            Database = New Database(path)
            Editor = New Editor(Me)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        ''' <summary>No command of the CAD program runs beside the plug-in's functions.</summary>
        Public ReadOnly Property CommandInProgress As String
            Get
                ' AutoCAD's Document.CommandInProgress gives the name of the command under way, or
                ' an empty string when none runs; this stub always gives the empty string, so code
                ' that waits for a command to end never waits here.
                Return ""
            End Get
        End Property

        Public ReadOnly Property LockMode As DocumentLockMode
            Get
                Return If(LockCount > 0, DocumentLockMode.Write, DocumentLockMode.NotLocked)
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function ShowModalDialog(form As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            ' AutoCAD's Application.ShowModalDialog shows the form with the CAD program's main
            ' window as its owner; this stub calls plain ShowDialog, so the form has no owner
            ' window.
            Return form.ShowDialog()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()
        Public Sub New(ids As IEnumerable(Of ObjectId))
            pIds = ids.ToArray
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return CType(pIds.Clone, ObjectId())
        End Function
    End Class

    Public Class PromptPointOptions
        Public Property Message As String
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointResult
        Public Property Status As PromptStatus
        Public Property Value As Point3d
    End Class

    Public Class PromptEntityResult
        Public Property Status As PromptStatus
        Public Property ObjectId As ObjectId
    End Class

    Public Class PromptSelectionResult
        Public Property Status As PromptStatus
        Public Property Value As SelectionSet
    End Class

    Public Class Editor
        Private pImplied As New List(Of ObjectId)

        Public ReadOnly Property Document As Document

        Friend Sub New(doc As Document)
            Document = doc
        End Sub

        Public ReadOnly Property CurrentUserCoordinateSystem As Matrix3d
            Get
                ' AutoCAD gives the matrix of the user coordinate system currently set in the
                ' drawing; this stub always gives the identity, so points entered on the command
                ' line are taken as world coordinates with no transform.
                Return Matrix3d.Identity
            End Get
        End Property

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ''' <summary>Nothing is drawn on a screen here.</summary>
        Public Sub UpdateScreen()
        End Sub

        ''' <summary>Writes the prompt and reads one answer; Nothing stands for ESC or the end of input.</summary>
        Private Function Ask(message As String) As String
            Console.Write(message.Trim(vbCr(0), vbLf(0)) & " ")
            Dim answer As String = Console.In.ReadLine()
            Console.WriteLine(If(answer, ""))
            If answer Is Nothing OrElse answer.Trim.ToUpperInvariant = "ESC" Then Return Nothing
            Return answer.Trim
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Dim answer As String = Ask(options.Message)
                If answer Is Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Cancel}
                If answer = "" AndAlso options.AllowNone Then Return New PromptPointResult With {.Status = PromptStatus.None}
                Dim parts As String() = answer.Split(","c)
                Dim values As New List(Of Double)
                For Each part In parts
                    Dim v As Double
                    If Double.TryParse(part.Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then values.Add(v)
                Next
                If values.Count = parts.Length AndAlso (values.Count = 2 OrElse values.Count = 3) Then
                    Return New PromptPointResult With {.Status = PromptStatus.OK, .Value = New Point3d(values(0), values(1), If(values.Count = 3, values(2), 0))}
                End If
                WriteMessage("Invalid point." & vbLf)
            Loop
        End Function

        Private Function FindObject(handleText As String) As ObjectId
            Dim h As Long
            If Long.TryParse(handleText, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, h) Then
                Dim id As ObjectId = Document.Database.GetObjectId(h)
                If id.IsValid AndAlso Not id.IsErased AndAlso TypeOf id.Obj Is Entity Then Return id
            End If
            Return New ObjectId
        End Function

        ''' <summary>One object by its handle; an unknown handle is refused and asked again.</summary>
        Public Function GetEntity(message As String) As PromptEntityResult
            Do
                Dim answer As String = Ask(message)
                If answer Is Nothing Then Return New PromptEntityResult With {.Status = PromptStatus.Cancel}
                If answer = "" Then Return New PromptEntityResult With {.Status = PromptStatus.None}
                Dim id As ObjectId = FindObject(answer)
                If id.IsValid Then Return New PromptEntityResult With {.Status = PromptStatus.OK, .ObjectId = id}
                WriteMessage("No object found." & vbLf)
            Loop
        End Function

        ''' <summary>Handles separated by spaces; unknown handles are left out.</summary>
        Public Function GetSelection(message As String) As PromptSelectionResult
            Dim answer As String = Ask(message)
            If answer Is Nothing Then Return New PromptSelectionResult With {.Status = PromptStatus.Cancel}
            Dim ids As New List(Of ObjectId)
            For Each part In answer.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim id As ObjectId = FindObject(part)
                If id.IsValid AndAlso Not ids.Contains(id) Then ids.Add(id)
            Next
            If ids.Count = 0 Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = New SelectionSet(ids)}
        End Function

        ''' <summary>The pickfirst selection, without the objects erased since it was made.</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Dim live = pImplied.Where(Function(i) i.IsValid AndAlso Not i.IsErased).ToList
            If live.Count = 0 Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = New SelectionSet(live)}
        End Function

        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            pImplied = New List(Of ObjectId)(selectedObjects)
        End Sub
    End Class

End Namespace
