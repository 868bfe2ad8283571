Imports SmallLibraryLogic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO

''' <summary>
''' Shows the books checked out to the patron held in session, with a check-in link and overdue
''' status for each, or a message when there are none.
''' </summary>
Public Class PatronPage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents btnCollection As System.Web.UI.WebControls.Button
    Protected WithEvents btnLogOut As System.Web.UI.WebControls.Button
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents gridPatron As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblNoRecords As System.Web.UI.WebControls.Label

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
        InitializeDisplay()
    End Sub

    '	PURPOSE: Initializes the controls on the form
    '	INPUT:   none
    '	RETURNS: nothing
    Private Sub InitializeDisplay()

        Dim iPatronId As Integer
        Dim iRecords As Integer
        Dim strName As String = CType(Session("Name"), String)
        ' An absent PatronId converts to 0 rather than failing.
        iPatronId = CType(Session("PatronId"), Integer)

        'Put the user information on the screen
        lblName.Text = strName

        'Fill the grid with the data
        gridPatron.DataSource = CreateDataSource(iPatronId, iRecords)
        ' iRecords is filled by CreateDataSource and decides whether the grid or the no-records
        ' label is shown.
        gridPatron.DataBind()

        'If the patron does not have any books checked out,
        'display a message on the screen.  Otherwise, display the grid
        If iRecords = 0 Then
            lblNoRecords.Visible = True
        Else
            gridPatron.Visible = True
        End If

    End Sub

    '	PURPOSE: Get patron's books from the database, and build a datatable
    '	INPUT:   iPatronId - id of the patron
    '	RETURNS: datatable containing titles and links for checking the titles back in
    Private Function CreateDataSource(ByVal iPatronId As Integer, ByRef iCount As Integer) As DataTable
        ' iCount is reset to 0 and then counts the book rows read. The returned table always has
        ' the four columns, even when it holds no rows.
        Dim dtTitles As New DataTable
        Dim dsTitles As PatronBooks
        Dim drTitle As PatronBooks.BookRow
        Dim drRow As DataRow

        iCount = 0

        'Build the schema
        dtTitles.Columns.Add(New DataColumn("Id", GetType(System.String)))
        dtTitles.Columns.Add(New DataColumn("Title", GetType(System.String)))
        dtTitles.Columns.Add(New DataColumn("CheckInHyperlink", GetType(System.String)))
        dtTitles.Columns.Add(New DataColumn("Status", GetType(System.String)))

        'Get the dataset
        dsTitles = GetPatronBooksDataSet(iPatronId)
        ' No dataset gives an empty table with iCount at 0, so the no-records message is shown.
        If dsTitles Is Nothing Then
            Return dtTitles
        End If

        'Put the information into the datatable
        For Each drTitle In dsTitles.Book.Rows
            ' A failure on one book drops only that book. The rest of the list is still built.
            Try
                drRow = dtTitles.NewRow()
                ' The count is raised before the fields are copied, so a book dropped by the Catch
                ' below is still counted.
                iCount = iCount + 1
                drRow.Item("Id") = drTitle.Id
                drRow.Item("Title") = drTitle.Title
                ' The check-in page receives the book's Id in the "vid" query parameter.
                drRow.Item("CheckInHyperlink") = BuildQueryString("Checkin.aspx", "vid", drTitle.Id)
                ' Any Overdue value other than "1" or "0" leaves Status empty, but the row is
                ' still added.
                Select Case drTitle.Overdue
                    Case "1"
                        drRow.Item("Status") = "Overdue"
                    Case "0"
                        drRow.Item("Status") = "Checked out"
                End Select
                dtTitles.Rows.Add(drRow)
            Catch ex As Exception
                'Bad book information received from the database.  Eat the book.
            End Try
        Next drTitle

        Return dtTitles

    End Function

    '	PURPOSE: Get patron's books from the database
    '	INPUT:   iPatronId - id of the patron
    '	RETURNS: PatronBooks dataset containing the patron's checked-out books
    Private Function GetPatronBooksDataSet(ByVal iPatronId As Integer) As PatronBooks
        Dim sXmlString As String
        Dim dsPatronBooks As New PatronBooks
        Dim businessTier As New BusinessLogic
        Dim xml As New XmlDocument
        Dim xmln As XmlAttribute
        Dim iReturnCode As Integer

        'Get the books that are checked out to a particular patron
        Try
            ' If this throws, sXmlString stays Nothing. Nothing compares equal to String.Empty, so
            ' the empty branch below handles it.
            sXmlString = businessTier.GetPatronBooks(iPatronId, iReturnCode)
        Catch exInfo As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
        End Try
        businessTier = Nothing

        If sXmlString = String.Empty Then
            'Nothing came back from the database.  There is no dataset.
        Else
            Select Case iReturnCode
                ' Only Success reaches the parsing below. Every other code returns Nothing.
                Case SmallLibraryError.Success
                'Everything is ok.  Fill the dataset.

                Case SmallLibraryError.LimitExceeded
                    'No dataset is returned
                    Exit Function
                Case Else
                    'Something went wrong with the stored procedure.
                    'No dataset is returned
                    Exit Function
            End Select

            'Insert the return string from the database into an xml document.
            'For some reason, untyped datasets are not easily 
            'read in using the XmlDocument object.  To solve this, the 
            'schema is inserted, and then the xml document is read into
            'the dataset
            xml.XmlResolver = Nothing
            xml.LoadXml(sXmlString)
            Dim stream As StringReader = New StringReader(sXmlString)
            xml.Load(stream)
            ' The root element is put in the PatronBooks schema namespace so that ReadXml maps its
            ' children onto the typed Book table. The string must begin with its root element,
            ' because FirstChild is used as the root.
            xmln = xml.CreateAttribute("xmlns")
            xml.FirstChild.Attributes.Append(xmln)
            xml.FirstChild.Attributes("xmlns").Value = "http://tempuri.org/GetPatronBooks.xsd"
            ' Parse errors here are not caught, so they reach the page load.
            dsPatronBooks.ReadXml(New StringReader(xml.InnerXml), XmlReadMode.ReadSchema)
            Return dsPatronBooks
        End If

    End Function

    '	PURPOSE: Event handler for when the collection button is
    '	         clicked.  Changes screens to the collection screen
    '	INPUT:   sender - standard info
    '            e - standard info
    '	RETURNS: nothing
    Private Sub btnCollection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCollection.Click

        Response.Redirect("Collection.aspx")

    End Sub

    '	PURPOSE: Event handler for when the log out button is clicked.
    '	         Changes screens to the default screen and clears out
    '            the session information
    '	INPUT:   sender - standard info
    '            e - standard info
    '	RETURNS: nothing
    Private Sub btnLogOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogOut.Click

        ' Logging out stores PatronId as 0 instead of removing it. Name and the other session
        ' values stay.
        Session.Add("PatronId", 0)
        Response.Redirect("Default.aspx")

    End Sub
End Class
