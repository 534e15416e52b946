' Reads an INI-style file into database sections and picks the default one named by a DataBase=
' line outside any section. It then tests whether that database's server can be reached. Parsing
' happens in the constructor, so Databases, DefaultDatabase and DefaultServerName are filled
' before any check runs. IsServerAvailable opens and disposes a real SQL connection to the default
' database; IsServerAvailableBis only pings the server name.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.NetworkInformation

Public Class ConfigParser
    Public Property Databases As New List(Of DatabaseConfig)()
    Public Property DefaultDatabase As DatabaseConfig
    Public Property DefaultServerName As String

    Public Sub New(ByVal filePath As String)
        If File.Exists(filePath) Then
            ParseConfig(filePath)
        Else
            ' Callers get this exception directly; Common.ConnectionString lets it propagate.
            Throw New FileNotFoundException($"Le fichier de configuration '{filePath}' n'a pas été trouvé.")
        End If
    End Sub

    Private Sub ParseConfig(ByVal filePath As String)
        Dim lines = File.ReadAllLines(filePath)
        Dim currentDatabase As DatabaseConfig = Nothing
        Dim selectedDatabase As String = Nothing

        For Each line In lines
            If String.IsNullOrWhiteSpace(line) Then
                Continue For
            End If

            ' Any trimmed line starting with "[Database" opens a section, and the enclosing
            ' brackets are trimmed for its name, so "[Database2]" becomes "Database2". The
            ' previous section is stored first.
            If line.Trim().StartsWith("[Database") Then
                If currentDatabase IsNot Nothing Then
                    Databases.Add(currentDatabase)
                End If

                currentDatabase = New DatabaseConfig With {
                    .SectionName = line.Trim().Trim("[]".ToCharArray())
                }
            ElseIf line.Trim().StartsWith("[Settings]") Then
                ' Nouvelle gestion pour la section "Settings"
                If currentDatabase IsNot Nothing Then
                    Databases.Add(currentDatabase)
                    currentDatabase = Nothing
                End If
            ElseIf currentDatabase IsNot Nothing Then
                ' The key ends at the first '=', so a value may contain '='. Keys are
                ' case-insensitive; values are kept as written.
                Dim keyValue = line.Split({"="c}, 2)

                ' Lines without '=' and unknown keys are ignored; a repeated key keeps its last
                ' value.
                If keyValue.Length = 2 Then
                    Dim key = keyValue(0).Trim().ToLower()
                    Dim value = keyValue(1).Trim()

                    Select Case key
                        Case "servername"
                            currentDatabase.ServerName = value

                        Case "database"
                            currentDatabase.Database = value

                        Case "integratedlogin"
                            ' Only the exact trimmed value "1" turns integrated login on; "true"
                            ' leaves it False.
                            currentDatabase.IntegratedLogin = (value = "1")

                        Case "logid"
                            currentDatabase.LogId = value

                        Case "logpass"
                            currentDatabase.LogPass = value
                    End Select
                End If
            Else
                ' This prefix match is case-sensitive and allows no space before '=', and only the
                ' text between the first and second '=' is kept. For example, "DataBase=Database2"
                ' selects "Database2"; a later such line overrides an earlier one.
                If line.Trim().StartsWith("DataBase=") Then
                    selectedDatabase = line.Split("="c)(1).Trim()
                End If
            End If
        Next

        ' The last section has no following header, so it is flushed here.
        If currentDatabase IsNot Nothing Then
            Databases.Add(currentDatabase)
        End If

        ' The name match is exact and case-sensitive. With no selector line or no matching
        ' section, DefaultDatabase is Nothing and DefaultServerName stays unset, so both
        ' availability checks return False.
        DefaultDatabase = Databases.FirstOrDefault(Function(db) db.SectionName = selectedDatabase)

        If DefaultDatabase IsNot Nothing Then
            DefaultServerName = DefaultDatabase.ServerName
        End If
    End Sub

    Public Function IsServerAvailableBis() As Boolean
        If String.IsNullOrEmpty(DefaultServerName) Then
            Return False
        End If
        Dim ping As New Ping
        Try
            Dim pingReply = ping.Send(DefaultServerName)
            ' Any reply status other than Success, such as a timeout, counts as unavailable.
            If pingReply.Status = IPStatus.Success Then
                Return True
            Else
                Return False
            End If

        Catch ex As PingException
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    Public Function IsServerAvailable(Optional ByVal timeoutMs As Integer = 30000) As Boolean
        If String.IsNullOrEmpty(DefaultServerName) OrElse
           DefaultDatabase Is Nothing OrElse
           String.IsNullOrEmpty(DefaultDatabase.Database) Then
            Return False
        End If

        Dim connectionString As String

        ' With SQL login, an empty LogId becomes "av" plus the Windows user name, so user "jdoe"
        ' logs in as "avjdoe". An empty LogPass uses a fixed fallback value.
        If DefaultDatabase.IntegratedLogin Then
            connectionString = $"Server={DefaultServerName};Database={DefaultDatabase.Database};Integrated Security=True;Connection Timeout=30"
        Else
            Dim userName = Environment.UserName
            Dim logId = If(Not String.IsNullOrEmpty(DefaultDatabase.LogId), DefaultDatabase.LogId, "av" & userName)
            Dim logPass = If(Not String.IsNullOrEmpty(DefaultDatabase.LogPass), DefaultDatabase.LogPass, "<DEFAULT_DB_PASSWORD>")
            connectionString = $"Server={DefaultServerName};Database={DefaultDatabase.Database};User Id={logId};Password={logPass};Connection Timeout=30"
        End If

        Dim connection As SqlConnection = Nothing

        ' The wait is bounded by the 30-second Connection Timeout in the string. Only SqlException
        ' maps to False; other exceptions propagate. Finally disposes the connection on both
        ' outcomes, including the True return.
        Try
            connection = New SqlConnection(connectionString)
            connection.Open()
            Return True
        Catch ex As SqlException
            Return False
        Finally
            If connection IsNot Nothing Then
                connection.Dispose()
            End If
        End Try
    End Function
End Class
