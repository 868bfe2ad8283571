' Registers library patrons, their email devices and their hold and overdue subscriptions with a
' SQL Server Notification Services instance, and posts hold check-in events to it. Each public
' method opens its own NSInstance from the names in Constants, and most also open an
' NSApplication, so no connection state is kept between calls. Method arguments flow into named
' subscription or event fields. The overdue path also passes the current time through
' ConvertToScheduleStartNotation to set a UTC schedule start. Exceptions are caught inside each
' method, except during DeleteHoldNoticeSubscription's setup, so on failure callers otherwise see
' only default return values.
Imports Microsoft.SqlServer.NotificationServices
Imports System.Text
Public Class BusinessLogic
    ''' <summary>
    ''' Builds one event with five fields, writes it through a collector bound to the event
    ''' provider, and commits it; Commit's return value is returned, or 0 if anything throws before
    ''' Commit finishes.
    ''' </summary>
    Public Function SubmitCheckInEvent(ByVal volumeId As Integer, ByVal patronId As Integer, _
        ByVal holdId As Integer, ByVal titleId As Integer, ByVal theTitle As String) As Long
        Dim result As Long = 0
        ' Declared outside the Try so the Catch can tell whether the collector exists; if building
        ' the instance, application or event fails first, there is nothing to abort.
        Dim myEventCollector As EventCollector = Nothing
        Try
            Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
            Dim myNSApplication As NSApplication = New NSApplication(myNSInstance, Constants.APPLICATION_NAME)

            ' The Event object represents a single event
            Dim myEvent As [Event] = New [Event](myNSApplication, Constants.EVENT_CLASS_NAME)

            ' The EventCollector object enables you to collect a set of events and post them
            myEventCollector = New EventCollector(myNSApplication, Constants.PROVIDER_NAME)

            ' Configure values for the properties of the event
            myEvent(Constants.FIELD_EVENT_VOLUME_ID) = volumeId
            ' The patron id is stored under the event field name SubscriberId, and TitleId below
            ' uses the same field name as the hold subscription's FIELD_HOLD_ID.
            myEvent(Constants.FIELD_EVENT_PATRON_ID) = patronId
            myEvent(Constants.FIELD_EVENT_HOLD_ID) = holdId
            myEvent(Constants.FIELD_EVENT_TITLE_ID) = titleId
            myEvent(Constants.FIELD_EVENT_TITLE) = theTitle

            ' Write the event
            myEventCollector.Write(myEvent)

            ' Post the event to the event database
            result = myEventCollector.Commit()

        Catch unhandledException As Exception
            ' Abort the write operation if an exception occurs after the collector is made
            If Not myEventCollector Is Nothing Then myEventCollector.Abort()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds an enabled subscriber whose id is the patron id; any exception from setup or Add is
    ''' caught, and the call returns normally.
    ''' </summary>
    Public Sub InsertSubcriber(ByVal patronId As Integer)
        Try
            Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
            Dim mySubscriber As New Subscriber(myNSInstance)
            mySubscriber.Enabled = Constants.SUBSCRIBER_ENABLED_DEFAULT
            mySubscriber.SubscriberId = patronId
            mySubscriber.Add()
        Catch subscriberException As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds the patron's email device on the email delivery channel; its device name is the same
    ''' value that the hold and overdue subscriptions put in their DeviceName field.
    ''' </summary>
    Public Sub InsertSubscriberEmail(ByVal patronId As Integer, _
        ByVal patronEmail As String)
        Try
            Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
            Dim mySubscriberDevice As New SubscriberDevice(myNSInstance)
            mySubscriberDevice.SubscriberId = patronId
            mySubscriberDevice.DeviceAddress = patronEmail
            mySubscriberDevice.DeliveryChannelName = Constants.EMAIL_DEVICE_CHANNEL_NAME
            mySubscriberDevice.DeviceTypeName = Constants.EMAIL_DEVICE_TYPE_DEFAULT
            mySubscriberDevice.DeviceName = Constants.EMAIL_DEVICE_NAME_DEFAULT
            mySubscriberDevice.Add()
        Catch subscriberDeviceException As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors InsertSubscriberEmail but calls Update instead of Add, assigning the same subscriber
    ''' id, name, channel and type, so the address is the only value that can differ from the stored
    ''' device.
    ''' </summary>
    Public Sub UpdateSubscriberEmail(ByVal patronId As Integer, _
        ByVal patronEmail As String)
        Try
            Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
            Dim mySubscriberDevice As New SubscriberDevice(myNSInstance)
            mySubscriberDevice.SubscriberId = patronId
            mySubscriberDevice.DeviceName = Constants.EMAIL_DEVICE_NAME_DEFAULT
            mySubscriberDevice.DeviceAddress = patronEmail
            mySubscriberDevice.DeliveryChannelName = Constants.EMAIL_DEVICE_CHANNEL_NAME
            mySubscriberDevice.DeviceTypeName = Constants.EMAIL_DEVICE_TYPE_DEFAULT
            mySubscriberDevice.Update()
        Catch subscriberDeviceException As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a scheduled overdue subscription for one loan and returns the id string from Add, or
    ''' SUBSCRIPTION_ID_DEFAULT if any step throws.
    ''' </summary>
    Public Function InsertOverdueNoticeSubscription(ByVal patronId As Integer, _
        ByVal loanId As Integer, ByVal theTitle As String) As String
        Dim result As String = Constants.SUBSCRIPTION_ID_DEFAULT
        Try
            Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
            Dim myNSApplication As NSApplication = New NSApplication(myNSInstance, _
                Constants.APPLICATION_NAME)
            Dim mySubscription As Subscription = _
                New Subscription(myNSApplication, Constants.SUBSCRIPTION_NAME_OVERDUE)
            mySubscription.Enabled = Constants.SUBSCRIPTION_ENABLED_DEFAULT
            mySubscription.SubscriberId = patronId
            mySubscription(Constants.FIELD_OVERDUE_DEVICE) = Constants.FIELD_OVERDUE_DEVICE_DEFAULT
            mySubscription(Constants.FIELD_OVERDUE_LOCALE) = Constants.FIELD_OVERDUE_LOCALE_DEFAULT
            mySubscription(Constants.FIELD_OVERDUE_ID) = loanId
            mySubscription(Constants.FIELD_OVERDUE_TITLE) = theTitle
            ' With FREQ=DAILY the schedule repeats each day from the start time set below.
            mySubscription.ScheduleRecurrence = Constants.OVERDUE_RECURRENCE_DEFAULT
            Dim timeStamp As Date
            timeStamp = Now()

            ' Worked example: if Now is 09:00 local, adding OVERDUE_OFFSET_MINUTES (150) gives
            ' 11:30 local, which is then converted to UTC, so the first daily run is two and a
            ' half hours after the subscription is created.
            timeStamp = _
                DateAdd(DateInterval.Minute, Constants.OVERDUE_OFFSET_MINUTES, timeStamp)

            mySubscription.ScheduleStart = _
                ConvertToScheduleStartNotation(timeStamp)

            result = mySubscription.Add()
        Catch subscriptionException As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds a hold subscription for one title with no schedule fields, returning Add's id or
    ''' SUBSCRIPTION_ID_DEFAULT on any exception.
    ''' </summary>
    Public Function InsertHoldNoticeSubscription(ByVal patronId As Integer, _
        ByVal titleId As Integer) As String
        Dim result As String = Constants.SUBSCRIPTION_ID_DEFAULT
        Try
            Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
            Dim myNSApplication As NSApplication = New NSApplication(myNSInstance, _
                Constants.APPLICATION_NAME)
            Dim mySubscription As Subscription = _
                New Subscription(myNSApplication, Constants.SUBSCRIPTION_NAME_HOLD)
            mySubscription.Enabled = Constants.SUBSCRIPTION_ENABLED_DEFAULT
            mySubscription.SubscriberId = patronId
            mySubscription(Constants.FIELD_HOLD_DEVICE) = Constants.FIELD_HOLD_DEVICE_DEFAULT
            mySubscription(Constants.FIELD_HOLD_LOCALE) = Constants.FIELD_HOLD_LOCALE_DEFAULT
            mySubscription(Constants.FIELD_HOLD_ID) = titleId
            result = mySubscription.Add()
        Catch subscriptionException As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes every hold subscription of the patron whose TitleId field equals titleId; the
    ''' instance and application are built before the Try, so a failure there reaches the caller.
    ''' </summary>
    Public Sub DeleteHoldNoticeSubscription(ByVal patronId As Integer, _
        ByVal titleId As Integer)
        Dim myNSInstance As NSInstance = New NSInstance(Constants.INSTANCE_NAME)
        Dim myNSApplication As NSApplication = New NSApplication(myNSInstance, _
            Constants.APPLICATION_NAME)

        ' retrieving subscription based on patron and title
        Dim mySubscription As Subscription = New Subscription()
        ' Field values are compared as strings, so a stored TitleId of 42 matches titleId 42 after
        ' CStr on both sides; if no subscription matches, nothing is deleted.
        Try
            ' enumerate a patron's active hold subscriptions
            Dim subscriptionEnumeration As New SubscriptionEnumeration(myNSApplication, _
                Constants.SUBSCRIPTION_NAME_HOLD, patronId)
            ' "walk" enumeration row sets
            For Each mySubscription In subscriptionEnumeration
                ' return the current subscription TitleId
                If (CStr(mySubscription.GetFieldValue( _
                    Constants.FIELD_HOLD_ID)) = _
                    CStr(titleId)) _
                Then
                    mySubscription.Delete()
                End If
            Next mySubscription
        Catch subscriptionException As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Converts to UTC, then pads each part with D4 or D2 so the text always has fixed width; for
    ''' example month 5 becomes 05 and hour 7 becomes 07.
    ''' </summary>
    Private Function ConvertToScheduleStartNotation(ByVal timeValue As Date) As String
        ' SchedulerStart parameter should be defined in UTC Time
        timeValue = timeValue.ToUniversalTime()
        ' represent UTC Time in ScheduleStart notation e.g.(20050522T200000Z)
        Dim newDate As StringBuilder = New StringBuilder()
        newDate.AppendFormat("{0}{1}{2}T{3}{4}{5}Z", _
            timeValue.Year.ToString("D4") _
            , timeValue.Month.ToString("D2") _
            , timeValue.Day.ToString("D2") _
            , timeValue.Hour.ToString("D2") _
            , timeValue.Minute.ToString("D2") _
            , timeValue.Second.ToString("D2"))
        Return newDate.ToString()
    End Function
End Class
