' Stand-in for the VSTO runtime (Microsoft.Office.Tools, .Tools.Outlook, .Tools.Ribbon and
' Microsoft.VisualStudio.Tools.Applications.Runtime), which is not on this machine. It holds the
' members the add-in's generated code calls, and what the runtime does to load and unload an
' add-in (Load, RequestRibbon, Unload).
Imports Microsoft.Office.Core

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal number As Integer)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPaneCollection
        Implements IDisposable

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    Public Class RibbonFactory
    End Class

    Public Class RibbonCollectionBase
        Public Sub New(ByVal factory As RibbonFactory)
        End Sub

        ''' <summary>The stand-in keeps one set of ribbons for every window.</summary>
        Protected Function GetRibbonContextCollection(Of T As RibbonCollectionBase)(ByVal window As Object) As T
            Return DirectCast(Me, T)
        End Function
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Outlook

    Public Interface IFormRegion
    End Interface

    Public Class FormRegionCollectionBase
        Public Sub New(ByVal formRegions As IList(Of IFormRegion))
        End Sub
    End Class

    Public Class Factory
        Public Function CreateCustomTaskPaneCollection(ByVal hostItem As Object, ByVal hostItemCookie As Object, ByVal primaryCookie As String, ByVal identifier As String, ByVal container As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection
        End Function

        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return New Ribbon.RibbonFactory
        End Function
    End Class

    Public MustInherit Class OutlookAddInBase
        Private ReadOnly moServiceProvider As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            moServiceProvider = serviceProvider
        End Sub

        ''' <summary>The runtime loads the add-in: its initialisation, then its Startup.</summary>
        Public Sub Load()
            Initialize()
            InitializeDataBindings()
            FinishInitialization()
        End Sub

        ''' <summary>The runtime asks the add-in for its ribbon, to hand it to Office.</summary>
        Public Function RequestRibbon() As IRibbonExtensibility
            Return CreateRibbonExtensibilityObject()
        End Function

        ''' <summary>The runtime unloads the add-in.</summary>
        Public Sub Unload()
            OnShutdown()
        End Sub

        ''' <summary>The stand-in caches no data.</summary>
        Protected ReadOnly Property DataHost As Object

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
            Return Nothing
        End Function

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal primaryCookie As String) As T
            Return DirectCast(moServiceProvider.GetService(type), T)
        End Function

        ''' <summary>The stand-in has no form regions.</summary>
        Public Function GetFormRegions() As IList(Of IFormRegion)
            Return New List(Of IFormRegion)
        End Function

        Public Function GetFormRegions(ByVal window As Object, ByVal type As Type) As FormRegionCollectionBase
            Return DirectCast(Activator.CreateInstance(type, GetFormRegions()), FormRegionCollectionBase)
        End Function
    End Class

End Namespace
