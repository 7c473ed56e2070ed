''' <summary>
''' The only way to the database. An empty ConnectionString and DataEngine mean the program's default
''' database, the connection string "Automation" of its config file; DataEngine "SQLCLIENT" means
''' SQL Server with the given connection string, through the provider that the setting
''' SqlClientProvider names ("System.Data.SqlClient" when it is not set), from DbProviderFactories.
''' </summary>
Public Class datalayer

    Private Function Connect(ConnectionString As String, DataEngine As String, ByRef Factory As DbProviderFactory) As DbConnection
        Dim Provider As String = If(ConfigurationManager.AppSettings("SqlClientProvider"), "System.Data.SqlClient")
        If ConnectionString.Trim().Length = 0 AndAlso DataEngine.Trim().Length = 0 Then
            Dim Setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Automation")
            ConnectionString = Setting.ConnectionString
            Provider = Setting.ProviderName
        End If
        Factory = DbProviderFactories.GetFactory(Provider)
        Dim Connection As DbConnection = Factory.CreateConnection()
        Connection.ConnectionString = ConnectionString
        Connection.Open()
        Return Connection
    End Function

    ''' <summary>Values holds the parameters of the statement by name ("@Id").</summary>
    Private Function Command(Connection As DbConnection, SQL As String, Values As Dictionary(Of String, Object)) As DbCommand
        Dim Cmd As DbCommand = Connection.CreateCommand()
        Cmd.CommandText = SQL
        If Values IsNot Nothing Then
            For Each Value As KeyValuePair(Of String, Object) In Values
                Dim Parameter As DbParameter = Cmd.CreateParameter()
                Parameter.ParameterName = Value.Key
                Parameter.Value = If(Value.Value, DBNull.Value)
                Cmd.Parameters.Add(Parameter)
            Next
        End If
        Return Cmd
    End Function

    ''' <summary>True when the statement ran. img, when given, is the value of @img.</summary>
    Public Function ExecuteNonQuery(SQL As String, Optional img As Byte() = Nothing, Optional ConnectionString As String = "", Optional DataEngine As String = "", Optional Values As Dictionary(Of String, Object) = Nothing) As Boolean
        Try
            If img IsNot Nothing Then
                Values = If(Values, New Dictionary(Of String, Object))
                Values("@img") = img
            End If
            Using Connection As DbConnection = Connect(ConnectionString, DataEngine, Nothing)
                Command(Connection, SQL, Values).ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The rows, typed as the database gives them; no rows when the statement fails.</summary>
    Public Function ReadDataTable(SQL As String, Optional ConnectionString As String = "", Optional DataEngine As String = "", Optional Values As Dictionary(Of String, Object) = Nothing) As DataTable
        Dim Table As New DataTable()
        Try
            Dim Factory As DbProviderFactory = Nothing
            Using Connection As DbConnection = Connect(ConnectionString, DataEngine, Factory)
                Using Adapter As DbDataAdapter = Factory.CreateDataAdapter()
                    Adapter.SelectCommand = Command(Connection, SQL, Values)
                    Adapter.Fill(Table)
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return Table
    End Function

    ''' <summary>The first column of the first row as text, "" when there is none.</summary>
    Public Function ReadDataCol(SQL As String, ConnectionString As String, DataEngine As String) As String
        Dim Table As DataTable = ReadDataTable(SQL, ConnectionString, DataEngine)
        If Table.Rows.Count = 0 Then Return ""
        Return Table.Rows(0)(0).ToString()
    End Function

    ''' <summary>The quote around the date literals 'yyyy-MM-dd HH:mm:ss'.</summary>
    Public Function dateMark() As String
        Return "'"
    End Function

End Class
