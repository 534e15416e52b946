Imports Miridor.Addins.PowerPoint

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The SQL Server stand-in that the tests start, and the avo.ini that points the add-in at it.</summary>
Public Module StandIn
    Public Const Server As String = "127.0.0.1,14331"
    Public Const ClosedServer As String = "127.0.0.1,14339"
    Private started As Boolean

    Public Sub StartSqlServer()
        If started Then Return
        Call New SqlServerStandIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.tsv")).Start(14331)
        started = True
    End Sub

    Public Function AvoIni(ByVal serverName As String, Optional ByVal database As String = "MiridorTest", Optional ByVal integratedLogin As String = "0") As String
        Return String.Join(vbLf, "DataBase=Database1", "[Database1]", "ServerName=" & serverName, "Database=" & database,
                           "IntegratedLogin=" & integratedLogin, "LogId=test", "LogPass=test", "")
    End Function

    Public Function Parse(ByVal ini As String) As ConfigParser
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, ini)
        Return New ConfigParser(file)
    End Function

    ''' <summary>Writes avo.ini where ThisAddIn and Common read it (under Mono: /usr/share/Top System/Miridor).</summary>
    Public Sub InstallAvoIni(ByVal serverName As String)
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Top System", "Miridor")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "avo.ini"), AvoIni(serverName))
    End Sub
End Module
