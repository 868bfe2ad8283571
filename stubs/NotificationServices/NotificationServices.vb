' Stand-in for SQL Server Notification Services, which can't be had here. It holds only the members
' that NotificationLogic calls. Subscribers, their devices, subscriptions and committed events of an
' instance are kept in one XML file, <instance name>.xml, in the folder that the application setting
' NotificationServices.Folder names (a relative folder is taken from the application's base
' folder), so the web site, the tests and a person read the same data. Generating and delivering the
' notices is Notification Services' own engine and is not rebuilt.

''' <summary>
''' Loads and saves the data of an instance; one table for subscribers, one for devices, and one for
''' each subscription class and event class, whose fields are its columns.
''' </summary>
Friend Module Store
    Private ReadOnly gate As New Object

    Friend Function Read(ByVal instanceName As String) As DataSet
        Dim data As New DataSet(instanceName)
        If File.Exists(FileOf(instanceName)) Then
            data.ReadXml(FileOf(instanceName), XmlReadMode.ReadSchema)
        End If
        Return data
    End Function

    ''' <summary>
    ''' Runs change on the instance's data and saves the data when change returns without throwing.
    ''' </summary>
    Friend Function Change(Of T)(ByVal instanceName As String, ByVal changeData As Func(Of DataSet, T)) As T
        SyncLock gate
            Dim data As DataSet = Read(instanceName)
            Dim result As T = changeData(data)
            Directory.CreateDirectory(Path.GetDirectoryName(FileOf(instanceName)))
            data.WriteXml(FileOf(instanceName), XmlWriteMode.WriteSchema)
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' The named table, made with any of the columns it lacks; every value is kept as text.
    ''' </summary>
    Friend Function Table(ByVal data As DataSet, ByVal name As String, ByVal columns As IEnumerable(Of String)) As DataTable
        If Not data.Tables.Contains(name) Then data.Tables.Add(name)
        For Each column As String In columns
            If Not data.Tables(name).Columns.Contains(column) Then data.Tables(name).Columns.Add(column)
        Next
        Return data.Tables(name)
    End Function

    Friend Sub AddRow(ByVal data As DataSet, ByVal name As String, ByVal fields As Dictionary(Of String, Object))
        Dim added As DataRow = Table(data, name, fields.Keys).NewRow()
        For Each field As KeyValuePair(Of String, Object) In fields
            added(field.Key) = field.Value
        Next
        data.Tables(name).Rows.Add(added)
    End Sub

    Friend Function Rows(ByVal data As DataSet, ByVal name As String, ByVal filter As String, ParamArray values() As Object) As DataRow()
        If Not data.Tables.Contains(name) Then Return New DataRow() {}
        Return data.Tables(name).Select(String.Format(filter, values.Select(Function(value) "'" & CStr(value).Replace("'", "''") & "'").ToArray()))
    End Function

    Friend Sub RequireSubscriber(ByVal data As DataSet, ByVal subscriberId As String)
        If Rows(data, "Subscriber", "SubscriberId = {0}", subscriberId).Length = 0 Then
            Throw New InvalidOperationException("No subscriber " & subscriberId & ".")
        End If
    End Sub

    Private Function FileOf(ByVal instanceName As String) As String
        Dim folder As String = Configuration.ConfigurationManager.AppSettings("NotificationServices.Folder")
        If folder Is Nothing Then Throw New Configuration.ConfigurationErrorsException("The setting NotificationServices.Folder is missing.")
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder, instanceName & ".xml")
    End Function
End Module

Public Class NSInstance
    Friend ReadOnly Name As String

    Public Sub New(ByVal instanceName As String)
        Name = instanceName
    End Sub
End Class

Public Class NSApplication
    Friend ReadOnly Instance As NSInstance

    Public Sub New(ByVal nsInstance As NSInstance, ByVal applicationName As String)
        Instance = nsInstance
    End Sub
End Class

Public Class Subscriber
    Private ReadOnly instance As NSInstance
    Public Enabled As Boolean
    Public SubscriberId As String

    Public Sub New(ByVal nsInstance As NSInstance)
        instance = nsInstance
    End Sub

    Public Sub Add()
        Store.Change(instance.Name,
            Function(data)
                If Rows(data, "Subscriber", "SubscriberId = {0}", SubscriberId).Length > 0 Then
                    Throw New InvalidOperationException("Subscriber " & SubscriberId & " exists.")
                End If
                Return Table(data, "Subscriber", {"SubscriberId", "Enabled"}).Rows.Add(SubscriberId, Enabled)
            End Function)
    End Sub
End Class

Public Class SubscriberDevice
    Private Shared ReadOnly columns() As String = {"SubscriberId", "DeviceName", "DeviceAddress", "DeliveryChannelName", "DeviceTypeName"}
    Private ReadOnly instance As NSInstance
    Public SubscriberId As String
    Public DeviceName As String
    Public DeviceAddress As String
    Public DeliveryChannelName As String
    Public DeviceTypeName As String

    Public Sub New(ByVal nsInstance As NSInstance)
        instance = nsInstance
    End Sub

    Public Sub Add()
        Store.Change(instance.Name,
            Function(data)
                RequireSubscriber(data, SubscriberId)
                Return Table(data, "SubscriberDevice", columns).Rows.Add(Values())
            End Function)
    End Sub

    Public Sub Update()
        Store.Change(instance.Name,
            Function(data)
                Dim found() As DataRow = Rows(data, "SubscriberDevice", "SubscriberId = {0} AND DeviceName = {1}", SubscriberId, DeviceName)
                If found.Length = 0 Then
                    Throw New InvalidOperationException("Subscriber " & SubscriberId & " has no device " & DeviceName & ".")
                End If
                found(0).ItemArray = Values()
                Return found(0)
            End Function)
    End Sub

    Private Function Values() As Object()
        Return {SubscriberId, DeviceName, DeviceAddress, DeliveryChannelName, DeviceTypeName}
    End Function
End Class

Public Class Subscription
    Private ReadOnly application As NSApplication
    Private ReadOnly className As String
    Private ReadOnly fields As New Dictionary(Of String, Object)
    Private subscriptionId As String
    Public Enabled As Boolean
    Public SubscriberId As String
    Public ScheduleRecurrence As String
    Public ScheduleStart As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal nsApplication As NSApplication, ByVal subscriptionClassName As String)
        application = nsApplication
        className = subscriptionClassName
    End Sub

    ''' <summary>
    ''' A stored subscription, as SubscriptionEnumeration hands it on.
    ''' </summary>
    Friend Sub New(ByVal nsApplication As NSApplication, ByVal subscriptionClassName As String, ByVal row As DataRow)
        Me.New(nsApplication, subscriptionClassName)
        For Each column As DataColumn In row.Table.Columns
            fields(column.ColumnName) = row(column)
        Next
        subscriptionId = CStr(row("SubscriptionId"))
        SubscriberId = CStr(row("SubscriberId"))
    End Sub

    Default Public Property Item(ByVal field As String) As Object
        Get
            Return fields(field)
        End Get
        Set(ByVal value As Object)
            fields(field) = value
        End Set
    End Property

    Public Function GetFieldValue(ByVal field As String) As Object
        Return fields(field)
    End Function

    ''' <summary>
    ''' Stores the subscription under the next id of its class and returns that id.
    ''' </summary>
    Public Function Add() As String
        Return Store.Change(application.Instance.Name,
            Function(data)
                RequireSubscriber(data, SubscriberId)
                fields("SubscriberId") = SubscriberId
                fields("Enabled") = Enabled
                fields("ScheduleRecurrence") = ScheduleRecurrence
                fields("ScheduleStart") = ScheduleStart
                subscriptionId = CStr(Rows(data, className, "").Select(Function(row) CInt(row("SubscriptionId"))).DefaultIfEmpty().Max() + 1)
                fields("SubscriptionId") = subscriptionId
                AddRow(data, className, fields)
                Return subscriptionId
            End Function)
    End Function

    Public Sub Delete()
        Store.Change(application.Instance.Name,
            Function(data)
                For Each found As DataRow In Rows(data, className, "SubscriptionId = {0}", subscriptionId)
                    found.Delete()
                Next
                Return subscriptionId
            End Function)
    End Sub
End Class

''' <summary>
''' The subscriptions of one subscriber in one subscription class.
''' </summary>
Public Class SubscriptionEnumeration
    Implements IEnumerable

    Private ReadOnly subscriptions As New List(Of Subscription)

    Public Sub New(ByVal nsApplication As NSApplication, ByVal subscriptionClassName As String, ByVal subscriberId As String)
        Dim data As DataSet = Store.Read(nsApplication.Instance.Name)
        For Each row As DataRow In Rows(data, subscriptionClassName, "SubscriberId = {0}", subscriberId)
            subscriptions.Add(New Subscription(nsApplication, subscriptionClassName, row))
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return subscriptions.GetEnumerator()
    End Function
End Class

Public Class [Event]
    Friend ReadOnly ClassName As String
    Friend ReadOnly Fields As New Dictionary(Of String, Object)

    Public Sub New(ByVal nsApplication As NSApplication, ByVal eventClassName As String)
        ClassName = eventClassName
    End Sub

    Default Public Property Item(ByVal field As String) As Object
        Get
            Return Fields(field)
        End Get
        Set(ByVal value As Object)
            Fields(field) = value
        End Set
    End Property
End Class

''' <summary>
''' Keeps the events written to it until Commit stores them in their event class's table, or Abort
''' drops them.
''' </summary>
Public Class EventCollector
    Private ReadOnly application As NSApplication
    Private ReadOnly written As New List(Of [Event])

    Public Sub New(ByVal nsApplication As NSApplication, ByVal providerName As String)
        application = nsApplication
    End Sub

    Public Sub Write(ByVal eventData As [Event])
        written.Add(eventData)
    End Sub

    ''' <summary>
    ''' Returns how many events were stored.
    ''' </summary>
    Public Function Commit() As Integer
        Dim stored As Integer = Store.Change(application.Instance.Name,
            Function(data)
                For Each eventData As [Event] In written
                    AddRow(data, eventData.ClassName, eventData.Fields)
                Next
                Return written.Count
            End Function)
        written.Clear()
        Return stored
    End Function

    Public Sub Abort()
        written.Clear()
    End Sub
End Class
