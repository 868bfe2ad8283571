Imports SmallLibraryLogic

''' <summary>
''' Checks in the volume that Patron.aspx's link names, tells the patron who holds its title, and goes
''' back to the patron's books.
''' </summary>
Public Class CheckinPage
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckIn()
    End Sub

    '	PURPOSE: Checks in the volume in the "vid" query parameter and posts the check-in event
    '	         for the patron who holds its title
    '	INPUT:   none
    '	RETURNS: nothing
    Private Sub CheckIn()

        Dim businessTier As New BusinessLogic
        Dim iVolumeId As Integer = CInt(Val(Request.QueryString("vid")))
        Dim iHoldId As Integer
        Dim iPatronId As Integer
        Dim iTitleId As Integer
        Dim strTitle As String = String.Empty
        Dim iReturnCode As Integer

        Try
            businessTier.CheckIn(iVolumeId, iHoldId, iPatronId, iTitleId, strTitle, iReturnCode)
        Catch ex As Exception
            'Something went wrong with creating or opening the connection
            'to the database.
        Finally
            businessTier = Nothing
        End Try

        'When another patron holds the title, post the event for that patron's hold notice
        If iReturnCode = SmallLibraryError.Success AndAlso iHoldId <> 0 Then
            Try
                Dim notificationTier As New NotificationLogic.BusinessLogic
                notificationTier.SubmitCheckInEvent(iVolumeId, iPatronId, iHoldId, iTitleId, strTitle)
            Catch ex As Exception
            End Try
        End If

        Response.Redirect("Patron.aspx")

    End Sub
End Class
