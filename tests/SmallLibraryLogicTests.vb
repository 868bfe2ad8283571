Imports System.Configuration
Imports SmallLibraryLogic

''' <summary>
''' Through SmallLibraryLogic's BusinessLogic, DataAccess and the SQL Server stand-in, as the pages call
''' them. Each test puts back the books it takes and ends the holds it places.
''' </summary>
Public Class SmallLibraryLogicTests

    ''' <summary>
    ''' Every call reports its result through code, where 0 means success.
    ''' </summary>
    Private ReadOnly logic As New BusinessLogic
    Private code As Integer

    Friend Shared Function NewName() As String
        ' The "N" format gives 32 hex digits without hyphens, so the name has 39 characters,
        ' inside the 100 allowed.
        Return "Patron " & Guid.NewGuid().ToString("N")
    End Function

    Private Function NewPatron(Optional ByVal name As String = Nothing) As Integer
        Dim patronId As Integer
        ' A name of Nothing gets a fresh unique name. The insert must succeed before the id is
        ' used.
        logic.InsertPatron(If(name, NewName()), "patron@example.com", patronId, code)
        Assert.Equal(0, code)
        Return patronId
    End Function

    ''' <summary>
    ''' Finds a copy of the title on the shelf and tries to check it out; returns the copy.
    ''' </summary>
    Private Function CheckOut(ByVal patronId As Integer, ByVal titleId As Integer, ByVal expected As Integer) As Integer
        Dim volumeId, loanId As Integer
        ' GetBook fills volumeId with a copy on the shelf, and the text it returns must contain
        ' the title's id.
        Assert.Contains("<Id>" & titleId & "</Id>", logic.GetBook(patronId, titleId, volumeId, code))
        Assert.Equal(0, code)
        ' The caller states the expected code, so refusals can be tested too. The copy is returned
        ' either way.
        logic.CheckOut(patronId, volumeId, loanId, code)
        Assert.Equal(expected, code)
        Return volumeId
    End Function

    ''' <summary>
    ''' Checks the copy in and returns the hold's patron id.
    ''' </summary>
    Private Function CheckIn(ByVal volumeId As Integer, Optional ByVal titleId As Integer = 0, Optional ByVal title As String = Nothing) As Integer
        Dim holdId, holderId, returnedTitleId As Integer
        Dim returnedTitle As String = Nothing
        logic.CheckIn(volumeId, holdId, holderId, returnedTitleId, returnedTitle, code)
        Assert.Equal(0, code)
        ' Without a title, only the holder is checked. This lets callers return copies without
        ' knowing their titles.
        If title IsNot Nothing Then Assert.Equal({titleId.ToString(), title}, {returnedTitleId.ToString(), returnedTitle})
        ' A hold id and a holder id come together: both are zero, or both are set.
        Assert.Equal(holdId = 0, holderId = 0)
        Return holderId
    End Function

    Friend Shared Sub MakeOverdue(ByVal volumeId As Integer)
        ' Only the copy's open loan is moved to yesterday, so a past returned loan of the same
        ' copy stays as it was.
        Execute("UPDATE loan SET due = current_date - 1 WHERE volume_id = @id AND returned IS NULL", volumeId)
    End Sub

    ''' <summary>
    ''' Runs a statement with one @id on the database itself, for what no procedure does.
    ''' </summary>
    Friend Shared Sub Execute(ByVal statement As String, ByVal id As Integer)
        ' Runs against PostgreSQL with the connection string from the app settings, outside the
        ' logic's own calls.
        Using connection As New Npgsql.NpgsqlConnection(ConfigurationManager.AppSettings("PostgreSql.ConnectionString"))
            connection.Open()
            Using command As New Npgsql.NpgsqlCommand(statement, connection)
                ' Binds the statement's @id, so callers pass the id as a value and never paste it
                ' into the text.
                command.Parameters.AddWithValue("id", id)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PatronIsFoundByNameAndChangesEmail()
        Dim name As String = NewName()
        Dim patronId As Integer = NewPatron(name)
        Assert.Equal(patronId, logic.GetPatronId(name, code))
        Assert.Equal(0, code)

        Dim otherId As Integer = -1
        ' Inserting a name that is already taken gives 1001. Looking up a name nobody has gives id
        ' 0 and code 1005.
        logic.InsertPatron(name, "other@example.com", otherId, code)
        Assert.Equal(1001, code)
        Assert.Equal(0, logic.GetPatronId(NewName(), code))
        Assert.Equal(1005, code)

        logic.UpdateEmail(patronId, "changed@example.com", code)
        Assert.Equal(0, code)
        Assert.Contains("<Email>changed@example.com</Email>", logic.GetPatron(patronId, code))
        Assert.Equal(0, code)
    End Sub

    <Fact>
    Public Sub LoanIsListedUntilCheckedIn()
        Dim patronId As Integer = NewPatron()
        Assert.Contains("<Title>Emma</Title><Author>Jane Austen</Author><Available>2</Available>", logic.GetCollection(code))
        Assert.Equal(0, code)

        Dim volumeId As Integer = CheckOut(patronId, 1, 0)
        Assert.Contains("<Title>Emma</Title><Author>Jane Austen</Author><Available>1</Available>", logic.GetCollection(code))
        Assert.Contains("<Book><Id>" & volumeId & "</Id><Title>Emma</Title><Overdue>0</Overdue></Book>", logic.GetPatronBooks(patronId, code))
        Assert.Equal(0, code)
        ' The same patron checking out a second copy of Emma is refused with HasCopy.
        CheckOut(patronId, 1, SmallLibraryError.HasCopy)
        MakeOverdue(volumeId)
        Assert.Contains("<Overdue>1</Overdue>", logic.GetPatronBooks(patronId, code))

        Assert.Equal(0, CheckIn(volumeId, 1, "Emma"))
        Assert.DoesNotContain("<Book>", logic.GetPatronBooks(patronId, code))
        ' Checking in the same copy again, now that it is on the shelf, gives 1004.
        logic.CheckIn(volumeId, 0, 0, 0, "", code)
        Assert.Equal(1004, code)
    End Sub

    <Fact>
    Public Sub CheckInNamesTheOldestHolder()
        Dim borrowerId As Integer = NewPatron()
        Dim holderId As Integer = NewPatron()
        Dim laterHolderId As Integer = NewPatron()
        Dim volumeId As Integer = CheckOut(borrowerId, 2, 0)
        logic.ReserveBook(holderId, 2, code)
        Assert.Equal(0, code)
        ' A second hold by the same patron is refused, and so is a hold by the patron who has the
        ' copy. The later holder's hold queues behind the first.
        logic.ReserveBook(holderId, 2, code)
        Assert.Equal(SmallLibraryError.AlreadyHasHold, CType(code, SmallLibraryError))
        logic.ReserveBook(borrowerId, 2, code)
        Assert.Equal(SmallLibraryError.HasCopy, CType(code, SmallLibraryError))
        logic.ReserveBook(laterHolderId, 2, code)

        ' The first check-in names the holder who reserved first. That holder's check-out ends
        ' their hold, so the next return names the later holder, and the last return names nobody.
        Assert.Equal(holderId, CheckIn(volumeId, 2, "Moby-Dick"))
        ' Checking the title out ends the holder's own hold.
        Assert.Equal(laterHolderId, CheckIn(CheckOut(holderId, 2, 0)))
        Assert.Equal(0, CheckIn(CheckOut(laterHolderId, 2, 0)))
    End Sub

    <Fact>
    Public Sub LoansAndHoldsStopAtFive()
        Dim patronId As Integer = NewPatron()
        Dim volumes As New List(Of Integer)
        ' Titles 3 to 6 make four loans, and the hold on title 1 makes five. A further hold on
        ' title 2 exceeds the limit.
        For titleId As Integer = 3 To 6
            volumes.Add(CheckOut(patronId, titleId, 0))
        Next
        logic.ReserveBook(patronId, 1, code)
        Assert.Equal(0, code)
        logic.ReserveBook(patronId, 2, code)
        Assert.Equal(SmallLibraryError.LimitExceeded, CType(code, SmallLibraryError))

        ' The hold on the title checked out does not count.
        volumes.Add(CheckOut(patronId, 1, 0))
        ' Checking out held title 1 turns its hold into a fifth loan, so title 2 still exceeds the
        ' limit of five.
        CheckOut(patronId, 2, SmallLibraryError.LimitExceeded)
        ' Returns all five copies so the shelf counts stay as other tests expect.
        volumes.ForEach(Sub(volumeId) CheckIn(volumeId))
    End Sub

    <Fact>
    Public Sub WithoutTheServerCallsGive2001()
        ' The temporary settings point the dbConnection string at port 1 of the local machine with
        ' a one-second timeout, so the connection fails quickly.
        Dim settings As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(settings, "<configuration><appSettings><add key=""dbConnection.ConnectionString"" " &
            "value=""data source=127.0.0.1,1;initial catalog=SmallLibrary;user id=smalllibrary;password=smalllibrary;connect timeout=1"" /></appSettings></configuration>")
        ' A new AppDomain reads its own configuration file. Only code run inside it sees the
        ' unreachable server, and this test's own settings stay as they were.
        Dim domain As AppDomain = AppDomain.CreateDomain("NoServer", Nothing,
            New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = settings})
        Try
            ' NoServerCall inherits MarshalByRefObject, so the call runs inside the new domain and
            ' only the integer code crosses back.
            Dim caller As NoServerCall = CType(domain.CreateInstanceAndUnwrap(GetType(NoServerCall).Assembly.FullName, GetType(NoServerCall).FullName), NoServerCall)
            Assert.Equal(2001, caller.GetPatronIdCode())
        Finally
            ' Unloading in Finally drops the domain even when the assertion fails.
            AppDomain.Unload(domain)
        End Try
    End Sub

    Public Class NoServerCall
        Inherits MarshalByRefObject

        Public Function GetPatronIdCode() As Integer
            Dim code As Integer
            ' Call is needed to invoke a method on a New expression that is used as a statement.
            Call New BusinessLogic().GetPatronId("Nobody", code)
            Return code
        End Function
    End Class

End Class
