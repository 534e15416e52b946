' Stand-in for the maker's Miridor.Common module (it cannot be had): the members the add-in calls.
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Miridor.Common
    Public Class Helper
        ''' <summary>
        ''' The connection string of the database that avo.ini selects with DataBase=, built as the add-in's
        ''' ConfigParser.IsServerAvailable builds its own.
        ''' </summary>
        Public ReadOnly Property ConnectionString As String
            Get
                Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                Dim selected As String = Nothing
                Dim section As String = Nothing
                Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line In File.ReadAllLines(Path.Combine(folder, "Top System", "Miridor", "avo.ini"))
                    Dim text As String = line.Trim()
                    If text.StartsWith("[") Then
                        ' As in ConfigParser, only [Database...] sections hold settings; other sections do not.
                        section = If(text.StartsWith("[Database"), text.Trim("[]".ToCharArray()), Nothing)
                    ElseIf text.Contains("=") Then
                        Dim key As String = text.Substring(0, text.IndexOf("="c)).Trim()
                        Dim value As String = text.Substring(text.IndexOf("="c) + 1).Trim()
                        If section Is Nothing AndAlso key = "DataBase" Then
                            selected = value
                        ElseIf section IsNot Nothing Then
                            values(section & "." & key) = value
                        End If
                    End If
                Next
                Dim read = Function(key As String) If(values.ContainsKey(selected & "." & key), values(selected & "." & key), "")
                If read("IntegratedLogin") = "1" Then
                    Return $"Server={read("ServerName")};Database={read("Database")};Integrated Security=True;Connection Timeout=30"
                End If
                Dim logId As String = read("LogId")
                If logId = "" Then logId = "av" & Environment.UserName
                Dim logPass As String = read("LogPass")
                If logPass = "" Then logPass = "<DEFAULT_DB_PASSWORD>"
                Return $"Server={read("ServerName")};Database={read("Database")};User Id={logId};Password={logPass};Connection Timeout=30"
            End Get
        End Property
    End Class
End Namespace

Namespace Miridor.Common.Library
    Public Class CabinetParamHelper
        ''' <summary>Reads a cabinet parameter through [dbo].[sp_CabinetParam]; NULL gives defaultValue.</summary>
        Public Shared Function GetParam(Of T)(ByVal db As Database, ByVal appModule As String, ByVal code As String, ByVal defaultValue As T) As T
            Dim command = db.GetStoredProcCommand("[dbo].[sp_CabinetParam]")
            db.AddInParameter(command, "@cModule", DbType.String, appModule)
            db.AddInParameter(command, "@cCode", DbType.String, code)
            Dim value As Object = db.ExecuteScalar(command)
            If value Is Nothing OrElse IsDBNull(value) Then
                Return defaultValue
            End If
            Return CType(Convert.ChangeType(value, GetType(T)), T)
        End Function
    End Class
End Namespace
