' Lets the user edit the header details for an MTO-to-XLSX export in a property grid, and
' remembers them between runs. A single MtoDetails object is filled from saved application
' settings plus today's date, shown in PG_Main, and edited there in place. Clicking OK copies four
' of its values back into My.Settings and saves them. The revision date is never saved. Callers
' read the edited values through CurrentDetails.
Imports System.ComponentModel
Public Class F_MTO_to_XLSX
    ''' <summary>
    ''' Created along with the form. The grid edits this same instance, and CurrentDetails returns
    ''' it, so no copying between them is needed.
    ''' </summary>
    Private pCurrentDetails As New MtoDetails

    Private Sub F_MTO_to_XLSX_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The grid lists the public properties of MtoDetails and groups them by their Category
        ' attributes.
        PG_Main.SelectedObject = pCurrentDetails
    End Sub
    Private Sub CMD_OK_Click(sender As Object, e As EventArgs) Handles CMD_OK.Click
        ' RevisionDate is deliberately left out here. A new form therefore always starts with
        ' today's date rather than the last one used.
        My.Settings.MTOtoXLSX_Header_ProjectName = pCurrentDetails.ProjectName
        My.Settings.MTOtoXLSX_Header_RevNumber = pCurrentDetails.RevisionNumber
        My.Settings.MTOtoXLSX_Header_RevRevisor = pCurrentDetails.RevisionRevisor
        My.Settings.MTOtoXLSX_Header_RevDescription = pCurrentDetails.RevisionDescription
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Gives out the live instance, so callers see the grid edits whether or not OK was clicked.
    ''' </summary>
    Friend ReadOnly Property CurrentDetails As MtoDetails
        Get
            Return pCurrentDetails
        End Get
    End Property


    Friend Class MtoDetails
        Private pProjectName As String
        Private pRevNumber As String
        Private pRevDate As Date
        Private pRevRevisor As String
        Private pRevDescription As String

        Public Sub New()
            MyBase.New()
            Me.pProjectName = My.Settings.MTOtoXLSX_Header_ProjectName
            Me.pRevNumber = My.Settings.MTOtoXLSX_Header_RevNumber
            ' Unlike the other fields, the date is not read from settings.
            Me.pRevDate = Date.Today
            Me.pRevRevisor = My.Settings.MTOtoXLSX_Header_RevRevisor
            Me.pRevDescription = My.Settings.MTOtoXLSX_Header_RevDescription
        End Sub

        ''' <summary>
        ''' These attributes only drive the grid: Description fills its help pane and
        ''' CategoryAttribute sets the group heading.
        ''' </summary>
        <Browsable(True)>
        <Description("Project Name to be used in XLSX-Header")>
        <CategoryAttribute("Project")>
        Public Property ProjectName() As String
            Get
                Return Me.pProjectName
            End Get
            Set(ByVal value As String)
                Me.pProjectName = value
            End Set
        End Property

        <Browsable(True)>
        <Description("Rev-Number")>
        <CategoryAttribute("Revision")>
        Public Property RevisionNumber() As String
            Get
                Return Me.pRevNumber
            End Get
            Set(ByVal value As String)
                Me.pRevNumber = value
            End Set
        End Property
        <Browsable(True)>
        <Description("Rev-Date")>
        <CategoryAttribute("Revision")>
        Public Property RevisionDate() As Date
            Get
                Return Me.pRevDate
            End Get
            Set(ByVal value As Date)
                Me.pRevDate = value
            End Set
        End Property
        <Browsable(True)>
        <Description("Revisor")>
        <CategoryAttribute("Revision")>
        Public Property RevisionRevisor() As String
            Get
                Return Me.pRevRevisor
            End Get
            Set(ByVal value As String)
                Me.pRevRevisor = value
            End Set
        End Property
        <Browsable(True)>
        <Description("Description")>
        <CategoryAttribute("Revision")>
        Public Property RevisionDescription() As String
            Get
                Return Me.pRevDescription
            End Get
            Set(ByVal value As String)
                Me.pRevDescription = value
            End Set
        End Property


    End Class

End Class
