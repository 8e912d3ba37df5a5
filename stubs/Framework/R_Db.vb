' Stand-in for the company framework's R_BackEnd.R_Db, which is not to be had here. It hands on to
' Microsoft.Data.Sqlite: an SQLite file stands in for the company's SQL Server, so the T-SQL that
' SQLite lacks ((NOLOCK) table hints, GETDATE()) is put in SQLite's words before a query runs.
Namespace R_BackEnd

    Public Class R_Db

        ''' <summary>Opens the App.config connection of that name; "" is DefaultConnection.</summary>
        Public Function GetConnection(pcName As String) As DbConnection
            If pcName = "" Then pcName = "DefaultConnection"
            Dim loConn As New SqliteConnection(Configuration.ConfigurationManager.ConnectionStrings(pcName).ConnectionString)
            loConn.Open()
            Return loConn
        End Function

        ''' <summary>Runs the query and fills one T a row, each property from the column of its name.</summary>
        Public Function SqlExecObjectQuery(Of T As New)(pcQuery As String, poConn As DbConnection, plCloseConn As Boolean) As List(Of T)
            Dim loResult As New List(Of T)
            Using loReader = CreateCommand(pcQuery, poConn).ExecuteReader()
                While loReader.Read()
                    Dim loRow As New T
                    For lnColumn = 0 To loReader.FieldCount - 1
                        Dim loProperty = GetType(T).GetProperty(loReader.GetName(lnColumn))
                        If loProperty IsNot Nothing AndAlso Not loReader.IsDBNull(lnColumn) Then
                            loProperty.SetValue(loRow, Convert.ChangeType(loReader.GetValue(lnColumn), loProperty.PropertyType))
                        End If
                    Next
                    loResult.Add(loRow)
                End While
            End Using
            If plCloseConn Then poConn.Close()
            Return loResult
        End Function

        ''' <summary>Runs a statement, waiting at most pnTimeout seconds for a lock (0: no limit).</summary>
        Public Function SqlExecNonQuery(pcQuery As String, poConn As DbConnection, plCloseConn As Boolean, pnTimeout As Integer) As Integer
            Dim loCommand = CreateCommand(pcQuery, poConn)
            loCommand.CommandTimeout = pnTimeout
            Dim lnRows = loCommand.ExecuteNonQuery()
            If plCloseConn Then poConn.Close()
            Return lnRows
        End Function

        Private Function CreateCommand(pcQuery As String, poConn As DbConnection) As DbCommand
            Dim loCommand = poConn.CreateCommand()
            loCommand.CommandText = Regex.Replace(Regex.Replace(pcQuery, "\(\s*NOLOCK\s*\)", " ", RegexOptions.IgnoreCase),
                                                  "GETDATE\(\)", "datetime('now', 'localtime')", RegexOptions.IgnoreCase)
            Return loCommand
        End Function

    End Class

End Namespace
