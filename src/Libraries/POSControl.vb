Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    ''' <summary>
    ''' Data access of the application: opens connections to the database named in web.config
    ''' and runs SQL on them. Values in SQL written here are given as @p0, @p1, ... parameters.
    ''' </summary>
    Public Class CDBUtil
        ''' <summary>
        ''' The connection string named POSConnection in the configuration; both EstablishConnection
        ''' overloads start from it.
        ''' </summary>
        Private Shared ReadOnly Property BaseConnectionString() As String
            Get
                Return ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Returns a connection that is already open; the caller owns it and must close it, as the
        ''' pick-list page does on unload.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(BaseConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Function EstablishConnection(ByVal server As String, ByVal database As String) As MySqlConnection
            ' Keeps every other setting of the base string, such as the credentials, and replaces
            ' only the server and the database.
            Dim builder As New MySqlConnectionStringBuilder(BaseConnectionString)
            builder.Server = server
            builder.Database = database
            Dim cnn As New MySqlConnection(builder.ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using adapter As New MySqlDataAdapter(NewCommand(sql, cnn, values))
                ' Fill on an open connection leaves it open, so the same connection can serve
                ' further queries.
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            Using cmd As MySqlCommand = NewCommand(sql, cnn, values)
                ' Returns the number of affected rows, which is 0 when nothing matched.
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn)
            ' values(i) is bound as @pi, so the SQL must name its parameters @p0, @p1 and so on in
            ' that order. One name may appear several times in the text, as @p0 does in the
            ' material search.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function
    End Class

    Public Class FormatClass
        ''' <summary>
        ''' These defaults are used when the settings table has no row for the language.
        ''' </summary>
        Public Property CurrencyFormat As String = "#,##0.00"
        Public Property MaterialQtyFormat As String = "#,##0.00"
    End Class

    Public Class UtilityFunction
        ''' <summary>Fills the number formats of a language from the settings table.</summary>
        Public Sub FormatParam(ByRef format As FormatClass, ByVal langID As Integer, ByVal cnn As MySqlConnection)
            ' KeyID is the language ID. PropertyID 1 sets the currency format and 2 sets the
            ' quantity format; other IDs are ignored.
            Dim table As DataTable = New CDBUtil().List("SELECT PropertyID, PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID=1 AND KeyID=@p0", cnn, langID)
            For Each row As DataRow In table.Rows
                Select Case CInt(row("PropertyID"))
                    Case 1
                        format.CurrencyFormat = CStr(row("PropertyValue"))
                    Case 2
                        format.MaterialQtyFormat = CStr(row("PropertyValue"))
                End Select
            Next
        End Sub
    End Class

End Namespace
