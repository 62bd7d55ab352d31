Imports Microsoft.Office.Core
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The add-in as Outlook's events drive it: the old toolbar, the refresh of Find, and quitting.</summary>
Public Class OutlookEventTests
    ''' <summary>
    ''' Looks up the old toolbar by the name LordaLiaWD on an explorer's CommandBars; Nothing means
    ''' no toolbar was built.
    ''' </summary>
    Private Shared Function Toolbar(ByVal oExplorer As Outlook.Explorer) As CommandBar
        Return oExplorer.CommandBars("LordaLiaWD")
    End Function

    Private Shared Function Press(ByVal oHost As Host, ByVal sCaption As String) As String
        ' Runs the first toolbar button whose caption matches and returns what it printed.
        Return Host.Output(Sub() Toolbar(oHost.App.ActiveExplorer).Controls.First(Function(oButton) oButton.Caption = sCaption).Execute())
    End Function

    ''' <summary>Runs in Outlook 12's domain.</summary>
    Private Shared Sub PressEachToolbarButton(ByVal oHost As Host)
        ' Host.Run calls this in the new domain, where the store is empty, so this mail becomes
        ' document 1.
        Dim oMail As Outlook.MailItem = oHost.AddMail("Old")
        oHost.App.ActiveExplorer.AddToSelection(oMail)
        Press(oHost, "Save to Lordalia")
        Assert.Equal("1", oMail.UserProperties("LordaLiaDocID").Value)
        Assert.Contains("1 of 1 filed.", Press(oHost, "Check Filing"))
        Assert.Contains("CalveTra", Press(oHost, "About"))
    End Sub

    <Fact>
    Public Sub OldToolbar_IsBuiltUpToVersion13_AndEachButtonDoesItsJob()
        ' A version 16 host gets no toolbar. A version 12 host, loaded in a domain of its own
        ' because each domain holds one add-in, gets one.
        Assert.Null(Toolbar(Host.Fresh().App.ActiveExplorer))
        Host.InNewDomain("12.0.0.0").Run(AddressOf PressEachToolbarButton)
    End Sub

    <Fact>
    Public Sub ContextMenuAndItemLoad_InvalidateTheFindControls()
        Dim oHost As Host = Host.Fresh()
        Dim oMail As Outlook.MailItem = oHost.AddMail("Shown")
        oHost.App.ActiveExplorer.AddToSelection(oMail)
        ' The context-menu event invalidates only the explorer's Find control. ItemLoad then adds
        ' the inspector's Find, so the list grows in the order the events are raised.
        oHost.App.RaiseItemContextMenuDisplay(Nothing, oHost.App.ActiveExplorer.Selection)
        Assert.Equal({"FindInLordaLia"}, oHost.Invalidated)
        oHost.App.RaiseItemLoad(oMail)
        Assert.Equal({"FindInLordaLia", "btnReadFindInLordalia"}, oHost.Invalidated)
    End Sub

    ''' <summary>Runs in Outlook 12's domain, with a second explorer that also shows the toolbar.</summary>
    Private Shared Sub QuitAndUnload(ByVal oHost As Host)
        Dim oSecond As Outlook.Explorer = oHost.App.Explorers.Add(oHost.App.ActiveExplorer.CurrentFolder)
        ' This toolbar is added by the test, not by the add-in, so the check covers removal on an
        ' explorer the add-in did not set up.
        oSecond.CommandBars.Add("LordaLiaWD", MsoBarPosition.msoBarTop, False, True)
        oHost.App.RaiseQuit()
        ' Unload follows Quit, in the order the runtime calls them.
        oHost.AddIn.Unload()
        Assert.Null(Toolbar(oHost.App.Explorers(1)))
        Assert.Null(Toolbar(oSecond))
    End Sub

    <Theory>
    <InlineData("NOutlookAddin2010", False)>
    <InlineData("Other", True)>
    Public Sub Quit_DeletesTheToolbars_AndEndsOnlyItsOwnMarker(ByVal sMarker As String, ByVal bMarkerLeft As Boolean)
        Host.Fresh()
        Dim oOutlook As Host = Host.InNewDomain("12.0.0.0")
        ' The marker is written after the domain's load, because loading removes the add-in's own
        ' stale marker.
        IO.File.WriteAllText(Host.Marker, sMarker)
        Dim sOutput As String = oOutlook.Run(AddressOf QuitAndUnload)
        Assert.Equal(bMarkerLeft, IO.File.Exists(Host.Marker))
        ' The runtime-end message is expected only when the marker held the add-in's own text,
        ' which is also the only case where it is deleted.
        Assert.Equal(Not bMarkerLeft, sOutput.Contains("WL runtime ended."))
    End Sub
End Class
