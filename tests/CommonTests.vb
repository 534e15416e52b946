Imports Miridor.Addins.PowerPoint

''' <summary>
''' Checks the trace-title formatting and the ini parsing, which needs no database.
''' </summary>
Public Class CommonTests
    <Fact>
    Public Sub TraceTitleCentresTheTitleOnEightyCharacters()
        ' 37 dashes, then " Test ", then 37 dashes makes 6 + 2 × 37 = 80 characters, so the title
        ' is centred in an 80-wide line.
        Assert.Equal(New String("-"c, 37) & " Test " & New String("-"c, 37), TraceTitle("Test", "-"c))
        ' With a space fill the expected line still has 80 characters (1 + 37 + 6 + 35 + 1), but
        ' it is framed by a dash at each end and the padding is uneven.
        Assert.Equal("-" & Space(37) & " Test " & Space(35) & "-", TraceTitle("Test", " "c))
        ' A 90-character title cannot fit in 80 characters, so an ArgumentException is expected.
        Assert.Throws(Of ArgumentException)(Function() TraceTitle(New String("x"c, 90), "-"c))
    End Sub

    <Fact>
    Public Sub ConfigParserReadsTheSelectedSection()
        ' The top-level DataBase key picks the section. Keys match whatever their case, spaces
        ' around "=" are dropped, and only the first "=" splits, so LogPass keeps "a=b".
        Dim parser = Parse("DataBase=Database2" & vbLf & "[Database1]" & vbLf & "ServerName=other" & vbLf &
                           "[Database2]" & vbLf & "SERVERNAME = 127.0.0.1" & vbLf & "database=Miridor" & vbLf &
                           "IntegratedLogin=true" & vbLf & "LogPass=a=b" & vbLf & "[Settings]" & vbLf)
        Assert.Equal("Database2", parser.DefaultDatabase.SectionName)
        Assert.Equal("127.0.0.1", parser.DefaultServerName)
        Assert.Equal("Miridor", parser.DefaultDatabase.Database)
        ' The expected values show that "true" reads as False while "1" reads as True.
        Assert.False(parser.DefaultDatabase.IntegratedLogin)
        Assert.Equal("a=b", parser.DefaultDatabase.LogPass)
        Assert.True(Parse("[Database1]" & vbLf & "IntegratedLogin=1").Databases(0).IntegratedLogin)
        Assert.True(parser.IsServerAvailableBis())
    End Sub

    <Fact>
    Public Sub ConfigParserWithoutSelectionOrFile()
        Dim parser = Parse("DataBase=Missing" & vbLf & "[Database1]" & vbLf & "ServerName=127.0.0.1" & vbLf & "Database=Miridor")
        ' The selection names a section that does not exist, so there is no default database and
        ' the server counts as unavailable.
        Assert.Null(parser.DefaultDatabase)
        Assert.False(parser.IsServerAvailable())
        Assert.Throws(Of FileNotFoundException)(Function() New ConfigParser("/nonexistent/avo.ini"))
    End Sub
End Class
