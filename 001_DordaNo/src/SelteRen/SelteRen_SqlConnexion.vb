' Runs MySQL queries against the database described in the constructor. Each call builds its own
' connection from ConnexionSql, runs one command and closes. The three read methods collect a
' single named column from every returned row into a typed list. They report failures by appending
' to a ByRef ErrorMessage rather than throwing. WriteDataBase returns the affected row count, or 0
' after an error, which it can show in a message box.
Imports MySql.Data.MySqlClient

Namespace SelteRen
Public Class SelteRen_SqlConnexion

    Public Property DB_Path As String

    ''' <summary>
    ''' This text is appended to every error message so the user sees which host to allow through
    ''' the firewall.
    ''' </summary>
    Private ReadOnly Property MessageFirewallWhiteList As String
        Get
            Return vbCrLf & "Check your firewall and whitelist """ & DB_Path & """"
        End Get
    End Property


    Public Property ConnexionSql As String

    Sub New(DB_Name As String, DB_Path As String, DB_UserID As String, DB_Password As String)
        Me.DB_Path = DB_Path
        ' Connection Timeout=20 limits only opening the connection, in seconds. Query execution
        ' time is set separately by CommandTimeout.
        ConnexionSql = $"Database={DB_Name};Data Source={DB_Path};User Id={DB_UserID};Password={DB_Password};Connection Timeout=20"
    End Sub

    ''' <summary>
    ''' Unlike the Bool and Date variants, this method appends to ErrorMessage without clearing it
    ''' first. On an error it returns whatever rows were read before the failure.
    ''' </summary>
    Public Function ReadDataBase(query As String, ColumnName As String, ByRef ErrorMessage As String, Optional SqlTimeout As Integer = 3000) As List(Of String)
        Dim ListString As New List(Of String)


        Try
            Using sqlConnexion As New MySqlConnection(ConnexionSql)
                Dim DB_command As New MySqlCommand(query, sqlConnexion)
                ' CommandTimeout is in seconds, so the default 3000 allows a query to run for 50
                ' minutes.
                DB_command.CommandTimeout = SqlTimeout
                sqlConnexion.Open()

                Using DB_reader As MySqlDataReader = DB_command.ExecuteReader()

                    While DB_reader.Read()
                        ' Looking up a column name that is not in the result set throws. The catch
                        ' below handles it, and the list comes back empty.
                        ListString.Add(DB_reader.GetString(ColumnName))
                    End While

                    DB_reader.Close()
                End Using
                sqlConnexion.Close()
            End Using


        Catch ex As Exception
            ' The method name and firewall hint are added to the driver's message so the caller
            ' can show all of it together.
            ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabase(): " & ex.Message & MessageFirewallWhiteList

        End Try

        Return ListString
    End Function

    Public Function ReadDataBaseBool(query As String, ColumnName As String, ByRef ErrorMessage As String) As List(Of Boolean)
        ' ErrorMessage is cleared first, so after the call Nothing means success and any text
        ' means an error occurred.
        ErrorMessage = Nothing

        Dim ListString As New List(Of Boolean)

        Try
            Using sqlConnexion As MySqlConnection = New MySqlConnection(ConnexionSql)
                Dim DB_command As MySqlCommand = New MySqlCommand(query, sqlConnexion)

                sqlConnexion.Open()
                Using DB_reader As MySqlDataReader = DB_command.ExecuteReader()


                    While DB_reader.Read()
                        ListString.Add(DB_reader.GetBoolean(ColumnName))
                    End While

                    DB_reader.Close()
                End Using
                sqlConnexion.Close()
            End Using


        Catch ex As Exception
            ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabaseBool(): " & ex.Message & MessageFirewallWhiteList

        End Try

        Return ListString
    End Function

    Public Function ReadDataBaseDate(query As String, ColumnName As String, ByRef ErrorMessage As String) As List(Of Date)
        ' As in ReadDataBaseBool, ErrorMessage is reset, and it is set again only by the catch
        ' below.
        ErrorMessage = Nothing

        Dim ListString As New List(Of Date)

        Try
            Using sqlConnexion As MySqlConnection = New MySqlConnection(ConnexionSql)
                Dim DB_command As MySqlCommand = New MySqlCommand(query, sqlConnexion)

                sqlConnexion.Open()
                Using DB_reader As MySqlDataReader = DB_command.ExecuteReader()


                    While DB_reader.Read()
                        ListString.Add(DB_reader.GetDateTime(ColumnName))
                    End While

                    DB_reader.Close()
                End Using
                sqlConnexion.Close()
            End Using


        Catch ex As Exception
            ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabaseDate(): " & ex.Message & MessageFirewallWhiteList

        End Try

        Return ListString
    End Function

    ''' <summary>
    ''' Returns the number of rows the statement affected. For example, an UPDATE that changes three
    ''' rows returns 3.
    ''' </summary>
    Public Function WriteDataBase(query As String, Silent As Boolean) As Integer
        Try
            Dim nb_of_line As Integer = 0
            Using sqlConnexion As MySqlConnection = New MySqlConnection(ConnexionSql)
                Dim DB_command As MySqlCommand = New MySqlCommand(query, sqlConnexion)
                sqlConnexion.Open()
                nb_of_line = DB_command.ExecuteNonQuery()
                sqlConnexion.Close()
                Return nb_of_line
            End Using

        Catch ex As Exception
            ' Unless Silent, the error is shown in a message box.
            If Not Silent Then MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "Error with SQL function WriteDataBase()" & MessageFirewallWhiteList)

        End Try

        ' Reached only after an exception. A failed write therefore also returns 0, the same as a
        ' statement that matched no rows.
        Return 0
    End Function

End Class
End Namespace
