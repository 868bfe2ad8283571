Imports System.Data
Imports System.Globalization

''' <summary>
''' Through NotificationLogic's BusinessLogic as the pages call it, read back from the stand-in's store.
''' </summary>
Public Class NotificationLogicTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this logic and the constructor's
    ''' subscriber are fresh for every test.
    ''' </summary>
    Private ReadOnly logic As New NotificationLogic.BusinessLogic
    ''' <summary>
    ''' The random id is the only thing that separates this test's rows from other rows in the
    ''' shared store, because Stored filters on it.
    ''' </summary>
    Private ReadOnly patronId As Integer = New Random().Next(100000, Integer.MaxValue)

    Public Sub New()
        ' Each test starts from this one Subscriber row, which the email test expects to find
        ' exactly once.
        logic.InsertSubcriber(patronId)
    End Sub

    ''' <summary>
    ''' The rows of one table of the instance's store that belong to this test's patron.
    ''' </summary>
    Friend Shared Function Stored(ByVal table As String, ByVal patron As Integer) As DataRow()
        ' The XML file is read again on every call, so each read sees what the logic has written
        ' up to that point.
        Dim data As New DataSet
        data.ReadXml(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            Configuration.ConfigurationManager.AppSettings("NotificationServices.Folder"), "SmallLibraryInstance.xml"))
        ' When a table is missing from the file, the result is no rows rather than an error, so
        ' Assert.Empty holds before anything is written.
        If Not data.Tables.Contains(table) Then Return New DataRow() {}
        ' The id is quoted and compared as text. For example, patron 123456 gives the filter
        ' SubscriberId = '123456'.
        Return data.Tables(table).Select("SubscriberId = '" & patron & "'")
    End Function

    <Fact>
    Public Sub SubscriberGetsAnEmailDeviceThatUpdateChanges()
        logic.InsertSubscriberEmail(patronId, "first@example.com")
        Assert.Single(Stored("Subscriber", patronId))
        Assert.Equal("first@example.com", Stored("SubscriberDevice", patronId).Single()("DeviceAddress"))

        logic.UpdateSubscriberEmail(patronId, "second@example.com")
        Dim device As DataRow = Stored("SubscriberDevice", patronId).Single()
        Assert.Equal("second@example.com", device("DeviceAddress"))
        Assert.Equal("Email", device("DeviceName"))
    End Sub

    <Fact>
    Public Sub DeleteHoldNoticeRemovesOnlyThatTitle()
        Assert.NotEqual("", logic.InsertHoldNoticeSubscription(patronId, 3))
        logic.InsertHoldNoticeSubscription(patronId, 42)
        logic.DeleteHoldNoticeSubscription(patronId, 42)
        ' Values come back from the XML as strings, so title 3 is compared as "3".
        Assert.Equal("3", Stored("HoldSubscription", patronId).Single()("TitleId"))
    End Sub

    <Fact>
    Public Sub OverdueNoticeStartsDailyIn150MinutesUtc()
        logic.InsertOverdueNoticeSubscription(patronId, 17, "Emma")
        Dim subscription As DataRow = Stored("OverdueSubscription", patronId).Single()
        Assert.Equal("17", subscription("LoanId"))
        Assert.Equal("Emma", subscription("Title"))
        Assert.Equal("FREQ=DAILY;", subscription("ScheduleRecurrence"))
        ' ScheduleStart is a compact yyyyMMddTHHmmssZ stamp. Reading it as universal keeps the
        ' local offset out of the comparison with UtcNow.
        Dim start As Date = Date.ParseExact(CStr(subscription("ScheduleStart")), "yyyyMMdd\THHmmss\Z",
            CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
        ' The stamp drops fractions of a second and UtcNow is read after the insert, so the window
        ' reaches one minute below 150.
        Assert.InRange(start, Date.UtcNow.AddMinutes(149), Date.UtcNow.AddMinutes(150))
    End Sub

    <Fact>
    Public Sub CheckInEventIsCommittedWithItsFields()
        ' The arguments land in VolumeId, SubscriberId, HoldId, TitleId and Title, in that order.
        Assert.Equal(1L, logic.SubmitCheckInEvent(5, patronId, 9, 3, "Emma"))
        Dim committed As DataRow = Stored("HoldEvent", patronId).Single()
        Assert.Equal({"5", "9", "3", "Emma"}, {committed("VolumeId"), committed("HoldId"), committed("TitleId"), committed("Title")})
    End Sub

End Class
