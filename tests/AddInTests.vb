Imports Intradoc
Imports Microsoft.Win32
Imports Miridor.Addins.PowerPoint
Imports TopSystem.Windows

''' <summary>The jobs as the PowerPoint stand-in runs them: start, ribbon markup and the two buttons.</summary>
Public Class AddInTests
    ''' <summary>
    ''' The Intradoc store as Store.Folder lays it out for the SysDep and SysYear that the
    ''' constructor writes, where the dialogs save and list.
    ''' </summary>
    Private ReadOnly store As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Top System", "Intradoc", "DEP", "2026")

    ''' <summary>
    ''' xUnit makes a new instance for each Fact, so every test starts with fresh settings and an
    ''' empty store.
    ''' </summary>
    Public Sub New()
        StartSqlServer()
        InstallAvoIni(Server)
        ' Each pair is split at the equals sign into a value name and its data under SettingsKey.
        For Each setting In {"User=jdoe", "Lg=EN", "SysDep=DEP", "SysYear=2026", "Key=K1"}
            Registry.SetValue(SettingsKey, setting.Split("="c)(0), setting.Split("="c)(1))
        Next
        ' Leftover files would break OpenFromIntradocStartsTheChosenDocument's check that the list
        ' holds only the one document it makes.
        If Directory.Exists(store) Then Directory.Delete(store, True)
    End Sub

    <Fact>
    Public Sub OnlineStartShowsTheTranslatedRibbonAndLoadsTheSettings()
        Dim host As AddInHost = StartAddIn("")
        Dim addIn = CType(host.AddIn, ThisAddIn)
        Assert.Equal("MIRIDOR", host.Elements(host.Markup, "tab").Single().@label)
        Assert.Equal({"Save to Intradoc", "Open from Intradoc"}, host.Elements(host.Markup, "button").Select(Function(b) b.@label))
        Assert.Equal({"jdoe", "EN", "DEP", "2026", "K1", "False"}, {addIn.User, addIn.Lg, addIn.SysDep, addIn.SysYear, addIn.Key, addIn.OffLine})
        Assert.True(addIn.IsServerAvailable("127.0.0.1"))
    End Sub

    <Fact>
    Public Sub OfflineStartShowsNoRibbonAndTheNoticeUnlessTurnedOff()
        ' Pointing avo.ini at ClosedServer instead of Server makes the start offline.
        InstallAvoIni(ClosedServer)
        Dim host As AddInHost = Nothing
        Assert.True(WithDialog(Of formOffLine)(Sub() host = StartAddIn(""), Sub(f) f.Close()))
        Assert.Null(host.Ribbon)
        Assert.Equal("True", CType(host.AddIn, ThisAddIn).OffLine)
        ' A 0 in showOfflineAlert must keep the notice hidden; the Finally block removes the value
        ' because the constructor never resets it.
        Registry.SetValue(SettingsKey, "showOfflineAlert", "0")
        Try
            Assert.False(WithDialog(Of formOffLine)(Sub() StartAddIn(""), Sub(f) f.Close()))
        Finally
            Registry.CurrentUser.OpenSubKey("Software\Top System", True).DeleteValue("showOfflineAlert")
        End Try
    End Sub

    <Fact>
    Public Sub GetCustomUIFollowsTheVersionAndTheGedParameter()
        Dim host As AddInHost = StartAddIn("", "12.0")
        Assert.Equal("http://schemas.microsoft.com/office/2006/01/customui", host.Markup.Root.Name.NamespaceName)
        ' The test data sets Intradoc/Ged to True.
        Assert.Equal("Intradoc GED", host.Elements(host.Markup, "group").Single().@label)
        ' Changing Version after start and calling GetCustomUI again shows the markup is rebuilt
        ' on each call from the current version.
        host.Application.Version = "14.0"
        Assert.Contains("label=""Miridor 2014""", host.Ribbon.GetCustomUI("Microsoft.PowerPoint.Presentation"))
    End Sub

    <Fact>
    Public Sub SaveToIntradocCopiesTheActivePresentationIntoTheStore()
        Dim deck As String = Path.Combine(Path.GetTempPath(), "deck.pptx")
        File.WriteAllText(deck, "slides")
        Dim host As AddInHost = StartAddIn(deck)
        ' The accept button is Save, the first button given to AddButtons, which saves under the
        ' presentation's name, deck.pptx.
        Assert.True(WithDialog(Of FrmSaveDoc)(Sub() host.Click("btSaveIntradoc"), Sub(f) f.AcceptButton.PerformClick()))
        Assert.Equal("slides", File.ReadAllText(Path.Combine(store, "deck.pptx")))
        Dim shown As Form = Nothing
        Assert.True(WithDialog(Of Form)(Sub() StartAddIn("").Click("btSaveIntradoc"),
                                        Sub(f)
                                            shown = f
                                            f.Close()
                                        End Sub))
        ' With no presentation, the add-in's message box (titled with its assembly name) shows instead of the save dialog.
        Assert.Equal("MiridorAddinsPowerPoint", shown.Text)
    End Sub

    <Fact>
    Public Sub OpenFromIntradocStartsTheChosenDocument()
        ' Mono 6.8 never falls back to xdg-open for a document that is not executable, so the chosen document
        ' is a script that records the path it was started from.
        Directory.CreateDirectory(store)
        Dim chosen As String = Path.Combine(store, "chosen.pptx")
        Dim opened As String = Path.Combine(Path.GetTempPath(), "opened")
        File.WriteAllText(chosen, "#!/bin/sh" & vbLf & "echo ""$0"" > " & opened & vbLf)
        Process.Start("chmod", "+x """ & chosen & """").WaitForExit()
        ' A .txt file the open dialog must leave out, as the list must hold only chosen.
        File.WriteAllText(Path.Combine(store, "notes.txt"), "")
        ' Removing the record first keeps one from an earlier run from passing the wait.
        File.Delete(opened)
        Dim host As AddInHost = StartAddIn("")
        Dim listed As Object() = Nothing

        Assert.True(WithDialog(Of FrmOpenDoc)(Sub() host.Click("btOpenIntradoc"),
                                              Sub(f)
                                                  Dim list As ListBox = f.Controls.OfType(Of ListBox)().Single()
                                                  listed = list.Items.Cast(Of Object)().ToArray()
                                                  list.SelectedIndex = 0
                                                  f.AcceptButton.PerformClick()
                                              End Sub))
        Assert.Equal({chosen}, listed)
        ' The script runs in its own process, so this waits up to 50 × 100 ms for its record.
        For i = 1 To 50
            If File.Exists(opened) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(chosen, File.ReadAllText(opened).Trim())

        File.Delete(opened)
        ' Cancelling must start nothing; the record was just deleted, so it must still be absent
        ' after.
        Assert.True(WithDialog(Of FrmOpenDoc)(Sub() host.Click("btOpenIntradoc"), Sub(f) f.CancelButton.PerformClick()))
        Assert.False(File.Exists(opened))
    End Sub
End Class
