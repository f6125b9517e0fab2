' Stand-in for R_BackEnd.R_Db of the maker's framework, which can't be had here. It runs on SQLite
' (Microsoft.Data.Sqlite) in place of SQL Server; the connection string is read from the environment
' variable R_DB_CONNECTION.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace R_BackEnd

    Public Class R_Db

        Public Function GetConnection(ByVal pcConnectionName As String) As DbConnection
            Dim loConn As New SqliteConnection(Environment.GetEnvironmentVariable("R_DB_CONNECTION"))
            loConn.Open()
            Return loConn
        End Function

        Public Function SqlExecObjectQuery(Of T As New)(ByVal pcQuery As String) As List(Of T)
            Return SqlExecObjectQuery(Of T)(pcQuery, Nothing, True)
        End Function

        ''' <summary>
        ''' Binds {0}, {1}… as parameters with paValues and maps each row into a new T by column name.
        ''' </summary>
        Public Function SqlExecObjectQuery(Of T As New)(ByVal pcQuery As String, ByVal poConn As DbConnection, _
                                                        ByVal plCloseConnection As Boolean, _
                                                        ByVal ParamArray paValues() As Object) As List(Of T)
            Dim loResult As New List(Of T)
            Execute(pcQuery, poConn, plCloseConnection, 0, paValues,
                    Sub(loCmd)
                        Using loReader = loCmd.ExecuteReader()
                            While loReader.Read()
                                Dim loRow As New T
                                For lnCol = 0 To loReader.FieldCount - 1
                                    Dim loProp = GetType(T).GetProperty(loReader.GetName(lnCol))
                                    If loProp IsNot Nothing AndAlso Not loReader.IsDBNull(lnCol) Then
                                        loProp.SetValue(loRow, Convert.ChangeType(loReader.GetValue(lnCol), loProp.PropertyType))
                                    End If
                                Next
                                loResult.Add(loRow)
                            End While
                        End Using
                    End Sub)
            Return loResult
        End Function

        Public Function SqlExecNonQuery(ByVal pcQuery As String, ByVal poConn As DbConnection, _
                                        ByVal plCloseConnection As Boolean, ByVal pnTimeout As Integer) As Integer
            Dim lnRows As Integer
            Execute(pcQuery, poConn, plCloseConnection, pnTimeout, {}, Sub(loCmd) lnRows = loCmd.ExecuteNonQuery())
            Return lnRows
        End Function

        Private Sub Execute(ByVal pcQuery As String, ByVal poConn As DbConnection, ByVal plCloseConnection As Boolean, _
                            ByVal pnTimeout As Integer, ByVal paValues() As Object, ByVal poRun As Action(Of DbCommand))
            Dim loConn = If(poConn, GetConnection(""))
            Try
                Using loCmd = loConn.CreateCommand()
                    loCmd.CommandText = ToSqlite(Regex.Replace(pcQuery, "\{(\d+)\}", "@p$1"))
                    loCmd.CommandTimeout = pnTimeout
                    For lnIdx = 0 To paValues.Length - 1
                        Dim loParam = loCmd.CreateParameter()
                        loParam.ParameterName = "@p" & lnIdx
                        loParam.Value = If(paValues(lnIdx), DBNull.Value)
                        loCmd.Parameters.Add(loParam)
                    Next
                    poRun(loCmd)
                End Using
            Finally
                If plCloseConnection OrElse poConn Is Nothing Then
                    loConn.Close()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Translates the SQL Server forms that R_Sender uses and SQLite lacks: the (nolock) hint, the
        ''' alias NAME=convert(varchar(8), COL, 112) (style 112 is yyyyMMdd) and delete without from.
        ''' </summary>
        Private Shared Function ToSqlite(ByVal pcQuery As String) As String
            Dim lcQuery = Regex.Replace(pcQuery, "\(nolock\)", "", RegexOptions.IgnoreCase)
            lcQuery = Regex.Replace(lcQuery, "(\w+)\s*=\s*convert\(\s*varchar\(8\)\s*,\s*(\w+)\s*,\s*112\s*\)",
                                    "strftime('%Y%m%d', $2) AS $1", RegexOptions.IgnoreCase)
            Return Regex.Replace(lcQuery, "^\s*delete\s+(?!from\b)", "delete from ", RegexOptions.IgnoreCase)
        End Function

    End Class

End Namespace
