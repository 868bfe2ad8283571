''' <summary>
''' Business logic Constants
''' </summary>
Module Constants

    ' Return Codes
    Public RETURN_SUCCESS As Integer = 0
    Public RETURN_DUPLICATE_PATRON_NAME As Integer = 1001
    Public RETURN_INVALID_PATRON_ID As Integer = 1002
    Public RETURN_INVALID_BOOK_ID As Integer = 1003
    Public RETURN_INVALID_VOLUME_ID As Integer = 1004
    Public RETURN_UNKNOWN_PATRON_NAME As Integer = 1005
    Public ERROR_CONNECTION_TROUBLE As Integer = 2001

    ' Command Parameters
    Public PARAMETER_TITLE_ID As String = "@TitleId"
    ''' <summary>
    ''' Keys into the DataAccess commands' Parameters collections, so each must match a name those
    ''' commands define.
    ''' </summary>
    Public PARAMETER_VOLUME_ID As String = "@VolumeId"
    Public PARAMETER_EMAIL As String = "@Email"
    Public PARAMETER_HOLD_ID As String = "@HoldId"
    Public PARAMETER_ID As String = "@Id"
    Public PARAMETER_LOAN_ID As String = "@LoanId"
    Public PARAMETER_NAME As String = "@Name"
    Public PARAMETER_PATRON_ID As String = "@PatronId"
    Public PARAMETER_RETURN_VALUE As String = "@RETURN_VALUE"
    Public PARAMETER_TITLE As String = "@Title"

    ' Default output values
    Public DEFAULT_HOLD_ID As Integer = 0
    ''' <summary>
    ''' Results that CheckIn and GetPatronId hold when the return code is not success.
    ''' </summary>
    Public DEFAULT_PATRON_ID As Integer = 0
    Public DEFAULT_VOLUME_ID As Integer = 0
    Public DEFAULT_TITLE As String = ""

End Module
