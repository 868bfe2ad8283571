''' <summary>
''' Typed dataset of GetPatronTitles's XML (namespace http://tempuri.org/GetPatronBooks.xsd): the
''' Book table with the columns that the pages read.
''' </summary>
Public Class PatronBooks
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Book is built with the dataset and added to Tables in the constructor, so pages can use this
    ''' field in place of Tables("Book").
    ''' </summary>
    Public ReadOnly Book As New BookDataTable

    Public Sub New()
        DataSetName = "PatronBooks"
        ' ReadXml matches elements to tables by name and namespace, so this has to equal the
        ' namespace in GetPatronTitles's XML.
        Me.Namespace = "http://tempuri.org/GetPatronBooks.xsd"
        Tables.Add(Book)
    End Sub

    Public Class BookDataTable
        Inherits System.Data.DataTable

        Public Sub New()
            MyBase.New("Book")
            ' These columns are added without a type, so each holds a String.
            Columns.Add("Id")
            Columns.Add("Title")
            Columns.Add("Overdue")
        End Sub

        ''' <summary>
        ''' GetRowType and NewRowFromBuilder make every row of this table a BookRow.
        ''' </summary>
        Protected Overrides Function GetRowType() As System.Type
            Return GetType(BookRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) As System.Data.DataRow
            Return New BookRow(builder)
        End Function
    End Class

    Public Class BookRow
        Inherits System.Data.DataRow

        Friend Sub New(ByVal builder As System.Data.DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' CStr throws on DBNull, so a row without a value here fails when it is read.
        ''' </summary>
        Public ReadOnly Property Id() As String
            Get
                Return CStr(Me("Id"))
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                Return CStr(Me("Title"))
            End Get
        End Property

        Public ReadOnly Property Overdue() As String
            Get
                Return CStr(Me("Overdue"))
            End Get
        End Property
    End Class

End Class
