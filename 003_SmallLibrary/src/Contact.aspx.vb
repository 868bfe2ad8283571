Public Class ContactPage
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
    'NAME: ContactPage
    'PURPOSE: Page for adding new patron account or updating email
    'DATE CREATED: February 2010
    'DATE CHANGED: May 2010
    '********************************************************************

    Private Const FORM_CONTROL_TEXT_NAME As String = "txtPatronName"
    Private Const FORM_CONTROL_TEXT_EMAIL As String = "txtEmail"

#End Region

#Region "Event Handlers"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitializeDisplay()

    End Sub

    'Cancel changes and go back to Collection webpage if patron logged in
    'Otherwise go back to login webpage
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        If lblPatronName.Visible Then
            Response.Redirect("Collection.aspx")
        Else
            Response.Redirect("Default.aspx")
        End If

    End Sub

    'Calls SaveChanges()
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        SaveChanges()

    End Sub

#End Region

#Region "Functions"

#Region "Display"

    Private Sub InitializeDisplay()
        'Hides comments or error messages
        'Shows the txtBox or label for the name
        'Calls GetPatronEmail to populate text box for sending

        'Set local variables based on session state
        Dim iReturnCode As Integer = Session("Code")
        Dim iPatronId As Integer = Session("PatronId")

        'Set display elements to false
        lblDuplicate.Visible = False
        lblInvalidEmail.Visible = False
        lblLongEmail.Visible = False
        lblLongName.Visible = False
        lblShortEmail.Visible = False
        lblShortName.Visible = False
        lblPatronName.Visible = False
        lblPatronName.Text = ""
        txtPatronName.Visible = False
        txtPatronName.Text = ""

        'Default email text
        txtEmail.Text = "someone@example.com"

        Dim sEmail As String

        'If a code has been passed
        If (iReturnCode > 0) Then
            'Display error message
            Select Case iReturnCode
                Case 3004 'Email too short
                    lblShortEmail.Visible = True
                Case 3003 'Name too short
                    lblShortName.Visible = True
                Case 3002 'Email too long
                    lblLongEmail.Visible = True
                Case 3001 'Name too long
                    lblLongName.Visible = True
                Case 3006 'Invalid email
                    lblInvalidEmail.Visible = True
                Case 3007 'Account email exists
                    lblDuplicate.Visible = True
            End Select

            'If there is an email available in session, display in textbox.
            txtEmail.Text = Session("Email")

            'If a new account is being created, display name in textbox.
            If (iPatronId = 0) Then
                txtPatronName.Text = Session("Name")
                txtPatronName.Visible = True
            Else
                'If patron is logged in, display in label
                lblPatronName.Text = Session("Name")
                lblPatronName.Visible = True
            End If

            'Clear session code
            Session.Add("Code", 0)
        Else
            'If no error code was sent in, initialize web page
            If iPatronId = 0 Then
                'If there isn't a currently logged in patron, 
                'show text box for entering name
                txtPatronName.Visible = True
                lblPatronName.Visible = False
            Else
                'If patron is logged in show label with name
                'and get their email to autopopulate the box
                lblPatronName.Visible = True
                lblPatronName.Text = Session("Name")
                sEmail = GetPatronEmail(iPatronId)
                txtEmail.Text = sEmail
                Session.Add("Email", sEmail)
            End If
        End If

    End Sub

#End Region

#Region "Get"

    'GetPatronEmail
    'PURPOSE: Gets email of logged in patron for autopopulation
    'PARAMETERS: iPatronId
    'RETURNS: sEmail
    Private Function GetPatronEmail(ByVal iPatronId As Integer) As String

        'Declare variables
        Dim sEmail As String
        Dim objPatrons As Patrons
        Dim objPatronRow As Patrons.PatronRow

        'Get patron dataset
        objPatrons = GetPatronDataSet(iPatronId)
        'No dataset when the patron is not found or the lookup fails: leave the email empty
        If objPatrons Is Nothing Then
            Return String.Empty
        End If

        'Load values into patron row 
        objPatronRow = CType((objPatrons.Patron.Rows(0)), Patrons.PatronRow)

        'Populate patron information
        sEmail = objPatronRow.Email

        'Free memory
        objPatronRow = Nothing
        objPatrons = Nothing

        Return sEmail

    End Function

    'GetPatronDataSet
    'PURPOSE: Get patron data for login name
    'PARAMETERS: iPatronId
    'RETURNS: objPatrons
    Private Function GetPatronDataSet(ByVal iPatronId As Integer) As Patrons

        'Declare variables and objects
        Dim objPatrons As New Patrons
        Dim objLogic As New SmallLibraryLogic.BusinessLogic
        Dim objDocument As New System.Xml.XmlDocument
        Dim objRootElement As System.Xml.XmlAttribute
        Dim objStringReader As System.IO.StringReader
        Dim sSqlDataAsXml As String
        Dim iReturnCode As Integer

        Try
            'Get the patron by patron id 
            'iReturnCode is the return value of the business layer stored procedure
            sSqlDataAsXml = objLogic.GetPatron(iPatronId, iReturnCode)

        Catch ex As Exception

        End Try
        objLogic = Nothing

        'If no XML was returned, there is an issue with the SQL
        'Otherwise switch on iReturnCode
        If (sSqlDataAsXml = String.Empty) Then
            'There was a problem with the XML returned from the database
        Else
            Select Case iReturnCode
                Case 0
                    'Do not resolve external entities
                    objDocument.XmlResolver = Nothing

                    'Load the XML into the document
                    objDocument.LoadXml(sSqlDataAsXml)

                    'Load the stream into the object
                    objStringReader = New System.IO.StringReader(sSqlDataAsXml)

                    'Load the text (XML) from the StringReader 
                    'Note: MSDN refers to this as the TextReader
                    objDocument.Load(objStringReader)

                    'Force a namespace alias
                    objRootElement = objDocument.CreateAttribute("xmlns")
                    objDocument.FirstChild.Attributes.Append(objRootElement)

                    'Set the namespace to the GetPatron xsd
                    objDocument.FirstChild.Attributes("xmlns").Value = _
                        "http://tempuri.org/GetPatron.xsd"

                    'Load the typed data set and read the XML
                    objPatrons.ReadXml(New System.IO.StringReader(objDocument.InnerXml), _
                                     System.Data.XmlReadMode.ReadSchema)

                    'Return the data set
                    Return objPatrons
            End Select
        End If

    End Function

#End Region

#Region "Save"

    'SaveChanges
    Private Sub SaveChanges()
        'Send email and name to either create or edit account

        'Declare variables
        Dim sName As String
        Dim sEmail As String
        Dim iPatronId As Integer

        'Get email and name from the form, ID from session
        sName = Request.Form(FORM_CONTROL_TEXT_NAME)
        sEmail = Request.Form(FORM_CONTROL_TEXT_EMAIL)
        iPatronId = Session("PatronId")

        'If patron is not logged in
        'Validate name and create new account
        If iPatronId = 0 Then
            'Keep the name for the form, as an invalid email redirects at once
            Session.Add("Name", sName)
            ValidateEmail(sEmail)
            ValidateNameLength(sName)
            SaveNewAccount(sName, sEmail)
        Else
            'If patron is logged in, update email
            ValidateEmail(sEmail)
            SaveEmail(iPatronId, sEmail)
        End If

    End Sub

    'SaveEmail
    Private Sub SaveEmail(ByVal iPatronId As Integer, ByVal sEmail As String)
        'Update email if account exists
        'If messages exist, update emails and send to Collection webpage
        'If messages do not exist, go on to update emails
        Dim objLogic As SmallLibraryLogic.BusinessLogic
        objLogic = New SmallLibraryLogic.BusinessLogic

        Dim iSavedEmailCode As Integer

        Try
            'Update email in web database
            objLogic.UpdateEmail(iPatronId, sEmail, iSavedEmailCode)
        Catch ex As Exception
            iSavedEmailCode = 2001

        Finally
            objLogic = Nothing
        End Try

        'Check the return code
        Select Case iSavedEmailCode

            Case 0

                'Update subscriber email in mobile and redirect to Collection webpage
                'If update fails, this does not prevent the change in email.
                Try
                    UpdateSubscriberEmail(iPatronId, sEmail)
                Catch ex As Exception
                End Try

                Response.Redirect("Collection.aspx")

            Case 1002
                'Account email already exists so redirect to Collection webpage
                Response.Redirect("Collection.aspx")

            Case 2001
                Response.Redirect("Collection.aspx")

            Case Else
                'Other problem - return to Collection webpage
                Response.Redirect("Collection.aspx")
        End Select

    End Sub

    'SaveNewAccount
    Private Sub SaveNewAccount(ByVal sName As String, ByVal sEmail As String)
        'Create new account in web database
        'If message exists, return to webpage with error message
        'If not, create account, log in, and go to Collection webpage
        Dim objLogic As SmallLibraryLogic.BusinessLogic
        objLogic = New SmallLibraryLogic.BusinessLogic

        Dim iSavedEmailCode As Integer
        Dim iSavedPatronId As Integer

        Try
            'Insert patron in web database
            objLogic.InsertPatron(sName, sEmail, iSavedPatronId, iSavedEmailCode)
        Catch ex As Exception
            iSavedEmailCode = 2001

        Finally
            objLogic = Nothing
        End Try

        'Check the return code
        Select Case iSavedEmailCode

            Case 0

                'Session object is automatically locked and unlocked
                Session.Add("PatronId", iSavedPatronId)

                'Insert subscriber and subscriber email in mobile and redirect to Collection webpage
                'If update fails, this does not prevent the change in email.
                Try
                    InsertSubscriber(iSavedPatronId, sEmail)
                Catch ex As Exception
                End Try

                Response.Redirect("Collection.aspx")

            Case 1001
                'Account email already exists
                Session.Add("Code", 3007)
                Response.Redirect("Contact.aspx")

            Case 2001
                Response.Redirect("Contact.aspx")

            Case Else
                'Other problem - return to Contact webpage
                Response.Redirect("Contact.aspx")
        End Select

    End Sub

    'UpdateSubscriberEmail
    'PURPOSE: Update email in mobile if patron already exists
    'PARAMETERS: iPatronId
    'RETURNS: Nothing
    Private Sub UpdateSubscriberEmail(ByVal iPatronId As Integer, ByVal sEmail As String)

        Dim objLogic As NotificationLogic.BusinessLogic
        objLogic = New NotificationLogic.BusinessLogic

        Try
            objLogic.UpdateSubscriberEmail(iPatronId, sEmail)
        Catch ex As Exception

        Finally
            objLogic = Nothing
        End Try


    End Sub

    'InsertSubscriber
    'PURPOSE: Insert new subscriber if it doesn't exist and then add email
    'PARAMETERS: iPatronId, sEmail
    'RETURNS: Nothing
    Private Sub InsertSubscriber(ByVal iPatronId As Integer, ByVal sEmail As String)

        Dim objLogic As NotificationLogic.BusinessLogic
        objLogic = New NotificationLogic.BusinessLogic

        Try
            objLogic.InsertSubcriber(iPatronId)
            objLogic.InsertSubscriberEmail(iPatronId, sEmail)
        Catch ex As Exception

        Finally
            objLogic = Nothing
        End Try


    End Sub

#End Region

#Region "Validate"

    'ValidateEmail()
    'PURPOSE: Validate that the email is the correct length and 
    'formatting for an email
    'PARAMETERS: sEmail
    'RETURNS: Nothing
    Private Sub ValidateEmail(ByVal sEmail As String)
        'Put email in session
        'Validate email
        'If minimum or maximum number of characters not met
        'Put return code in session
        'Redirect to webpage
        'If email doesn't have @ and period, return code in session
        'Redirect to webpage

        'Store values in session
        Session.Add("Email", sEmail)

        'Validate email length
        If Not Constants.ValidateMaximumLengthEmail(sEmail) Then
            'Set return code and redirect
            Session.Add("Code", 3002)
            Response.Redirect("Contact.aspx")

            'If either the minimum isn't met
            'or an email isn't properly formatted, set return code and
            'and redirect to webpage
        ElseIf Not Constants.ValidateMinimumLengthEmail(sEmail) Then
            'Set return code and redirect
            Session.Add("Code", 3004)
            Response.Redirect("Contact.aspx")
        ElseIf Not Constants.ValidateEmailFormatting(sEmail) Then
            'Set return code and 
            'redirect to webpage for improper email formatting
            Session.Add("Code", 3006)
            Response.Redirect("Contact.aspx")
        End If

    End Sub

    'ValidateNameLength
    'PURPOSE: Validate that the name is the correct length
    'PARAMETERS: sName
    'RETURNS: Nothing
    Private Sub ValidateNameLength(ByVal sName As String)
        'Put name in session
        'Validate name length
        'If minimum or maximum number of characters not met
        'Put return code in session
        'Redirect to webpage

        'Store values in session
        Session.Add("Name", sName)

        'Validate name
        If Not Constants.ValidateMaximumLengthName(sName) Then
            'Set return code and redirect
            Session.Add("Code", 3001)
            Response.Redirect("Contact.aspx")

            'If either the minimum or maximum isn't met set return code 
            'and redirect to webpage
        ElseIf Not Constants.ValidateMinimumLengthName(sName) Then
            Session.Add("Code", 3003)
            Response.Redirect("Contact.aspx")
        End If

    End Sub

#End Region

#End Region

End Class
