Imports Miridor.Addins.PowerPoint
Imports Miridor.Common.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class DatabaseTests
    ''' <summary>
    ''' xUnit builds one instance per test, so this runs before every test. StartSqlServer returns
    ''' at once after its first call.
    ''' </summary>
    Public Sub New()
        StartSqlServer()
    End Sub

    Private Shared Function Db(ByVal serverName As String) As SqlDatabase
        ' Pooling=false makes each call open a fresh connection. Connect Timeout=3 limits how long
        ' the ClosedServer cases wait.
        Return New SqlDatabase($"Server={serverName};Database=MiridorTest;User Id=test;Password=test;Pooling=false;Connect Timeout=3")
    End Function

    <Fact>
    Public Sub TopMessageV2ReturnsTheStoredMessageOrTheDefault()
        Assert.Equal("Save to Intradoc", TopMessageV2(Db(Server), "Ribbon", "Save", "Save", "EN", ""))
        ' No DE row is stored, so the default passed in comes back.
        Assert.Equal("Default", TopMessageV2(Db(Server), "Ribbon", "Save", "Save", "DE", "Default"))
        ' Nothing listens on the ClosedServer port, so the connection fails and the default is
        ' returned rather than an exception.
        Assert.Equal("Default", TopMessageV2(Db(ClosedServer), "Ribbon", "Save", "Save", "EN", "Default"))
    End Sub

    <Fact>
    Public Sub TranslateFormTakesEachPathsRows()
        Dim form As New Form With {.Name = "FrmTest"}
        Dim panel As New TableLayoutPanel With {.Name = "tlpMain"}
        Dim inner As New Label With {.Name = "lblInner"}
        Dim keep As New Label With {.Name = "lblKeep", .Text = "Keep"}
        panel.Controls.AddRange({inner, keep})
        Dim label As New Label With {.Name = "lblName"}
        Dim button As New Button With {.Name = "btOk", .Text = "Ok"}
        Dim check As New CheckBox With {.Name = "chkAll"}
        form.Controls.AddRange({label, button, check, panel})

        TranslateForm(form, Db(Server), "EN")

        ' The expected texts include the labels inside the panel, so translation reaches nested
        ' controls. The button is expected to end up empty, and lblKeep keeps its text.
        Assert.Equal({"Name", "", "All", "Inner", "Keep"}, {label.Text, button.Text, check.Text, inner.Text, keep.Text})
    End Sub

    <Fact>
    Public Sub IsServerAvailableOnlyForTheServedDatabaseBySqlLogin()
        ' Only this case, with a reachable server, database MiridorTest and IntegratedLogin "0",
        ' reports the server available.
        Assert.True(Parse(AvoIni(Server)).IsServerAvailable())
        Assert.False(Parse(AvoIni(Server, "Other")).IsServerAvailable())
        Assert.False(Parse(AvoIni(ClosedServer)).IsServerAvailable())
        Assert.False(Parse(AvoIni(Server, integratedLogin:="1")).IsServerAvailable())
    End Sub

    <Fact>
    Public Sub GetParamThroughCommonDbReadsTheStoredValueOrTheDefault()
        ' Common.Db reads avo.ini from the common application-data folder, so the file must be
        ' written before the GetParam calls.
        InstallAvoIni(Server)
        Assert.True(CabinetParamHelper.GetParam(Of Boolean)(Common.Db, "Intradoc", "Ged", False))
        ' The expected "none" shows that the Empty parameter yields the default.
        Assert.Equal("none", CabinetParamHelper.GetParam(Of String)(Common.Db, "Intradoc", "Empty", "none"))
    End Sub
End Class
