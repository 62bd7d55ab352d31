Imports Microsoft.Office.Core
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The add-in's commands, entered as Outlook enters them, on the shared add-in.</summary>
Public Class AddInTests
    ''' <summary>
    ''' Wraps an id in the test RibbonControl, so each command is called as Outlook would call it:
    ''' with the id of the button that was pressed.
    ''' </summary>
    Private Shared Function Control(ByVal sId As String) As IRibbonControl
        Return New RibbonControl(sId)
    End Function

    ''' <summary>
    ''' Gives the path where a filed document is expected: the store directory Host puts in
    ''' LORDALIA_STORE, then the document id and ".txt". For example, 1 gives Store/1.txt.
    ''' </summary>
    Private Shared Function Document(ByVal lngDocID As Integer) As String
        Return IO.Path.Combine(Host.Store, lngDocID & ".txt")
    End Function

    <Fact>
    Public Sub Load_AddsItsPlaceToPath_AndRemovesAStaleMarker()
        ' Fresh is called here only to empty the store and delete the marker. The load under test
        ' happens in a new domain below.
        Host.Fresh()
        ' Writes the add-in's own marker text before the load, so the test can check that loading
        ' removes a marker left behind.
        IO.File.WriteAllText(Host.Marker, "NOutlookAddin2010")
        ' Sets PATH to a known value, so the asserts below can check that the add-in's directory
        ' is added after the existing entries with a ';' and not in front of them.
        Environment.SetEnvironmentVariable("PATH", "/usr/bin")
        ' The new domain runs in this process, so the environment and temp files its load changes
        ' are the ones checked here.
        Host.InNewDomain("16.0.0.0")
        Assert.False(IO.File.Exists(Host.Marker))
        ' CodeBase is a file URI. LocalPath turns it into a path, and the directory of that path
        ' is what the add-in is expected to add.
        Assert.Contains(IO.Path.GetDirectoryName(New Uri(GetType(ThisAddIn).Assembly.CodeBase).LocalPath), Environment.GetEnvironmentVariable("PATH"))
        Assert.StartsWith("/usr/bin;", Environment.GetEnvironmentVariable("PATH"))
    End Sub

    <Fact>
    Public Sub SaveToLordalia_FilesEachSelectedMail()
        Dim oHost As Host = Host.Fresh()
        Dim oFirst As Outlook.MailItem = oHost.AddMail("First")
        Dim oSecond As Outlook.MailItem = oHost.AddMail("Second")
        ' Selects both mails in the active explorer, and the button is expected to file each of
        ' them.
        oHost.App.ActiveExplorer.AddToSelection(oFirst)
        oHost.App.ActiveExplorer.AddToSelection(oSecond)
        oHost.Ribbon.SaveToLordalia(Control("btnExAddToLordalia"))
        ' Ids start at 1 in an emptied store, so the first selected mail gets "1" and the second
        ' gets "2". The id is kept on the mail as the LordaLiaDocID user property.
        Assert.Equal("1", oFirst.UserProperties("LordaLiaDocID").Value)
        Assert.Equal("2", oSecond.UserProperties("LordaLiaDocID").Value)
        ' The document holds the subject, a newline, then the body that AddMail builds as "Body of
        ' " plus the subject.
        Assert.Equal("First" & Environment.NewLine & "Body of First", IO.File.ReadAllText(Document(1)))
        Assert.True(IO.File.Exists(Document(2)))
    End Sub

    <Fact>
    Public Sub SaveToLordalia_WithNothingSelected_FilesNothing()
        Dim oHost As Host = Host.Fresh()
        ' This mail is in the folder but is not selected, so the command must not fall back to the
        ' folder's items.
        oHost.AddMail("Unselected")
        ' The add-in's message to the user is expected on the console, which Output captures.
        Assert.Contains("No mail is selected", Host.Output(Sub() oHost.Ribbon.SaveToLordalia(Control("btnExAddToLordalia"))))
        Assert.False(IO.File.Exists(Document(1)))
    End Sub

    <Fact>
    Public Sub SaveCurrentToLordalia_FilesTheOpenMail()
        Dim oHost As Host = Host.Fresh()
        Dim oMail As Outlook.MailItem = oHost.AddMail("Open")
        ' Display opens the mail in an inspector, and the read-mail button acts on that open item.
        oMail.Display()
        oHost.Ribbon.SaveCurrentToLordalia(Control("btnReadSaveToLordalia"))
        Assert.Equal("1", oMail.UserProperties("LordaLiaDocID").Value)
        Assert.True(IO.File.Exists(Document(1)))
    End Sub

    <Fact>
    Public Sub FindInLordalia_ShowsTheSelectedMailsDocument()
        Dim oHost As Host = Host.Fresh()
        oHost.App.ActiveExplorer.AddToSelection(oHost.AddMail("Filed"))
        ' Files the selection directly, not through the ribbon, so Find is the only ribbon command
        ' under test.
        oHost.AddIn.SaveMailToLordaLia()
        Dim sOutput As String = Host.Output(Sub() oHost.Ribbon.FindInLordalia(Control("FindInLordaLia")))
        ' The expected line names the document id, its file path and the mail's subject.
        Assert.Contains("Document 1: " & Document(1) & ": Filed", sOutput)
    End Sub

    <Fact>
    Public Sub Trawl_ReportsTheFoldersMailsFiledOrNot()
        Dim oHost As Host = Host.Fresh()
        oHost.App.ActiveExplorer.AddToSelection(oHost.AddMail("Filed"))
        oHost.AddIn.SaveMailToLordaLia()
        ' Added after the filing and never selected, so this mail stays without a document id.
        oHost.AddMail("Loose")
        Dim sOutput As String = Host.Output(Sub() oHost.Ribbon.Trawl(Control("btnExTrawl")))
        Assert.Contains("Not filed: Loose", sOutput)
        Assert.DoesNotContain("Not filed: Filed", sOutput)
        ' The count covers the folder's mails: one filed out of two.
        Assert.Contains("1 of 2 filed.", sOutput)
    End Sub

    <Theory>
    <InlineData("1", 1)>
    <InlineData("", 0)>
    Public Sub AddAttachment_AttachesTheChosenDocumentOnly(ByVal sChosen As String, ByVal intAttached As Integer)
        Dim oHost As Host = Host.Fresh()
        oHost.App.ActiveExplorer.AddToSelection(oHost.AddMail("Filed"))
        oHost.AddIn.SaveMailToLordaLia()
        ' A new, unfiled mail is opened, so the attachment goes to the open inspector's item.
        Dim oNew As Outlook.MailItem = CType(oHost.App.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        oNew.Display()
        ' sChosen is fed as standard input. "1" picks document 1, while an empty line picks
        ' nothing and must leave the mail without attachments.
        Host.Output(Sub() oHost.Ribbon.AddAttachment(Control("btnNewAddAttachment")), sChosen)
        Assert.Equal(intAttached, oNew.Attachments.Count)
        ' Attachments are counted from 1, as in Outlook's object model.
        If intAttached = 1 Then Assert.Equal("1.txt", oNew.Attachments(1).FileName)
    End Sub

    <Fact>
    Public Sub NextAndPreviousEmail_ShowTheNeighbourInPlaceOfTheOpenMail()
        Dim oHost As Host = Host.Fresh()
        Dim oFirst As Outlook.MailItem = oHost.AddMail("First")
        Dim oSecond As Outlook.MailItem = oHost.AddMail("Second")
        ' With the first mail open, Next should put the folder's following mail in the inspector.
        oFirst.Display()
        oHost.Ribbon.NextEmail(Control("btnNextEmailLordaLia"))
        Assert.Same(oSecond, oHost.App.ActiveInspector.CurrentItem)
        oHost.Ribbon.PreviousEmail(Control("btnPreviousEmailLordaLia"))
        Assert.Same(oFirst, oHost.App.ActiveInspector.CurrentItem)
        ' At the first mail there is no previous one, so a message is printed and the open mail
        ' stays the same.
        Assert.Contains("no previous mail", Host.Output(Sub() oHost.Ribbon.PreviousEmail(Control("btnPreviousEmailLordaLia"))))
        Assert.Same(oFirst, oHost.App.ActiveInspector.CurrentItem)
    End Sub

    <Fact>
    Public Sub About_ShowsBrandVersionAndStore()
        Dim oHost As Host = Host.Fresh()
        Dim sOutput As String = Host.Output(Sub() oHost.Ribbon.About(Control("btnExAbout")))
        ' The brand shown is the LORDALIA_BRANDING value that Host sets.
        Assert.Contains("CalveTra", sOutput)
        Assert.Contains(GetType(ThisAddIn).Assembly.GetName().Version.ToString, sOutput)
        Assert.Contains(Host.Store, sOutput)
        ' About is expected to leave no marker file behind.
        Assert.False(IO.File.Exists(Host.Marker))
    End Sub

    <Fact>
    Public Sub Marker_IsWrittenOnceBeforeACommand_AndRemoved()
        Dim oHost As Host = Host.Fresh()
        ' As this test and the next show, IsWLActive gives 0 with no marker, 1 when the marker
        ' holds the add-in's own text, and 2 when it holds anything else.
        Assert.Equal(0, oHost.AddIn.IsWLActive())
        Host.Output(Sub() oHost.AddIn.Trawl())
        Assert.Equal("NOutlookAddin2010", IO.File.ReadAllText(Host.Marker))
        Assert.Equal(1, oHost.AddIn.IsWLActive())
        ' The command leaves its marker in place; SetWLInActive is what removes it.
        oHost.AddIn.SetWLInActive()
        Assert.Equal(0, oHost.AddIn.IsWLActive())
    End Sub

    <Fact>
    Public Sub Marker_OfAnotherComponent_IsNotOverwritten()
        Dim oHost As Host = Host.Fresh()
        ' Plants another component's marker text before a command runs.
        IO.File.WriteAllText(Host.Marker, "Other")
        Assert.Equal(2, oHost.AddIn.IsWLActive())
        Host.Output(Sub() oHost.AddIn.Trawl())
        ' The command must run without replacing another component's marker.
        Assert.Equal("Other", IO.File.ReadAllText(Host.Marker))
    End Sub
End Class
