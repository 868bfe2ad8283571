Imports SmallLibraryLogic
Imports System.Data
Imports System.IO

''' <summary>
''' The menu page: lists every title with its author and how many copies are on the shelf, and checks
''' a title out or reserves it for the patron held in session.
''' </summary>
Public Class CollectionPage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents gridCollection As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnPatron As System.Web.UI.WebControls.Button
    Protected WithEvents btnContact As System.Web.UI.WebControls.Button

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ' On a postback the grid comes back from the view state, with its title ids.
        If Not IsPostBack Then
            InitializeDisplay()
        End If
    End Sub

    '	PURPOSE: Initializes the controls on the form
    '	INPUT:   none
    '	RETURNS: nothing
    Private Sub InitializeDisplay()

        'Fill the grid with the collection
        gridCollection.DataSource = CreateDataSource()
        gridCollection.DataBind()

    End Sub

    '	PURPOSE: Get the collection from the database
    '	INPUT:   none
    '	RETURNS: datatable of the titles with their Id, Title, Author and Available copies, or
    '	         Nothing when the database gives no collection
    Private Function CreateDataSource() As DataTable
        Dim sXmlString As String = String.Empty
        Dim dsCollection As New DataSet
        Dim businessTier As New BusinessLogic
        Dim iReturnCode As Integer

        Try
            sXmlString = businessTier.GetCollection(iReturnCode)
        Catch exInfo As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
        End Try
        businessTier = Nothing

        If sXmlString = String.Empty OrElse iReturnCode <> SmallLibraryError.Success Then
            'Nothing came back from the database.  There is no collection.
            Return Nothing
        End If

        dsCollection.ReadXml(New StringReader(sXmlString))
        Return dsCollection.Tables("Book")

    End Function

    '	PURPOSE: Event handler for the Check out and Reserve buttons of a title
    '	INPUT:   source - standard info
    '            e - the row and the button's command
    '	RETURNS: nothing
    Private Sub gridCollection_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridCollection.ItemCommand

        Dim iTitleId As Integer = CType(gridCollection.DataKeys(e.Item.ItemIndex), Integer)
        Dim strTitle As String = Server.HtmlDecode(e.Item.Cells(0).Text)

        Select Case e.CommandName
            Case "CheckOut"
                CheckOut(iTitleId, strTitle)
            Case "Reserve"
                'Reserve.aspx reserves the title left in the session
                Session.Add("TitleId", iTitleId)
                Session.Add("Title", strTitle)
                Session.Add("Author", Server.HtmlDecode(e.Item.Cells(1).Text))
                Response.Redirect("Reserve.aspx")
        End Select

    End Sub

    '	PURPOSE: Checks a copy of the title out to the patron, and subscribes the patron to the
    '	         daily notice once the loan is overdue
    '	INPUT:   iTitleId - id of the title
    '            strTitle - the title, for the notice
    '	RETURNS: nothing
    Private Sub CheckOut(ByVal iTitleId As Integer, ByVal strTitle As String)

        Dim businessTier As New BusinessLogic
        Dim iPatronId As Integer = CType(Session("PatronId"), Integer)
        Dim iVolumeId As Integer
        Dim iLoanId As Integer
        Dim iReturnCode As Integer

        'Find a copy on the shelf, then check it out
        Try
            businessTier.GetBook(iPatronId, iTitleId, iVolumeId, iReturnCode)
            If iReturnCode = SmallLibraryError.Success Then
                businessTier.CheckOut(iPatronId, iVolumeId, iLoanId, iReturnCode)
            End If
        Catch ex As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
            iReturnCode = 2001
        Finally
            businessTier = Nothing
        End Try

        Select Case iReturnCode
            Case SmallLibraryError.Success
                'Subscribe to the notice for when the book is overdue.  A failed
                'subscription does not stop the loan
                Try
                    Dim notificationTier As New NotificationLogic.BusinessLogic
                    notificationTier.InsertOverdueNoticeSubscription(iPatronId, iLoanId, strTitle)
                Catch ex As Exception
                End Try
                Response.Redirect("Patron.aspx")
            Case Else
                'No copy on the shelf, or the patron already has one or too many books.
                'Back to the collection page to try again
                Response.Redirect("Collection.aspx")
        End Select

    End Sub

    '	PURPOSE: Changes screens to the patron's books
    Private Sub btnPatron_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPatron.Click

        Response.Redirect("Patron.aspx")

    End Sub

    '	PURPOSE: Changes screens to the patron's e-mail
    Private Sub btnContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContact.Click

        Response.Redirect("Contact.aspx")

    End Sub
End Class
