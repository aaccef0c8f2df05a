' Stand-in for the application server client: runs the program's requests on the stand-in
' database (MariaDB in its Oracle mode) whose connection string the config names ServerAddress.
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace TMS.GUI.LogixConnector
    Public Class UIProxy
        Private Shared serverAddress As String

        Public Shared Sub SetServerAddress()
            serverAddress = ConfigurationManager.AppSettings("ServerAddress")
        End Sub

        Private Shared Function Open() As MySqlConnection
            Dim conn As New MySqlConnection(serverAddress)
            conn.Open()
            Return conn
        End Function

        Public Shared Function ExecuteQuery(ByVal bizName As String, ByVal methodName As String, ByVal args As Object()) As DataSet
            Dim ds As New DataSet()
            Using conn = Open(), adapter As New MySqlDataAdapter(CStr(args(0)), conn)
                adapter.Fill(ds)
            End Using
            Return ds
        End Function

        Public Shared Function GetDataSet(ByVal tableName As String, ByVal where As String) As DataSet
            Dim ds = ExecuteQuery("CommonBiz", "GetDataBySql", New Object() {"select * from " & tableName & " where 1=1" & where})
            ds.Tables(0).TableName = tableName
            Return ds
        End Function

        ' Oracle takes a table alias in "INSERT INTO table alias(...)", MariaDB does not: it is dropped.
        Public Shared Sub ExeSql(ByVal sql As String)
            sql = Regex.Replace(sql, "^(\s*INSERT\s+INTO\s+\w+)\s+COLUMNS\s*\(", "$1 (", RegexOptions.IgnoreCase)
            Using conn = Open(), cmd As New MySqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function Scalar(ByVal sql As String) As Object
            Using conn = Open(), cmd As New MySqlCommand(sql, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Shared Function GetSingleValBySQL(ByVal sql As String) As String
            Dim value = Scalar(sql)
            Return If(value Is Nothing, "", value.ToString())
        End Function

        Public Shared Function GetPKID() As Long
            Return CLng(Scalar("select nextval(PK_ID)"))
        End Function

        Public Shared Function GetAppServerDateTime() As DateTime
            Return CDate(Scalar("select sysdate()"))
        End Function

        ' Saves each table into the database table of its name in one transaction: modified rows by
        ' primary key, added rows inserted, columns that the database table lacks left out.
        Public Shared Function UpdateDataSet(ByVal ds As DataSet) As Boolean
            Using conn = Open(), tx = conn.BeginTransaction()
                Try
                    For Each table As DataTable In ds.Tables
                        SaveTable(table, conn, tx)
                    Next
                    tx.Commit()
                    Return True
                Catch ex As MySqlException
                    tx.Rollback()
                    Return False
                End Try
            End Using
        End Function

        Private Shared Sub SaveTable(ByVal table As DataTable, ByVal conn As MySqlConnection, ByVal tx As MySqlTransaction)
            Dim columns As New List(Of String), keys As New List(Of String)
            Using cmd As New MySqlCommand("select COLUMN_NAME, COLUMN_KEY from information_schema.COLUMNS where TABLE_SCHEMA = database() and TABLE_NAME = lower(@table)", conn, tx)
                cmd.Parameters.AddWithValue("@table", table.TableName)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        If Not table.Columns.Contains(reader.GetString(0)) Then Continue While
                        If reader.GetString(1) = "PRI" Then keys.Add(reader.GetString(0)) Else columns.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            For Each row As DataRow In table.Rows
                Using cmd As New MySqlCommand("", conn, tx)
                    If row.RowState = DataRowState.Added Then
                        Dim all = keys.Concat(columns).ToList()
                        cmd.CommandText = "insert into " & table.TableName & " (" & String.Join(", ", all) & ") values (" &
                            String.Join(", ", all.Select(Function(c, i) "@v" & i)) & ")"
                        For i = 0 To all.Count - 1
                            cmd.Parameters.AddWithValue("@v" & i, row(all(i)))
                        Next
                    ElseIf row.RowState = DataRowState.Modified Then
                        cmd.CommandText = "update " & table.TableName & " set " & String.Join(", ", columns.Select(Function(c, i) c & " = @v" & i)) &
                            " where " & String.Join(" and ", keys.Select(Function(k, i) k & " = @k" & i))
                        For i = 0 To columns.Count - 1
                            cmd.Parameters.AddWithValue("@v" & i, row(columns(i)))
                        Next
                        For i = 0 To keys.Count - 1
                            cmd.Parameters.AddWithValue("@k" & i, row(keys(i), DataRowVersion.Original))
                        Next
                    Else
                        Continue For
                    End If
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub
    End Class
End Namespace
