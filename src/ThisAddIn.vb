' Hosts a PowerPoint add-in whose startup builds a ConfigParser over avo.ini and asks it whether
' the server is available. When it is, user settings are loaded from the registry; when it is not,
' the add-in marks itself offline and may show an offline notice. The same check decides whether
' Office receives a ribbon object at all. The ribbon callback routes two button ids to dialogs
' that save the active presentation or pick a document to open, and a picked document is launched
' through its file association. The settings read at startup are shared properties that those
' dialogs read later, so they stay Nothing after an offline start.
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.Security.Permissions
Imports TopSystem.Windows

''' <summary>
''' Members take implicit values 0 to 4, so Unknown is the value of any field of this type that is
''' never assigned.
''' </summary>
Public Enum UpdateSource

    Unknown
    None
    Miridor
    Outlook
    MiridorAndOutlook
End Enum
Partial Public NotInheritable Class ThisAddIn
#Region " Code généré par le Concepteur VSTO "
    '''<summary>
    '''Méthode requise pour la prise en charge du concepteur - ne modifiez pas
    '''le contenu de cette méthode avec l'éditeur de code.
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Public Sub New(ByVal factory As Microsoft.Office.Tools.Factory, ByVal serviceProvider As System.IServiceProvider)
        ' Globals.Factory is set here, before Initialize runs, because InitializeControls needs it
        ' to build the task pane collection.
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' The host Application is fetched first so that later code reaching it through
        ' Globals.ThisAddIn finds it already set.
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.PowerPoint.Application)(GetType(Microsoft.Office.Interop.PowerPoint.Application), "Application")
        Globals.ThisAddIn = Me
        System.Windows.Forms.Application.EnableVisualStyles()

        ' The order matters: cached data is filled first, and the task pane collection is created
        ' before anything calls BeginInit or EndInit on it.
        InitializeCachedData()
        InitializeControls()
        InitializeComponents()
        InitializeData()
    End Sub

    '''<summary>
    '''Méthode appelée pendant l'initialisation de la classe. L'appel de
    ''' cette méthode marque la fin de l'initialisation.
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, so ThisAddIn_Startup runs only after Initialize has
        ' finished.
        Me.OnStartup()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Protected Overrides Sub InitializeDataBindings()
        ' BeginInit and EndInit bracket data binding on both the add-in and its task pane
        ' collection, so they must stay paired.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeCachedData()
        ' Without a data host there is nothing to cache, and the add-in starts with no cached
        ' data.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeData()

    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub BindToData()

    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub EndInitialization()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeControls()
        ' Created here because BeginInitialization, EndInitialization and OnShutdown all use this
        ' collection and expect it to exist.
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeComponents()

    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Protected Overrides Sub OnShutdown()
        ' The task panes are disposed before the base shutdown runs, while the host is still
        ' alive.
        CType(CustomTaskPanes, IDisposable).Dispose()
        MyBase.OnShutdown()
    End Sub

    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

#End Region

    Public Ribbon As MiridorRibbon
    Public Property Key As String
    Public Property SysDep As String
    Public Property SysYear As String
    Public Property User As String
    Public Property Lg As String
    ''' <summary>
    ''' This is the Windows logon name, which is separate from the User value read from the
    ''' registry. The save dialog is given this value, while the open dialog is given User.
    ''' </summary>
    Public ReadOnly Property us_code As String
        Get
            Return Environment.UserName
        End Get
    End Property

    ''' <summary>
    ''' When the check fails, LoadInitialSettings is skipped, so User, Lg, SysDep, SysYear and Key
    ''' stay Nothing for the whole session.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' Resolves to, for example, C:\ProgramData\Top System\Miridor\avo.ini on a machine whose
        ' common application data folder is C:\ProgramData.
        Dim avoIniFile As String = String.Format("{0}\Top System\Miridor\avo.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
        Dim parser As New ConfigParser(avoIniFile)
        If parser.IsServerAvailable(30000) Then
            LoadInitialSettings()
        Else
            ' OffLine has to be set before the call below, which acts only when the string is
            ' exactly "True".
            OffLine = "True"
            ShowCustomMessageBox()
        End If

    End Sub
    ''' <summary>
    ''' These flags are strings compared against the literal "True", not Booleans, so the casing
    ''' must match.
    ''' </summary>
    Public newGed As String = "False"
    Public OffLine As String = "False"

    Private isInitialized As Boolean
    ''' <summary>
    ''' Only a reply with status Success counts as available. A PingException, for example an
    ''' unresolvable name, gives False instead of an error.
    ''' </summary>
    Public Function IsServerAvailable(ByVal serverName As String) As Boolean
        Dim ping As New Ping
        Try
            Dim pingReply As PingReply = ping.Send(serverName)
            If pingReply.Status = IPStatus.Success Then
                Return True
            End If
            Return False
        Catch ex As PingException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the user's stored settings from HKEY_CURRENT_USER\Software\Top System; a missing value
    ''' gives Nothing.
    ''' </summary>
    Private Sub LoadInitialSettings()
        Dim subKey As String = "HKEY_CURRENT_USER\Software\Top System"
        ' Registry.GetValue returns Nothing both when the key is missing and when the value is
        ' missing, so absent settings simply stay Nothing.
        User = Registry.GetValue(subKey, "User", Nothing)
        Lg = Registry.GetValue(subKey, "Lg", Nothing)
        SysDep = Registry.GetValue(subKey, "SysDep", Nothing)
        SysYear = Registry.GetValue(subKey, "SysYear", Nothing)
        Key = Registry.GetValue(subKey, "Key", Nothing)
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

    End Sub

    ''' <summary>
    ''' Office asks for this object when it loads the add-in. Returning Nothing gives no ribbon
    ''' customization, so while the server check fails the two buttons handled by OnAction never
    ''' appear.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Dim avoIniFile As String = String.Format("{0}\Top System\Miridor\avo.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
        Dim parser As New ConfigParser(avoIniFile)
        If parser.IsServerAvailable(30000) Then
            Return New MiridorRibbon
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only an absent showOfflineAlert value shows the dialog. Any stored value, whatever its
    ''' content, suppresses it.
    ''' </summary>
    Private Sub ShowCustomMessageBox()
        If OffLine = "True" Then
            Dim subKey As String = "HKEY_CURRENT_USER\Software\Top System"
            Dim subVal As Object = Nothing
            Dim valName As String = "showOfflineAlert"
            subVal = Registry.GetValue(subKey, valName, Nothing)

            If subVal Is Nothing Then
                Dim f As New formOffLine
                f.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ids other than the two below fall through and do nothing. Each handler catches and shows its
    ''' own errors.
    ''' </summary>
    Public Sub OnAction(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Try
            Select Case control.Id
                Case "btSaveIntradoc"
                    ShowSaveIntradoc()
                Case "btOpenIntradoc"
                    ShowOpenIntradoc()

            End Select
        Catch ex As Exception

        End Try

    End Sub
    Private Sub ShowSaveIntradoc()
        Try
            ' With no presentation open this property raises an error, which the catch shows to
            ' the user.
            Dim docToSave As Object = Globals.ThisAddIn.Application.ActivePresentation
            ' Dispose runs after the modal dialog returns, so the form is released whether or not
            ' the user saved.
            Dim f As New Intradoc.FrmSaveDoc("", us_code, "powerpoint", SysDep, SysYear, Lg, docToSave, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False)
            f.ShowDialog()
            f.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub ShowOpenIntradoc()
        Try
            Dim activeWindow As Object = Globals.ThisAddIn.Application.ActiveWindow
            Dim f As New Intradoc.FrmOpenDoc(User, "powerpoint", SysDep, SysYear, Lg, Nothing, ".ppt;.pptx")
            ' The handler is attached before ShowDialog. FormClosed fires before Dispose, so
            ' OpenIntraClosed can still read the form's FullPath.
            AddHandler f.FormClosed, AddressOf OpenIntraClosed
            f.ShowDialog()
            f.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The sender is the FrmOpenDoc that raised FormClosed, cast back so its chosen path can be
    ''' read.
    ''' </summary>
    Private Sub OpenIntraClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Try
            Dim f As Intradoc.FrmOpenDoc = CType(sender, Intradoc.FrmOpenDoc)
            ' No path is chosen when the dialog is cancelled.
            If String.IsNullOrEmpty(f.FullPath) Then Return
            Dim proc As New Process
            ' The path is started through its file association. If it is invalid,
            ' Process.Start throws, and the catch shows the error.
            proc.StartInfo.FileName = f.FullPath
            ' Start opens the file with whatever program its extension is associated with, not
            ' necessarily in this PowerPoint instance.
            proc.Start()
            ' Disposing releases only this Process object's handle. The launched program keeps
            ' running.
            proc.Dispose()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
