' Stand-in for PowerPoint and the VSTO runtime (no registry serves them): it loads the add-in, drives it in the
' runtime's order and shows its ribbon; it does the host's part and no more.
' Start: MONO_IOMAP=all mono PowerPoint.exe [presentation] [version, default 16.0]
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Tools
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Public Class AddInHost
    Implements IServiceProvider

    Public ReadOnly Property Application As New Microsoft.Office.Interop.PowerPoint.Application
    Public Property AddIn As IAddInEntryPoint
    Public Property Ribbon As IRibbonExtensibility
    Public Property Markup As XDocument

    Public Sub New(ByVal presentation As String, ByVal version As String)
        Application.Version = version
        ' Only one presentation is ever open here, the one given on the command line; PowerPoint
        ' can hold several and changes ActivePresentation with the active window.
        If presentation <> "" Then Application.ActivePresentation = New Presentation(Path.GetFullPath(presentation))
    End Sub

    ''' <summary>Creates the class marked StartupObjectAttribute and drives it as the VSTO runtime does.</summary>
    Public Sub Load(ByVal assemblyPath As String)
        Dim startup As Type = Assembly.LoadFrom(assemblyPath).GetTypes().First(Function(t) t.IsDefined(GetType(StartupObjectAttribute), False))
        AddIn = CType(Activator.CreateInstance(startup, New Factory(), Me), IAddInEntryPoint)
        AddIn.Initialize()
        AddIn.InitializeDataBindings()
        Ribbon = AddIn.CreateRibbonExtensibilityObject()
        If Ribbon IsNot Nothing Then
            Markup = XDocument.Parse(Ribbon.GetCustomUI("Microsoft.PowerPoint.Presentation"))
            Callback(Markup.Root.@onLoad, New RibbonUI())
        End If
        AddIn.FinishInitialization()
    End Sub

    ''' <summary>The markup's elements of a name under parent; none without markup.</summary>
    Public Function Elements(ByVal parent As XContainer, ByVal name As String) As IEnumerable(Of XElement)
        If parent Is Nothing Then Return Enumerable.Empty(Of XElement)()
        Return parent.Descendants().Where(Function(e) e.Name.LocalName = name)
    End Function

    ''' <summary>A click on a ribbon button calls the markup's onAction callback with the button's id.</summary>
    Public Sub Click(ByVal id As String)
        Callback(Elements(Markup, "button").First(Function(b) b.@id = id).@onAction, New RibbonControl With {.Id = id})
    End Sub

    Private Sub Callback(ByVal name As String, ByVal argument As Object)
        Ribbon.GetType().GetMethod(name).Invoke(Ribbon, {argument})
    End Sub

    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        Return If(serviceType Is GetType(Microsoft.Office.Interop.PowerPoint.Application), Application, Nothing)
    End Function

    Private Class RibbonUI
        Implements IRibbonUI
    End Class

    Private Class RibbonControl
        Implements IRibbonControl
        Public Property Id As String Implements IRibbonControl.Id
    End Class
End Class

''' <summary>The PowerPoint window: the presentation's name under the add-in's ribbon tabs.</summary>
Public Class HostWindow
    Inherits Form

    Private ReadOnly host As AddInHost

    Public Shared Sub Main(ByVal args As String())
        Dim host As New AddInHost(If(args.Length > 0, args(0), ""), If(args.Length > 1, args(1), "16.0"))
        System.Windows.Forms.Application.Run(New HostWindow(host))
    End Sub

    Public Sub New(ByVal host As AddInHost)
        Me.host = host
        host.Application.ActiveWindow = Me
        host.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiridorAddinsPowerPoint.dll"))
        Dim tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 110}
        ' Only tab, group and button elements with static label attributes become controls;
        ' PowerPoint also renders other control types and callbacks such as getLabel, and lays out
        ' groups itself.
        For Each ribbonTab In host.Elements(host.Markup, "tab")
            Dim page As New TabPage(ribbonTab.@label)
            For Each group In host.Elements(ribbonTab, "group")
                Dim box As New GroupBox With {.Text = group.@label, .Dock = DockStyle.Left, .Width = 400}
                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
                For Each button In host.Elements(group, "button")
                    Dim id As String = button.@id
                    Dim control As New Button With {.Text = button.@label, .AutoSize = True}
                    AddHandler control.Click, Sub() host.Click(id)
                    buttons.Controls.Add(control)
                Next
                box.Controls.Add(buttons)
                page.Controls.Add(box)
            Next
            tabs.TabPages.Add(page)
        Next
        Dim name As String = "(no presentation)"
        Try
            name = host.Application.ActivePresentation.Name
        Catch ex As Runtime.InteropServices.COMException
        End Try
        Text = name & " - PowerPoint"
        Controls.Add(New Label With {.Text = name, .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter})
        Controls.Add(tabs)
        Size = New Drawing.Size(640, 400)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        host.AddIn.OnShutdown()
        MyBase.OnFormClosed(e)
    End Sub
End Class
