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

    Public Const SettingsKey As String = "HKEY_CURRENT_USER\Software\Top System"

    ''' <summary>Starts the add-in in the PowerPoint stand-in. Globals takes one add-in a process, as in PowerPoint, so it is emptied first.</summary>
    Public Function StartAddIn(ByVal presentation As String, Optional ByVal version As String = "16.0") As AddInHost
        For Each field In {"_ThisAddIn", "_factory", "_ThisRibbonCollection"}
            GetType(Globals).GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        Dim host As New AddInHost(presentation, version)
        host.Load(GetType(ThisAddIn).Assembly.Location)
        Return host
    End Function

    ''' <summary>Runs action and hands the first dialog of type T that it shows to handle, which closes it; tells whether one showed.</summary>
    Public Function WithDialog(Of T As Form)(ByVal action As Action, ByVal handle As Action(Of T)) As Boolean
        Dim shown As Boolean = False
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       Dim dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                       If dialog Is Nothing OrElse shown Then Return
                                       shown = True
                                       handle(dialog)
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function
End Module
