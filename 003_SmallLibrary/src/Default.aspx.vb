Public Class DefaultPage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Constants"

    '********************************************************************
    'NAME: DefaultPage
    'PURPOSE: Page for logging in to small library or creating new account
    'DATE CREATED: February 2010
    'DATE CHANGED: May 2010
    '********************************************************************

    Private Const FORM_CONTROL_TEXT_NAME As String = "txtLogIn"

#End Region

#Region "Event Handlers"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitializeDisplay()

    End Sub

    Private Sub btnLogIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogIn.Click

        LogIn()

    End Sub

#End Region

#Region "Functions"

#Region "Display"
    Private Sub InitializeDisplay()
        'Hides comments or error messages
        'Checks to see if account exists for messaging

        'Set code
        Dim iReturnCode As Integer

        If Session("Code") Is Nothing Then
            iReturnCode = 0
            Session.Add("Code", 0)
        Else
            iReturnCode = Session("Code")

        End If

        'Set PatronId to 0
        Session.Add("PatronId", 0)

        'Set link to new account
        linkNewAccount.NavigateUrl = "Contact.aspx"

        'Set default login name
        txtLogIn.Text = ""

        'Set error messages to false
        lblSpelling.Visible = False
        lblTooLong.Visible = False
        lblTooShort.Visible = False


        If iReturnCode > 0 Then

            Select Case iReturnCode
                Case 3003 'Name too short
                    lblTooShort.Visible = True
                Case 3001 'Name too long
                    lblTooLong.Visible = True
                Case 3005 'Name does not exist
                    lblSpelling.Visible = True
            End Select

            txtLogIn.Text = Session("Name")

            'Clear session code
            Session.Add("Code", 0)
        Else
            'Otherwise loading webpage for the first time
            'Default values are set
        End If

    End Sub

#End Region

#Region "Login"
    Private Sub LogIn()
        '1) Gets the name that is passed in from the textbox
        '2) Validates name length
        '3) Sends the name to the LogicLayer method
        '3.1) If patron does exist, their PatronId is returned, stored in the Sessions array
        'and then redirected to the next page
        '3.2) If patron doesn't have an account, they are returned to the login page
        'with a message

        Dim sName As String

        'Gets the data from the textbox for the name
        sName = Request.Form(FORM_CONTROL_TEXT_NAME)
        Session.Add("Code", 0)
        Session.Add("Name", sName)

        'Validates sName
        ValidateLoginName(sName)

        'Gets the PATRON ID from sName (that is the NAME entered on the form), finds it in the 
        'database through the business layer
        GetPatronId(sName)

    End Sub

    'ValidateLoginName
    'PURPOSE: Validate that the length of the login name is correct
    'PARAMETERS: sName
    'RETURNS: Nothing
    Private Sub ValidateLoginName(ByVal sName As String)
        'Validate sName
        'Check for minimum and maximum length of name

        'Validate login name minimum
        If Not Constants.ValidateMinimumLengthName(sName) Then
            'Set return code and redirect
            Session.Add("Code", 3003)
            Response.Redirect("Default.aspx")
        End If

        'Validate login name maximum
        If Not Constants.ValidateMaximumLengthName(sName) Then
            'Set return code and redirect
            Session.Add("Code", 3001)
            Response.Redirect("Default.aspx")
        End If

    End Sub

    'GetPatronId
    'PURPOSE: Get the patron id for the small library from the login name
    'PARAMETERS: sName
    'RETURNS: Nothing
    Private Sub GetPatronId(ByVal sName As String)
        'Get the patron id for the small library from the login name
        'If message exists, return them to the login webpage with message
        'If patron id exists, add to session and go on to Collection webpage

        Dim iPatronId As Integer
        Dim iReturnCode As Integer

        'Start datalayer
        Dim objLogic As SmallLibraryLogic.BusinessLogic
        objLogic = New SmallLibraryLogic.BusinessLogic

        'Set patron id to default for logged out patron
        Session.Add("PatronId", 0)

        Try
            'Get the patron id
            iPatronId = objLogic.GetPatronId(sName, iReturnCode)

            Select Case iReturnCode
                Case 0
                    'If successful, then valid name and there is a Patron Id
                    Session.Add("PatronId", iPatronId)
                    Response.Redirect("Collection.aspx")
                Case 1005
                    'If patron doesn't exist
                    Session.Add("Code", 3005)
                    Response.Redirect("Default.aspx")
                Case 2001
                    'There was a problem with the XML returned from the database
                    Session.Add("Code", 2001)
                    Response.Redirect("Default.aspx")
                Case Else
                    Response.Redirect("Default.aspx")
            End Select

        Catch ex As Exception

        Finally
            'Free resources
            objLogic = Nothing
        End Try

    End Sub

#End Region


#End Region

End Class
