' Two collections group Outlook form regions: one for the whole add-in and one for a single
' window. Indexing the add-in-wide collection by an Explorer or an Inspector asks the add-in for
' that window's regions, returned as the per-window collection.
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools.Outlook

<System.Diagnostics.DebuggerNonUserCode()>
Friend NotInheritable Class ThisFormRegionCollection
    Inherits FormRegionCollectionBase

    Public Sub New(formRegions As Generic.IList(Of IFormRegion))
        MyBase.New(formRegions)
    End Sub

    Default Friend ReadOnly Property Item(explorer As OutlookInterop.Explorer) As WindowFormRegionCollection
        Get
            ' The add-in's GetFormRegions is given both the window and the per-window collection
            ' type.
            Return Globals.ThisAddIn.GetFormRegions(explorer, GetType(WindowFormRegionCollection))
        End Get
    End Property

    Default Friend ReadOnly Property Item(inspector As OutlookInterop.Inspector) As WindowFormRegionCollection
        Get
            Return Globals.ThisAddIn.GetFormRegions(inspector, GetType(WindowFormRegionCollection))
        End Get
    End Property
End Class

<System.Diagnostics.DebuggerNonUserCode()>
Friend NotInheritable Class WindowFormRegionCollection
    Inherits FormRegionCollectionBase

    ''' <summary>
    ''' This class adds no members of its own. It exposes only what FormRegionCollectionBase
    ''' provides over the list it is given.
    ''' </summary>
    Public Sub New(formRegions As Generic.IList(Of IFormRegion))
        MyBase.New(formRegions)
    End Sub
End Class
