Imports SmallLibraryLogic

''' <summary>
''' Through the running site over HTTP, as a patron's browser uses it.
''' </summary>
Public Class SiteTests

    Private ReadOnly logic As New BusinessLogic
    Private code As Integer

    ''' <summary>
    ''' Opens an account through Contact.aspx; the browser is then logged in.
    ''' </summary>
    Friend Shared Function NewAccount(ByVal name As String, Optional ByVal email As String = "patron@example.com") As Browser
        Dim browser As New Browser
        browser.Open("Contact.aspx")
        Assert.Equal("Collection.aspx", browser.Submit("btnSave", "txtPatronName", name, "txtEmail", email))
        Return browser
    End Function

    <Fact>
    Public Sub LogInTakesAKnownName()
        Dim name As String = SmallLibraryLogicTests.NewName()
        NewAccount(name)
        Dim browser As New Browser
        browser.Open("Default.aspx")
        Assert.Equal("Collection.aspx", browser.Submit("btnLogIn", "txtLogIn", name))
    End Sub

    <Fact>
    Public Sub LogInRefusesWithItsMessage()
        Dim browser As New Browser
        browser.Open("Default.aspx")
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
        Assert.Equal("Contact.aspx", browser.Submit("btnSave", "txtPatronName", name, "txtEmail", "other@example.com"))
        Assert.True(browser.Shows("lblDuplicate"))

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
        Assert.Equal("Collection.aspx", browser.Submit("btnCancel"))

        browser.Open("Contact.aspx")
        Assert.Equal("Collection.aspx", browser.Submit("btnSave", "txtEmail", "second@example.com"))
        Assert.Contains("<Email>second@example.com</Email>", logic.GetPatron(patronId, code))
        Assert.Equal("second@example.com", NotificationLogicTests.Stored("SubscriberDevice", patronId).Single()("DeviceAddress"))
    End Sub

    <Fact>
    Public Sub MyBooksWithoutLoansSaysSoAndLogOutEndsTheSession()
        Dim browser As Browser = NewAccount(SmallLibraryLogicTests.NewName())
        browser.Open("Patron.aspx")
        Assert.True(browser.Shows("lblNoRecords"))
        Assert.False(browser.Shows("gridPatron"))

        Assert.Equal("Default.aspx", browser.Submit("btnLogOut"))
        browser.Open("Contact.aspx")
        Assert.True(browser.Shows("txtPatronName"))
        Assert.False(browser.Shows("lblPatronName"))
    End Sub

End Class
