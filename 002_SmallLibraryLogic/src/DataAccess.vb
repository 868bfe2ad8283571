Option Strict On
Option Explicit On 

Imports System.Data.SqlClient

''' <summary>
''' Builds one SQL Server connection from the app-settings key dbConnection.ConnectionString and
''' binds ten stored-procedure commands to it, each with its parameters declared. Callers in the
''' same assembly fill a command's input values, execute it and read back its InputOutput and
''' return-value parameters. The component itself never opens or closes the connection.
''' </summary>
Public Class DataAccess
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Container must not be Nothing, or Add throws after initialization has run. Once added, the
    ''' container disposes this component along with itself.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' MyClass.New runs this class's parameterless constructor, so all commands exist before
        ' the container owns the component.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

#Region " Component Designer generated code "

    ''' <summary>
    ''' InitializeComponent creates the connection and every command, so those fields stay Nothing
    ''' until it runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim configurationAppSettings As System.Configuration.AppSettingsReader = New System.Configuration.AppSettingsReader
        Me.dbConnection = New System.Data.SqlClient.SqlConnection
        Me.cmdGetPatronId = New System.Data.SqlClient.SqlCommand
        Me.cmdInsertPatron = New System.Data.SqlClient.SqlCommand
        Me.cmdGetPatron = New System.Data.SqlClient.SqlCommand
        Me.cmdUpdateEmail = New System.Data.SqlClient.SqlCommand
        Me.cmdGetBook = New System.Data.SqlClient.SqlCommand
        Me.cmdCheckOut = New System.Data.SqlClient.SqlCommand
        Me.cmdCheckIn = New System.Data.SqlClient.SqlCommand
        Me.cmdReserveBook = New System.Data.SqlClient.SqlCommand
        Me.cmdGetPatronBooks = New System.Data.SqlClient.SqlCommand
        Me.cmdGetCollection = New System.Data.SqlClient.SqlCommand
        '
        'dbConnection
        '
        Me.dbConnection.ConnectionString = CType(configurationAppSettings.GetValue("dbConnection.ConnectionString", GetType(System.String)), String)
        '
        'cmdGetPatronId
        '
        Me.cmdGetPatronId.CommandText = "[GetPatronId]"
        Me.cmdGetPatronId.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdGetPatronId.Connection = Me.dbConnection
        Me.cmdGetPatronId.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdGetPatronId.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Name", System.Data.SqlDbType.NVarChar, 100))
        Me.cmdGetPatronId.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Id", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdInsertPatron
        '
        Me.cmdInsertPatron.CommandText = "[InsertPatron]"
        Me.cmdInsertPatron.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdInsertPatron.Connection = Me.dbConnection
        Me.cmdInsertPatron.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdInsertPatron.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Name", System.Data.SqlDbType.NVarChar, 100))
        Me.cmdInsertPatron.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Email", System.Data.SqlDbType.NVarChar, 100))
        Me.cmdInsertPatron.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdGetPatron
        '
        Me.cmdGetPatron.CommandText = "[GetPatron]"
        Me.cmdGetPatron.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdGetPatron.Connection = Me.dbConnection
        Me.cmdGetPatron.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdGetPatron.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdUpdateEmail
        '
        Me.cmdUpdateEmail.CommandText = "[UpdateEmail]"
        Me.cmdUpdateEmail.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdUpdateEmail.Connection = Me.dbConnection
        Me.cmdUpdateEmail.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdUpdateEmail.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdUpdateEmail.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Email", System.Data.SqlDbType.NVarChar, 100))
        '
        'cmdGetBook
        '
        Me.cmdGetBook.CommandText = "[GetTitle]"
        Me.cmdGetBook.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdGetBook.Connection = Me.dbConnection
        Me.cmdGetBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdGetBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdGetBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@TitleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdGetBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@VolumeId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdCheckOut
        '
        Me.cmdCheckOut.CommandText = "[CheckOut]"
        Me.cmdCheckOut.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdCheckOut.Connection = Me.dbConnection
        Me.cmdCheckOut.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckOut.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckOut.Parameters.Add(New System.Data.SqlClient.SqlParameter("@VolumeId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckOut.Parameters.Add(New System.Data.SqlClient.SqlParameter("@LoanId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdCheckIn
        '
        Me.cmdCheckIn.CommandText = "[CheckIn]"
        Me.cmdCheckIn.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdCheckIn.Connection = Me.dbConnection
        Me.cmdCheckIn.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckIn.Parameters.Add(New System.Data.SqlClient.SqlParameter("@VolumeId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckIn.Parameters.Add(New System.Data.SqlClient.SqlParameter("@HoldId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckIn.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckIn.Parameters.Add(New System.Data.SqlClient.SqlParameter("@TitleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.InputOutput, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdCheckIn.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Title", System.Data.SqlDbType.NVarChar, 100, System.Data.ParameterDirection.InputOutput, False, CType(0, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdReserveBook
        '
        Me.cmdReserveBook.CommandText = "[ReserveTitle]"
        Me.cmdReserveBook.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdReserveBook.Connection = Me.dbConnection
        Me.cmdReserveBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdReserveBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdReserveBook.Parameters.Add(New System.Data.SqlClient.SqlParameter("@TitleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdGetPatronBooks
        '
        Me.cmdGetPatronBooks.CommandText = "[GetPatronTitles]"
        Me.cmdGetPatronBooks.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdGetPatronBooks.Connection = Me.dbConnection
        Me.cmdGetPatronBooks.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.cmdGetPatronBooks.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PatronId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'cmdGetCollection
        '
        Me.cmdGetCollection.CommandText = "[GetCollection]"
        Me.cmdGetCollection.CommandType = System.Data.CommandType.StoredProcedure
        Me.cmdGetCollection.Connection = Me.dbConnection
        Me.cmdGetCollection.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' components is never assigned here, so it stays Nothing and only the base Dispose
            ' runs.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''Required by the Component Designer
    Private components As System.ComponentModel.IContainer


#End Region

    Friend WithEvents cmdGetCollection As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdCheckOut As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdGetPatron As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdGetPatronId As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdGetBook As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdGetPatronBooks As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdInsertPatron As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdReserveBook As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdCheckIn As System.Data.SqlClient.SqlCommand
    Friend WithEvents cmdUpdateEmail As System.Data.SqlClient.SqlCommand
    ''' <summary>
    ''' Every command is bound to this object at initialization; assigning a new connection here
    ''' leaves the commands on the old one.
    ''' </summary>
    Friend WithEvents dbConnection As System.Data.SqlClient.SqlConnection

End Class
