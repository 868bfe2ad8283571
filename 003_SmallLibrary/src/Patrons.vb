''' <summary>
''' Typed dataset of GetPatron's XML (namespace http://tempuri.org/GetPatron.xsd): the Patron table
''' with the column that the pages read.
''' </summary>
Public Class Patrons
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Patron is built with the dataset and added to Tables in the constructor.
    ''' </summary>
    Public ReadOnly Patron As New PatronDataTable

    Public Sub New()
        DataSetName = "Patrons"
        ' This has to equal the namespace in GetPatron's XML for ReadXml to fill Patron.
        Me.Namespace = "http://tempuri.org/GetPatron.xsd"
        Tables.Add(Patron)
    End Sub

    Public Class PatronDataTable
        Inherits System.Data.DataTable

        Public Sub New()
            MyBase.New("Patron")
            ' Email is the only column, and it is kept as a String.
            Columns.Add("Email")
        End Sub

        Protected Overrides Function GetRowType() As System.Type
            Return GetType(PatronRow)
        End Function

        ''' <summary>
        ''' Every row of this table is built as a PatronRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            Return New PatronRow(builder)
        End Function
    End Class

    Public Class PatronRow
        Inherits System.Data.DataRow

        Friend Sub New(ByVal builder As System.Data.DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property Email() As String
            Get
                ' CStr throws on DBNull when a patron has no Email value.
                Return CStr(Me("Email"))
            End Get
        End Property
    End Class

End Class
