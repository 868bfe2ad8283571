Imports System.Data
Imports System.Text.RegularExpressions
Imports SmallLibraryLogic

''' <summary>
''' Through the running site over HTTP, as a patron's browser uses it.
''' </summary>
Public Class SiteTests

    ''' <summary>
    ''' Reads the database directly to learn the ids the site assigned, so each test can look up
    ''' that patron's rows.
    ''' </summary>
    Private ReadOnly logic As New BusinessLogic
    ''' <summary>
    ''' Out-parameter for the logic's result codes, where 0 means success.
    ''' </summary>
    Private code As Integer

    ''' <summary>
    ''' Opens an account through Contact.aspx; the browser is then logged in.
    ''' </summary>
    Friend Shared Function NewAccount(ByVal name As String, Optional ByVal email As String = "patron@example.com") As Browser
        ' A new Browser has no cookie yet. After the save, the session cookie it keeps is what
        ' leaves the caller logged in.
        Dim browser As New Browser
        browser.Open("Contact.aspx")
        ' A save that succeeds redirects to Collection.aspx. A refused one stays on Contact.aspx,
        ' and this assertion would then fail.
        Assert.Equal("Collection.aspx", browser.Submit("btnSave", "txtPatronName", name, "txtEmail", email))
        Return browser
    End Function

    <Fact>
    Public Sub LogInTakesAKnownName()
        ' The GUID makes the name unique, so it never matches a patron left in the shared database
        ' by an earlier run.
        Dim name As String = SmallLibraryLogicTests.NewName()
        NewAccount(name)
        ' A second browser without the account's cookie, so this log-in succeeds by the name
        ' alone.
        Dim browser As New Browser
        browser.Open("Default.aspx")
        Assert.Equal("Collection.aspx", browser.Submit("btnLogIn", "txtLogIn", name))
    End Sub

    <Fact>
    Public Sub LogInRefusesWithItsMessage()
        Dim browser As New Browser
        browser.Open("Default.aspx")
        ' Each refusal redirects back to Default.aspx with its own label. An empty name is too
        ' short, 101 characters is one over the maximum, and an unknown name gets the spelling
        ' message.
        Assert.Equal("Default.aspx", browser.Submit("btnLogIn", "txtLogIn", ""))
        Assert.True(browser.Shows("lblTooShort"))
        Assert.Equal("Default.aspx", browser.Submit("btnLogIn", "txtLogIn", New String("n"c, 101)))
        Assert.True(browser.Shows("lblTooLong"))
        Assert.Equal("Default.aspx", browser.Submit("btnLogIn", "txtLogIn", "Nobody by this name"))
        Assert.True(browser.Shows("lblSpelling"))
    End Sub

    <Fact>
    Public Sub NewAccountRegistersTheSubscriberAndItsEmail()
        Dim name As String = SmallLibraryLogicTests.NewName()
        NewAccount(name, "new@example.com")
        ' The lookup by name recovers the id the site gave the account, and a code of 0 means the
        ' name was found.
        Dim patronId As Integer = logic.GetPatronId(name, code)
        Assert.Equal(0, code)
        Assert.Single(NotificationLogicTests.Stored("Subscriber", patronId))
        Assert.Equal("new@example.com", NotificationLogicTests.Stored("SubscriberDevice", patronId).Single()("DeviceAddress"))
    End Sub

    <Fact>
    Public Sub NewAccountRefusesATakenNameAndAMalformedEmail()
        Dim name As String = SmallLibraryLogicTests.NewName()
        NewAccount(name)
        Dim browser As New Browser
        browser.Open("Contact.aspx")
        ' Reusing a taken name keeps the patron on Contact.aspx and shows the duplicate label.
        Assert.Equal("Contact.aspx", browser.Submit("btnSave", "txtPatronName", name, "txtEmail", "other@example.com"))
        Assert.True(browser.Shows("lblDuplicate"))

        ' "someone.example@com" has a period, but none after the @, so it fails the format check.
        ' The box keeps what was typed.
        Assert.Equal("Contact.aspx", browser.Submit("btnSave", "txtPatronName", "Someone new", "txtEmail", "someone.example@com"))
        Assert.True(browser.Shows("lblInvalidEmail"))
        Assert.Equal("someone.example@com", browser.Value("txtEmail"))
    End Sub

    <Fact>
    Public Sub ChangeEmailStartsWithTheStoredOne()
        Dim name As String = SmallLibraryLogicTests.NewName()
        Dim browser As Browser = NewAccount(name, "first@example.com")
        Dim patronId As Integer = logic.GetPatronId(name, code)
        browser.Open("Contact.aspx")
        Assert.Equal("first@example.com", browser.Value("txtEmail"))
        ' Cancel returns to the collection without saving anything.
        Assert.Equal("Collection.aspx", browser.Submit("btnCancel"))

        browser.Open("Contact.aspx")
        ' Only the email is posted. The change must reach both the patron record and the
        ' subscriber's email device.
        Assert.Equal("Collection.aspx", browser.Submit("btnSave", "txtEmail", "second@example.com"))
        Assert.Contains("<Email>second@example.com</Email>", logic.GetPatron(patronId, code))
        Assert.Equal("second@example.com", NotificationLogicTests.Stored("SubscriberDevice", patronId).Single()("DeviceAddress"))

        ' A patron no longer on file gets the page with an empty box.
        SmallLibraryLogicTests.Execute("DELETE FROM patron WHERE id = @id", patronId)
        ' The session still names the deleted patron, and the page must still render, with an
        ' empty email box.
        browser.Open("Contact.aspx")
        Assert.Equal("", browser.Value("txtEmail"))
    End Sub

    <Fact>
    Public Sub MyBooksWithoutLoansSaysSoAndLogOutEndsTheSession()
        Dim browser As Browser = NewAccount(SmallLibraryLogicTests.NewName())
        browser.Open("Patron.aspx")
        ' With no loans the page shows the no-records label and renders no grid, so Shows finds no
        ' grid id.
        Assert.True(browser.Shows("lblNoRecords"))
        Assert.False(browser.Shows("gridPatron"))

        ' Logging out lands on Default.aspx and drops the session. Contact.aspx then offers the
        ' name box again instead of showing the patron's name.
        Assert.Equal("Default.aspx", browser.Submit("btnLogOut"))
        browser.Open("Contact.aspx")
        Assert.True(browser.Shows("txtPatronName"))
        Assert.False(browser.Shows("lblPatronName"))
    End Sub

    ''' <summary>
    ''' Presses the button of the title's row on Collection.aspx; returns the page it ends on.
    ''' </summary>
    Private Shared Function Press(ByVal browser As Browser, ByVal title As String, ByVal button As String) As String
        ' Each press starts from a freshly opened collection, because Submit posts back to
        ' whichever page is open.
        browser.Open("Collection.aspx")
        ' Cuts out the table row whose cell holds the title, from that cell to the end of the row,
        ' so the button is looked for only in that row.
        Dim row As String = Regex.Match(browser.Html, "<td>" & title & "</td>.*?</tr>", RegexOptions.Singleline).Value
        ' Finds the submit button in the row whose value is the label and presses it by its name.
        Return browser.Submit(Regex.Match(row, "name=""([^""]+)"" value=""" & button & """").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Follows the title's check-in link on Patron.aspx.
    ''' </summary>
    Private Shared Sub CheckIn(ByVal browser As Browser, ByVal title As String)
        browser.Open("Patron.aspx")
        ' The first link after the title's cell is its Checkin.aspx link. Opening it checks the
        ' copy in and follows the redirect.
        browser.Open(Regex.Match(browser.Html, "<td>" & title & "</td>.*?href=""([^""]+)""", RegexOptions.Singleline).Groups(1).Value)
    End Sub

    <Fact>
    Public Sub BrowseListsTheTitlesWithTheCopiesOnTheShelf()
        Dim browser As Browser = NewAccount(SmallLibraryLogicTests.NewName())
        ' The last cell is the count of copies on the shelf. It holds only if every other test
        ' returns the books it borrows.
        Assert.Contains("<td>Emma</td><td>Jane Austen</td><td>2</td>", browser.Open("Collection.aspx"))
        Assert.Contains("<td>Dracula</td><td>Bram Stoker</td><td>1</td>", browser.Html)
    End Sub

    <Fact>
    Public Sub CheckedOutBookIsListedUntilCheckedIn()
        Dim name As String = SmallLibraryLogicTests.NewName()
        Dim browser As Browser = NewAccount(name)
        Dim patronId As Integer = logic.GetPatronId(name, code)
        ' A successful check-out lands on Patron.aspx, where the row links to Checkin.aspx by the
        ' copy's id.
        Assert.Equal("Patron.aspx", Press(browser, "Middlemarch", "Check out"))
        Assert.Contains("<td>Middlemarch</td><td>Checked out</td><td><a href=""Checkin.aspx?vid=", browser.Html)
        Assert.Contains("<td>Middlemarch</td><td>George Eliot</td><td>1</td>", browser.Open("Collection.aspx"))
        ' The check-out also subscribes the patron to an overdue notice that carries the title and
        ' a loan id.
        Dim subscription As DataRow = NotificationLogicTests.Stored("OverdueSubscription", patronId).Single()
        Assert.Equal("Middlemarch", subscription("Title"))
        Assert.NotEqual("", subscription("LoanId"))
        ' A second check-out of a title the patron already has is sent back to the collection.
        Assert.Equal("Collection.aspx", Press(browser, "Middlemarch", "Check out"))

        ' The vid in the check-in link is the copy id, and MakeOverdue backdates that copy's open
        ' loan.
        SmallLibraryLogicTests.MakeOverdue(CInt(Regex.Match(browser.Open("Patron.aspx"), "vid=(\d+)").Groups(1).Value))
        Assert.Contains("<td>Middlemarch</td><td>Overdue</td>", browser.Open("Patron.aspx"))
        CheckIn(browser, "Middlemarch")
        Assert.True(browser.Shows("lblNoRecords"))
        ' A check-in with no hold on the title posts no hold event under subscriber 0.
        Assert.Empty(NotificationLogicTests.Stored("HoldEvent", 0))
    End Sub

    <Fact>
    Public Sub TitleWithNoCopyOnTheShelfIsNotCheckedOut()
        Dim borrower As Browser = NewAccount(SmallLibraryLogicTests.NewName())
        ' The borrower takes the shelf's only copy, so a second patron is sent back to the
        ' collection. The final check-in puts the copy back for later tests.
        Press(borrower, "Walden", "Check out")
        Assert.Equal("Collection.aspx", Press(NewAccount(SmallLibraryLogicTests.NewName()), "Walden", "Check out"))
        CheckIn(borrower, "Walden")
    End Sub

    <Fact>
    Public Sub ReserveSubscribesToTheNoticeThatCheckInPosts()
        Dim borrower As Browser = NewAccount(SmallLibraryLogicTests.NewName())
        Dim name As String = SmallLibraryLogicTests.NewName()
        Dim holder As Browser = NewAccount(name)
        Dim holderId As Integer = logic.GetPatronId(name, code)
        Press(borrower, "Great Expectations", "Check out")
        ' Reserving a title with no copy on the shelf shows Reserve.aspx with the title and
        ' author, and subscribes the holder to title 4.
        Assert.Equal("Reserve.aspx", Press(holder, "Great Expectations", "Reserve"))
        Assert.Contains("<span id=""lblTitle"">Great Expectations</span> by <span id=""lblAuthor"">Charles Dickens</span>", holder.Html)
        Assert.Equal("4", NotificationLogicTests.Stored("HoldSubscription", holderId).Single()("TitleId"))
        ' Neither a second reservation by the holder nor one by the patron holding the copy is
        ' accepted, and both return to the collection.
        Assert.Equal("Collection.aspx", Press(holder, "Great Expectations", "Reserve"))
        Assert.Equal("Collection.aspx", Press(borrower, "Great Expectations", "Reserve"))

        CheckIn(borrower, "Great Expectations")
        ' Returning the copy posts one hold event to the holder, naming the title.
        Dim posted As DataRow = NotificationLogicTests.Stored("HoldEvent", holderId).Single()
        Assert.Equal({"4", "Great Expectations"}, {posted("TitleId"), posted("Title")})

        ' Checking the title out ends the hold, so its check-in posts nothing, and a new reservation
        ' replaces the old subscription.
        Press(holder, "Great Expectations", "Check out")
        CheckIn(holder, "Great Expectations")
        ' Still one event: the holder's own check-out ended the hold, so the check-in added
        ' nothing.
        Assert.Single(NotificationLogicTests.Stored("HoldEvent", holderId))
        Assert.Equal("Reserve.aspx", Press(holder, "Great Expectations", "Reserve"))
        Assert.Single(NotificationLogicTests.Stored("HoldSubscription", holderId))
        ' Ends the new hold and puts the copy back, so the title is on the shelf again for other
        ' tests.
        Press(holder, "Great Expectations", "Check out")
        CheckIn(holder, "Great Expectations")
    End Sub

End Class
