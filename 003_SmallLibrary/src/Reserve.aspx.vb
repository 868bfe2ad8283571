Imports SmallLibraryLogic
Imports NotificationLogic

''' <summary>
''' Reserves the title held in session each time the page loads, then subscribes the patron to the
''' availability notice.
''' </summary>
Public Class ReservePage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblAuthor As System.Web.UI.WebControls.Label
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label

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

        Dim businessTier As SmallLibraryLogic.BusinessLogic
        Dim iPatronId As Integer
        Dim iTitleId As Integer
        Dim iReturnCode As Integer
        Dim strTitle As String
        Dim strAuthor As String

        'Get the information passed from the menu page
        iPatronId = CType(Session("PatronId"), Integer)
        iTitleId = CType(Session("TitleId"), Integer)
        strTitle = CType(Session("Title"), String)
        strAuthor = CType(Session("Author"), String)

        ' TitleId is cleared after every attempt. A refresh or the OK button's postback lands here
        ' and redirects before btnOK_Click runs.
        If iTitleId = 0 Then
            Session.Add("TitleId", 0)
            ' Redirect ends the response, so no reservation is attempted without a title.
            Response.Redirect("Collection.aspx")
        End If

        'Reserve the book
        businessTier = New SmallLibraryLogic.BusinessLogic()
        Try
            businessTier.ReserveBook(iPatronId, iTitleId, iReturnCode)
        Catch ex As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
            iReturnCode = 2001
        Finally
            businessTier = Nothing
        End Try

        ' The title is cleared whatever the outcome, so the same reservation is never sent twice
        ' from one selection.
        Session.Add("TitleId", 0)

        Select Case iReturnCode
            Case SmallLibraryError.Success
                lblTitle.Text = strTitle
                lblAuthor.Text = strAuthor

                'Subscribe to any notification that the book is available.
                'Do remove the subscription just incase they have one in place
                Try
                    ' The old subscription is deleted before inserting, so the patron ends with a
                    ' single subscription. Each helper catches its own errors, so a failed delete
                    ' does not stop the insert.
                    DeleteHoldSubscription(iPatronId, iTitleId)
                    InsertHoldSubscription(iPatronId, iTitleId)
                Catch ex As Exception
                    'Something went wrong with subscribing to the notice.  Continue
                    'as usual
                End Try
            ' These outcomes send the patron back to the collection page before the labels are
            ' filled.
            Case SmallLibraryError.HasCopy
                'Yikes.  The patron is trying to reserve book that they already
                'sort of have.  Send them to the more forgiving collection page
                'to try again
                Response.Redirect("Collection.aspx")
            Case SmallLibraryError.AlreadyHasHold
                'The user already has a hold on the book
                'Go back to the menu page
                Response.Redirect("Collection.aspx")
            Case SmallLibraryError.LimitExceeded
                'The user has reached the maximum limit of books and holds they can have.
                'Perhaps they want an extended family membership?
                Response.Redirect("Collection.aspx")
            ' Title and author labels are left unset.
            Case Else
                'Something went wrong with the database.
        End Select

    End Sub

    '	PURPOSE: Deletes any notices about when the last copy is checked in
    '	INPUT:   iPatronId - id of the patron
    '            iTitleId - id of the book
    '	RETURNS: nothing
    Private Sub DeleteHoldSubscription(ByVal iPatronId As Integer, ByVal iTitleId As Integer)

        Dim businessTier As NotificationLogic.BusinessLogic
        businessTier = New NotificationLogic.BusinessLogic()
        Try
            businessTier.DeleteHoldNoticeSubscription(iPatronId, iTitleId)
        Catch ex As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
        End Try
    End Sub

    '	PURPOSE: Subscribes the patron to get a notice when the last copy is checked in
    '	INPUT:   iPatronId - id of the patron
    '            iTitleId - id of the book
    '	RETURNS: nothing
    Private Sub InsertHoldSubscription(ByVal iPatronId As Integer, ByVal iTitleId As Integer)

        Dim businessTier As NotificationLogic.BusinessLogic
        businessTier = New NotificationLogic.BusinessLogic()
        Try
            businessTier.InsertHoldNoticeSubscription(iPatronId, iTitleId)
        Catch ex As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
        End Try
    End Sub

    '	PURPOSE: Changes screens to the collection screen
    '	INPUT:   sender - standard info
    '            e - standard info
    '	RETURNS: nothing
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Response.Redirect("Collection.aspx")
    End Sub
End Class
