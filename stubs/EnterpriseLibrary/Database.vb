' Stand-in for Enterprise Library's data block (no registry serves it): Database and Sql.SqlDatabase with the
' members the add-in calls, doing the real work through the ADO.NET provider that each database names.
Imports System.Data.Common

Namespace Microsoft.Practices.EnterpriseLibrary.Data
    Public MustInherit Class Database
        Private ReadOnly connectionString As String
        Private ReadOnly factory As DbProviderFactory

        Protected Sub New(ByVal connectionString As String, ByVal factory As DbProviderFactory)
            Me.connectionString = connectionString
            Me.factory = factory
        End Sub

        Public Function GetStoredProcCommand(ByVal storedProcedureName As String) As DbCommand
            Dim command As DbCommand = factory.CreateCommand()
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = storedProcedureName
            Return command
        End Function

        ''' <summary>A Nothing value is sent as DBNull.</summary>
        Public Sub AddInParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal value As Object)
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = name
            parameter.DbType = dbType
            parameter.Direction = ParameterDirection.Input
            parameter.Value = If(value, DBNull.Value)
            command.Parameters.Add(parameter)
        End Sub

        ''' <summary>Opens a connection for this command alone and closes it afterwards.</summary>
        Public Function ExecuteScalar(ByVal command As DbCommand) As Object
            Using connection As DbConnection = factory.CreateConnection()
                connection.ConnectionString = connectionString
                connection.Open()
                command.Connection = connection
                Return command.ExecuteScalar()
            End Using
        End Function
    End Class
End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql
    Public Class SqlDatabase
        Inherits Database

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString, Global.System.Data.SqlClient.SqlClientFactory.Instance)
        End Sub
    End Class
End Namespace
