' Holds the fixed names, field keys and default values that BusinessLogic uses to reach the
' Notification Services instance and application and to fill subscriber, device, event and
' subscription records. The overdue and hold defaults both come from the same private values, so
' they stay identical.
Option Explicit On
Option Strict On
Friend Module Constants
    ''' <summary>
    ''' Both subscription kinds take their locale and device defaults from these shared values.
    ''' </summary>
    Private Const NOTIFICATION_LOCALE As String = "en-US"
    Private Const NOTIFICATION_DEVICE As String = "Email"
    Private Const NOTIFICATION_FIELD_DEVICE As String = "DeviceName"
    Private Const NOTIFICATION_FIELD_LOCALE As String = "SubscriberLocale"

    ''' <summary>
    ''' Every BusinessLogic method opens the instance by this name, and all except the subscriber
    ''' and device methods also open this application.
    ''' </summary>
    Public Const INSTANCE_NAME As String = "SmallLibraryInstance"
    Public Const APPLICATION_NAME As String = "SmallLibrary"

    Public Const SUBSCRIPTION_NAME_OVERDUE As String = "OverdueSubscription"
    Public Const SUBSCRIPTION_NAME_HOLD As String = "HoldSubscription"
    Public Const EVENT_CLASS_NAME As String = "HoldEvent"
    Public Const PROVIDER_NAME As String = "HoldEventProvider"

    Public Const EMAIL_DEVICE_CHANNEL_NAME As String = "EmailChannel"

    ' constants used to return filed names from the 
    ' notification object
    Public Const FIELD_OVERDUE_DEVICE As String = "DeviceName"
    Public Const FIELD_OVERDUE_LOCALE As String = "SubscriberLocale"
    Public Const FIELD_OVERDUE_ID As String = "LoanId"
    Public Const FIELD_OVERDUE_TITLE As String = "Title"

    ''' <summary>
    ''' The Email value equals EMAIL_DEVICE_NAME_DEFAULT, the name given to the patron's device.
    ''' </summary>
    Public Const FIELD_OVERDUE_DEVICE_DEFAULT As String = NOTIFICATION_DEVICE
    Public Const FIELD_OVERDUE_LOCALE_DEFAULT As String = NOTIFICATION_LOCALE

    ' constants used to return filed names from the 
    ' notification object
    Public Const FIELD_HOLD_DEVICE As String = "DeviceName"
    Public Const FIELD_HOLD_LOCALE As String = "SubscriberLocale"
    Public Const FIELD_HOLD_ID As String = "TitleId"

    Public Const FIELD_HOLD_DEVICE_DEFAULT As String = NOTIFICATION_DEVICE
    Public Const FIELD_HOLD_LOCALE_DEFAULT As String = NOTIFICATION_LOCALE

    ' constants used to return filed names from the 
    ' notification object
    Public Const FIELD_EVENT_VOLUME_ID As String = "VolumeId"
    ''' <summary>
    ''' The event stores the patron id under this field name.
    ''' </summary>
    Public Const FIELD_EVENT_PATRON_ID As String = "SubscriberId"
    Public Const FIELD_EVENT_HOLD_ID As String = "HoldId"
    Public Const FIELD_EVENT_TITLE As String = "Title"
    Public Const FIELD_EVENT_TITLE_ID As String = "TitleId"

    ''' <summary>
    ''' The subscription insert methods return this value when Add does not complete.
    ''' </summary>
    Public Const SUBSCRIPTION_ID_DEFAULT As String = ""
    Public Const SUBSCRIBER_ENABLED_DEFAULT As Boolean = True
    Public Const SUBSCRIPTION_ENABLED_DEFAULT As Boolean = True
    Public Const EMAIL_DEVICE_TYPE_DEFAULT As String = "Email"
    Public Const EMAIL_DEVICE_NAME_DEFAULT As String = "Email"
    ''' <summary>
    ''' An iCalendar-style recurrence rule; combined with the computed start, it repeats the overdue
    ''' subscription each day.
    ''' </summary>
    Public Const OVERDUE_RECURRENCE_DEFAULT As String = "FREQ=DAILY;"
    ''' <summary>
    ''' Minutes added to the current local time before the UTC conversion for the overdue schedule
    ''' start; 150 is two and a half hours.
    ''' </summary>
    Public Const OVERDUE_OFFSET_MINUTES As Integer = 150

End Module
