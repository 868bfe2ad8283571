''' <summary>
''' Each method builds its own DataAccess and runs one stored procedure command on it. Any
''' exception is swallowed. The connection is closed in Finally, and the outcome is reported
''' only through returnValue and the ByRef outputs.
''' </summary>
Public Class BusinessLogic

    ' Return a hold id, patron id and book title given a volume id (aka check-in)
    Public Sub CheckIn(ByVal volumeId As Integer, ByRef holdId As Integer, ByRef patronId As Integer, _
      ByRef titleId As Integer, ByRef theTitle As String, ByRef returnValue As Integer)
        Dim data As New DataAccess
        Dim rowsAffected As Integer

        ' Declare and initialize the output parameters
        holdId = DEFAULT_HOLD_ID
        ' The outputs start at known defaults, so a failed check-in hands back 0 ids and an
        ' empty title rather than the caller's old values.
        patronId = DEFAULT_PATRON_ID
        theTitle = DEFAULT_TITLE
        ' Starts as ERROR_CONNECTION_TROUBLE, so an exception before @RETURN_VALUE is read,
        ' for example in Open, leaves 2001 for the caller.
        returnValue = ERROR_CONNECTION_TROUBLE


        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdCheckIn.Parameters(PARAMETER_VOLUME_ID).Value = volumeId

            ' Execute query
            rowsAffected = data.cmdCheckIn.ExecuteNonQuery()

            ' Read output parameters
            returnValue = data.cmdCheckIn.Parameters(PARAMETER_RETURN_VALUE).Value

            ' If successful, read the rest of output parameters
            If returnValue = RETURN_SUCCESS Then
                ' These outputs are read only on success, so on any other code they keep their
                ' defaults.
                holdId = data.cmdCheckIn.Parameters(PARAMETER_HOLD_ID).Value
                patronId = data.cmdCheckIn.Parameters(PARAMETER_PATRON_ID).Value
                titleId = data.cmdCheckIn.Parameters(PARAMETER_TITLE_ID).Value
                theTitle = data.cmdCheckIn.Parameters(PARAMETER_TITLE).Value
            End If
        Catch ex As Exception
            ' Nothing to do
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing
    End Sub

    ''' <summary>
    ''' Checks a volume out to a patron. loanId is written only when the procedure returns
    ''' RETURN_SUCCESS, so it keeps the caller's value otherwise.
    ''' </summary>
    Public Sub CheckOut(ByVal patronId As Integer, ByVal volumeId As Integer, ByRef loanId As Integer, _
      ByRef returnValue As Integer)
        Dim data As New DataAccess
        Dim rowsAffected As Integer

        ' Declare and initialize the output parameters
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdCheckOut.Parameters(PARAMETER_PATRON_ID).Value = patronId
            data.cmdCheckOut.Parameters(PARAMETER_VOLUME_ID).Value = volumeId

            ' Execute query
            rowsAffected = data.cmdCheckOut.ExecuteNonQuery()

            ' Read output parameters
            returnValue = data.cmdCheckOut.Parameters(PARAMETER_RETURN_VALUE).Value

            ' If successful, read the rest of output parameters
            If returnValue = RETURN_SUCCESS Then
                loanId = data.cmdCheckOut.Parameters(PARAMETER_LOAN_ID).Value
            End If
        Catch ex As Exception
            ' Nothing to do
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing
    End Sub

    ' Return the volume id of a checked-out copy of a requested book
    Public Function GetBook(ByVal patronId As Integer, ByVal titleId As Integer, ByRef volumeId As Integer, _
      ByRef returnValue As Integer) As String
        ' Starts empty, so any failure before ReadOuterXml returns an empty string.
        Dim resultsXML As String = String.Empty
        Dim data As New DataAccess
        Dim reader As Xml.XmlReader

        ' Declare and initialize the output parameters
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdGetBook.Parameters(PARAMETER_PATRON_ID).Value = patronId
            data.cmdGetBook.Parameters(PARAMETER_TITLE_ID).Value = titleId

            ' If no error occurs, Read XML from the query and close the reader
            reader = data.cmdGetBook.ExecuteXmlReader()
            ' MoveToContent skips the XML declaration and whitespace, so ReadOuterXml returns
            ' the first element with its children.
            reader.MoveToContent()
            resultsXML = reader.ReadOuterXml()
            ' The reader must be closed before @RETURN_VALUE is read, because output and
            ' return parameters are filled only once the reader is closed.
            reader.Close()

            ' Read output parameter from the command
            returnValue = data.cmdGetBook.Parameters(PARAMETER_RETURN_VALUE).Value

            ' If successful, read the rest of output parameters
            If returnValue = RETURN_SUCCESS Then
                ' volumeId is written only on success, so it keeps the caller's value
                ' otherwise.
                volumeId = data.cmdGetBook.Parameters(PARAMETER_VOLUME_ID).Value
            End If
        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing

        Return resultsXML
    End Function

    ' Return the title collection
    Public Function GetCollection(ByRef returnValue As Integer) As String
        ' Starts empty, so any failure before ReadOuterXml returns an empty string.
        Dim resultsXML As String = String.Empty
        Dim data As New DataAccess
        Dim reader As Xml.XmlReader

        ' Declare the ouput parameters
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' If no error occurs, read XML from the query and closer the reader
            reader = data.cmdGetCollection.ExecuteXmlReader()
            reader.MoveToContent()
            resultsXML = reader.ReadOuterXml()
            ' The reader is closed before @RETURN_VALUE is read, because return parameters are
            ' filled only after that.
            reader.Close()

            ' Read output parameter from the command
            returnValue = data.cmdGetCollection.Parameters(PARAMETER_RETURN_VALUE).Value
        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing

        Return resultsXML
    End Function

    ' Return the patron given the patron's id
    Public Function GetPatron(ByVal patronId As Integer, ByRef returnValue As Integer) As String
        ' Starts empty, so any failure before ReadOuterXml returns an empty string.
        Dim resultsXML As String = String.Empty
        Dim data As New DataAccess
        Dim reader As Xml.XmlReader

        ' Declare the ouput parameters
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdGetPatron.Parameters(PARAMETER_PATRON_ID).Value = patronId

            ' If no error occurs, read XML from the stored proc and closer the reader
            reader = data.cmdGetPatron.ExecuteXmlReader()

            ' Move reader to the content
            reader.MoveToContent()
            ' MoveToContent has moved past the declaration, so this returns the first element
            ' with its children.
            resultsXML = reader.ReadOuterXml()

            ' Close the reader
            reader.Close()

            ' Read output parameter from the command
            returnValue = data.cmdGetPatron.Parameters(PARAMETER_RETURN_VALUE).Value
        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing

        Return resultsXML
    End Function

    ' Return the patron id of the given patron name
    Public Function GetPatronId(ByVal patronName As String, ByRef returnValue As Integer) As Integer
        ' DEFAULT_PATRON_ID (0) is returned whenever returnValue is not RETURN_SUCCESS,
        ' including after an exception. Check returnValue rather than treating 0 as an id.
        Dim patronId As Integer = DEFAULT_PATRON_ID
        Dim rowsAffected As Integer
        Dim data As New DataAccess

        ' Declare the ouput parameters
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdGetPatronId.Parameters(PARAMETER_NAME).Value = patronName

            ' Execute query
            rowsAffected = data.cmdGetPatronId.ExecuteNonQuery()

            ' Read output parameters
            returnValue = data.cmdGetPatronId.Parameters(PARAMETER_RETURN_VALUE).Value

            ' If successful, read the rest of output parameters
            If returnValue = RETURN_SUCCESS Then
                ' This procedure returns the id through @Id, not @PatronId.
                patronId = data.cmdGetPatronId.Parameters(PARAMETER_ID).Value
            End If

        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing

        Return patronId

    End Function

    ' Return all the books (checked-out and reservation status) for a given patron
    Public Function GetPatronBooks(ByVal patronId As Integer, ByRef returnValue As Integer) As String
        ' Starts empty, so any failure before ReadOuterXml returns an empty string.
        Dim resultsXML As String = String.Empty
        Dim data As New DataAccess
        Dim reader As Xml.XmlReader

        ' Declare the ouput parameters
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdGetPatronBooks.Parameters(PARAMETER_PATRON_ID).Value = patronId

            ' If no error occurs, read XML from the query and closer the reader
            reader = data.cmdGetPatronBooks.ExecuteXmlReader()
            reader.MoveToContent()
            resultsXML = reader.ReadOuterXml()
            ' The reader is closed before @RETURN_VALUE is read, because return parameters are
            ' filled only after that.
            reader.Close()

            ' Read output parameter from the command
            returnValue = data.cmdGetPatronBooks.Parameters(PARAMETER_RETURN_VALUE).Value
        Catch ex As Exception
            ' Nothing to do
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing

        Return resultsXML
    End Function

    'Insert a new patron
    Public Sub InsertPatron(ByVal patronName As String, ByVal patronEmail As String, _
      ByRef patronId As Integer, ByRef returnValue As Integer)

        ' For output parameters
        Dim rowsAffected As Integer
        Dim data As New DataAccess

        ' Stays at 2001 if Open or ExecuteNonQuery throws.
        returnValue = ERROR_CONNECTION_TROUBLE

        Try

            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdInsertPatron.Parameters(PARAMETER_NAME).Value = patronName
            data.cmdInsertPatron.Parameters(PARAMETER_EMAIL).Value = patronEmail

            ' Execute query
            rowsAffected = data.cmdInsertPatron.ExecuteNonQuery()

            ' Read output parameters
            returnValue = data.cmdInsertPatron.Parameters(PARAMETER_RETURN_VALUE).Value

            ' If successful, read the rest of output parameters
            If returnValue = RETURN_SUCCESS Then
                ' patronId is written only on success, so it keeps the caller's value
                ' otherwise.
                patronId = data.cmdInsertPatron.Parameters(PARAMETER_PATRON_ID).Value
            End If
        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing
    End Sub

    ' Reserve a book for the patron
    Public Sub ReserveBook(ByVal patronId As Integer, ByVal titleId As Integer, ByRef returnValue As Integer)

        ' For output parameters
        Dim rowsAffected As Integer
        Dim data As New DataAccess

        ' Stays at 2001 if Open or ExecuteNonQuery throws. Otherwise it holds the procedure's
        ' own return code.
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdReserveBook.Parameters(PARAMETER_PATRON_ID).Value = patronId
            data.cmdReserveBook.Parameters(PARAMETER_TITLE_ID).Value = titleId

            ' Execute query
            rowsAffected = data.cmdReserveBook.ExecuteNonQuery()

            ' Read output parameters
            returnValue = data.cmdReserveBook.Parameters(PARAMETER_RETURN_VALUE).Value
        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing
    End Sub

    ' Update patron's email
    Public Sub UpdateEmail(ByVal patronId As Integer, ByVal patronEmail As String, ByRef returnValue As Integer)

        ' For output parameters
        Dim rowsAffected As Integer
        Dim data As New DataAccess

        ' Stays at 2001 if Open or ExecuteNonQuery throws. Otherwise it holds the procedure's
        ' own return code.
        returnValue = ERROR_CONNECTION_TROUBLE

        Try
            ' Open database connection
            data.dbConnection.Open()

            ' Set input parameters
            data.cmdUpdateEmail.Parameters(PARAMETER_PATRON_ID).Value = patronId
            data.cmdUpdateEmail.Parameters(PARAMETER_EMAIL).Value = patronEmail

            ' Execute query
            rowsAffected = data.cmdUpdateEmail.ExecuteNonQuery()

            ' Read output parameters
            returnValue = data.cmdUpdateEmail.Parameters(PARAMETER_RETURN_VALUE).Value
        Catch ex As Exception
        Finally
            ' Close the connection
            data.dbConnection.Close()
        End Try

        data = Nothing
    End Sub

End Class
