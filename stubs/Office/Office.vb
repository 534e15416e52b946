' Stand-in for the Office and VSTO runtime types that the add-in compiles against (no registry serves them).
' It holds only the members the add-in and the PowerPoint stand-in call; the stand-in host supplies the state.

Namespace Microsoft.Office.Core
    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    ''' <summary>
    ''' PowerPoint's IRibbonUI offers Invalidate and InvalidateControl to refresh the ribbon; this
    ''' one has no members, so an add-in cannot ask this host to redraw.
    ''' </summary>
    Public Interface IRibbonUI
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface
End Namespace

Namespace Microsoft.Office.Interop.PowerPoint
    Public Class Application
        Private _activePresentation As Presentation

        ''' <summary>
        ''' Version can be set here and defaults to 16.0; in PowerPoint it is read-only and reports
        ''' the running version.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property ActiveWindow As Object

        ''' <summary>Raises an error when no presentation is open, as PowerPoint does.</summary>
        Public Property ActivePresentation As Presentation
            Get
                If _activePresentation Is Nothing Then
                    Throw New Global.System.Runtime.InteropServices.COMException("No presentation is open.")
                End If
                Return _activePresentation
            End Get
            Set(ByVal value As Presentation)
                ' PowerPoint's ActivePresentation is read-only; here the host assigns it.
                _activePresentation = value
            End Set
        End Property
    End Class

    Public Class Presentation
        Public Sub New(ByVal fullName As String)
            Me.FullName = fullName
        End Sub

        Public ReadOnly Property FullName As String

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(FullName)
            End Get
        End Property

        ''' <summary>
        ''' PowerPoint writes the presentation as it stands in memory and takes optional format
        ''' arguments; this stub copies the file on disk, overwriting any file at FileName.
        ''' </summary>
        Public Sub SaveCopyAs(ByVal FileName As String)
            IO.File.Copy(FullName, FileName, True)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools
    ''' <summary>What a host calls to drive an add-in through the steps that the add-in overrides.</summary>
    Public Interface IAddInEntryPoint
        Sub Initialize()
        Sub InitializeDataBindings()
        Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Sub FinishInitialization()
        Sub OnShutdown()
    End Interface

    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal component As Object)
        Sub StartCaching(ByVal component As Object, ByVal memberName As String)
        Sub StopCaching(ByVal component As Object, ByVal memberName As String)
        Function IsCached(ByVal component As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal component As Object, ByVal memberName As String) As Boolean
    End Interface

    Public MustInherit Class AddInBase
        Implements IAddInEntryPoint

        Private ReadOnly serviceProvider As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            Me.serviceProvider = serviceProvider
        End Sub

        ''' <summary>This host keeps no cached data.</summary>
        Protected ReadOnly Property DataHost As ICachedDataProvider

        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal cookie As String) As T
            Return CType(serviceProvider.GetService(type), T)
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Protected Overridable Sub Initialize() Implements IAddInEntryPoint.Initialize
        End Sub

        Protected Overridable Sub InitializeDataBindings() Implements IAddInEntryPoint.InitializeDataBindings
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility Implements IAddInEntryPoint.CreateRibbonExtensibilityObject
            Return Nothing
        End Function

        Protected Overridable Sub FinishInitialization() Implements IAddInEntryPoint.FinishInitialization
            OnStartup()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown() Implements IAddInEntryPoint.OnShutdown
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class Factory
        Public Function CreateCustomTaskPaneCollection(ByVal serviceProvider As IServiceProvider, ByVal container As ComponentModel.IContainer, ByVal primaryCookie As String, ByVal identifier As String, ByVal containerComponent As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection()
        End Function

        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return New Ribbon.RibbonFactory()
        End Function
    End Class

    ''' <summary>This host shows no task panes, so the collection stays empty.</summary>
    Public Class CustomTaskPaneCollection
        Implements ComponentModel.ISupportInitialize, IDisposable

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon
    Public Class RibbonFactory
    End Class

    Public MustInherit Class RibbonCollectionBase
        Protected Sub New(ByVal factory As RibbonFactory)
        End Sub
    End Class
End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal number As Integer)
        End Sub
    End Class
End Namespace
