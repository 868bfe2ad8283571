''' <summary>
''' Validation rules of the pages' forms, and the links between the pages. The maximum lengths are
''' those of the procedures' NVarChar(100) parameters.
''' </summary>
Public Module Constants

    Public Const MINIMUM_LENGTH_NAME As Integer = 2
    Public Const MAXIMUM_LENGTH_NAME As Integer = 100
    Public Const MINIMUM_LENGTH_EMAIL As Integer = 6
    Public Const MAXIMUM_LENGTH_EMAIL As Integer = 100

    Public Function ValidateMinimumLengthName(ByVal sName As String) As Boolean
        Return Len(sName) >= MINIMUM_LENGTH_NAME
    End Function

    Public Function ValidateMaximumLengthName(ByVal sName As String) As Boolean
        Return Len(sName) <= MAXIMUM_LENGTH_NAME
    End Function

    Public Function ValidateMinimumLengthEmail(ByVal sEmail As String) As Boolean
        Return Len(sEmail) >= MINIMUM_LENGTH_EMAIL
    End Function

    Public Function ValidateMaximumLengthEmail(ByVal sEmail As String) As Boolean
        Return Len(sEmail) <= MAXIMUM_LENGTH_EMAIL
    End Function

    'An e-mail is well formed when it has an @ with a period after it
    Public Function ValidateEmailFormatting(ByVal sEmail As String) As Boolean
        Dim iAt As Integer = InStr(sEmail, "@")
        Return iAt > 0 AndAlso InStr(iAt + 1, sEmail, ".") > 0
    End Function

    'Link to a page with one query string value, such as Checkin.aspx?vid=7
    Public Function BuildQueryString(ByVal sPage As String, ByVal sKey As String, ByVal sValue As String) As String
        Return sPage & "?" & sKey & "=" & Uri.EscapeDataString(sValue)
    End Function

End Module
