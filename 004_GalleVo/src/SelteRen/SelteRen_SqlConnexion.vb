' Runs MySQL queries over a connection string built once in the constructor. Each call opens its
' own connection, executes the query and closes it. The Read methods collect one named column from
' every row into a typed list and report failures by appending text to a ByRef message rather than
' throwing. WriteDataBase returns the affected row count and can show a message box on failure.
' All error texts end with a hint naming the server from DB_Path.
Imports MySql.Data.MySqlClient

Namespace SelteRen
Public Class SelteRen_SqlConnexion
    Public Property DB_Path As String
    Private ReadOnly Property MessageFirewallWhiteList As String
        Get
            Return vbCrLf & "Check your firewall and whitelist """ & DB_Path & """"
        End Get
    End Property

    Public Property ConnexionSql As String

    ''' <summary>
    ''' The values are inserted into the connection string as given. Connection Timeout is 20
    ''' seconds and limits only opening the connection.
    ''' </summary>
    Public Sub New(DB_Name As String, DB_Path As String, DB_UserID As String, DB_Password As String)
        Me.DB_Path = DB_Path
        ConnexionSql = String.Format("Database={0};Data Source={1};User Id={2};Password={3};Connection Timeout=20",
                                     DB_Name, DB_Path, DB_UserID, DB_Password)
    End Sub
    ''' <summary>
    ''' Unlike the Bool and Date variants, this does not reset ErrorMessage, so errors from
    ''' successive calls accumulate. SqlTimeout is the command timeout in seconds. Rows read before
    ''' a failure stay in the returned list.
    ''' </summary>
    Public Function ReadDataBase(query As String, ColumnName As String, ByRef ErrorMessage As String, Optional SqlTimeout As Integer = 3000) As List(Of String)
        Dim Result As New List(Of String)
        Try
            Using myConnexionSql As New MySqlConnection(ConnexionSql)
                Dim myCommand As New MySqlCommand(query, myConnexionSql) With {.CommandTimeout = SqlTimeout}
                myConnexionSql.Open()
                Using reader As MySqlDataReader = myCommand.ExecuteReader()
                    While reader.Read()
                        ' A NULL or non-convertible value in ColumnName throws. The exception is
                        ' caught, and the read stops at that row.
                        Result.Add(reader.GetString(ColumnName))
                    End While
                    reader.Close()
                End Using
                myConnexionSql.Close()
            End Using
        Catch ex As Exception
            ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabase(): " & ex.Message & MessageFirewallWhiteList
        End Try
        Return Result
    End Function

    Public Function ReadDataBaseBool(query As String, ColumnName As String, ByRef ErrorMessage As String) As List(Of Boolean)
        ' The message is cleared first, so after a failure it starts with a line break, because
        ' Nothing concatenated with a string gives the string.
        ErrorMessage = Nothing
        Dim Result As New List(Of Boolean)
        Try
            Using myConnexionSql As New MySqlConnection(ConnexionSql)
                Dim myCommand As New MySqlCommand(query, myConnexionSql)
                myConnexionSql.Open()
                Using reader As MySqlDataReader = myCommand.ExecuteReader()
                    While reader.Read()
                        Result.Add(reader.GetBoolean(ColumnName))
                    End While
                    reader.Close()
                End Using
                myConnexionSql.Close()
            End Using
        Catch ex As Exception
            ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabaseBool(): " & ex.Message & MessageFirewallWhiteList
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Follows the same pattern as ReadDataBaseBool, but reads each value with GetDateTime.
    ''' </summary>
    Public Function ReadDataBaseDate(query As String, ColumnName As String, ByRef ErrorMessage As String) As List(Of Date)
        ErrorMessage = Nothing
        Dim Result As New List(Of Date)
        Try
            Using myConnexionSql As New MySqlConnection(ConnexionSql)
                Dim myCommand As New MySqlCommand(query, myConnexionSql)
                myConnexionSql.Open()
                Using reader As MySqlDataReader = myCommand.ExecuteReader()
                    While reader.Read()
                        Result.Add(reader.GetDateTime(ColumnName))
                    End While
                    reader.Close()
                End Using
                myConnexionSql.Close()
            End Using
        Catch ex As Exception
            ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabaseDate(): " & ex.Message & MessageFirewallWhiteList
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the ExecuteNonQuery count. On failure it returns Nothing, which is 0 for Integer, so
    ''' a failed write looks the same as one that affected no rows.
    ''' </summary>
    Public Function WriteDataBase(query As String, Silent As Boolean) As Integer
        Try
            Using myConnexionSql As New MySqlConnection(ConnexionSql)
                Dim myCommand As New MySqlCommand(query, myConnexionSql)
                myConnexionSql.Open()
                Dim Result As Integer = myCommand.ExecuteNonQuery()
                myConnexionSql.Close()
                Return Result
            End Using
        Catch ex As Exception
            If Not Silent Then
                MsgBox(ex.Message, vbOKOnly + vbMsgBoxSetForeground + vbCritical, "Error with SQL function WriteDataBase()" & MessageFirewallWhiteList)
            End If
        End Try
        Return Nothing
    End Function
End Class
End Namespace
