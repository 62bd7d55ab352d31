Imports Microsoft.Office.Core
Imports NOutlookAddin
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Plays Outlook's part and no more: builds the stand-in Outlook with one folder of mails read from
''' a directory, loads the add-in as the VSTO runtime would, hands its ribbon to Office, raises
''' Outlook's Startup, then carries out the commands read from standard input.
''' </summary>
Module Program
    Private moApp As Outlook.Application
    ''' <summary>
    ''' Ribbon callbacks are found on this object by name (CallByName), so its concrete type must
    ''' have the methods the XML names.
    ''' </summary>
    Private moRibbon As LordaLiaRibbon
    ''' <summary>
    ''' Ribbon XML is fetched and parsed once; "ribbon", "menu" and "click" all search this copy,
    ''' while visibility and enabled state are asked afresh each time.
    ''' </summary>
    Private moCustomUI As XDocument

    ''' <summary>What Office hands the ribbon's onLoad: it prints what it is asked to invalidate.</summary>
    Private Class RibbonUI
        Implements IRibbonUI

        ''' <summary>
        ''' Nothing is cached here, because every listing calls getVisible and getEnabled again, so
        ''' printing the request is enough.
        ''' </summary>
        Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
            Console.WriteLine("(ribbon refreshes " & ControlID & ")")
        End Sub
    End Class

    Function Main(ByVal args() As String) As Integer
        ' With no mail directory, Main exits with code 1; "quit" gives 0.
        If args.Length = 0 Then
            Console.WriteLine("Usage: Example MAILDIRECTORY [OUTLOOKVERSION]")
            Return 1
        End If
        moApp = New Outlook.Application(If(args.Length > 1, args(1), "16.0.0.0"))
        ' Files are sorted by name, so a.txt and b.txt become mails 1 and 2 in that order. Each
        ' file needs at least one line: the first becomes the subject, and the rest are joined
        ' into the body.
        For Each sFile As String In IO.Directory.GetFiles(args(0), "*.txt").OrderBy(Function(s) s)
            Dim sLines() As String = IO.File.ReadAllLines(sFile)
            Dim oMail As Outlook.MailItem = moApp.ActiveExplorer.CurrentFolder.Items.Add()
            oMail.Subject = sLines(0)
            oMail.Body = String.Join(Environment.NewLine, sLines.Skip(1))
        Next

        ' Mails are added before the add-in loads, so its Startup handlers already see a filled
        ' folder.
        Dim oAddIn As New ThisAddIn(New Microsoft.Office.Tools.Outlook.Factory, moApp)
        oAddIn.Load()
        moRibbon = CType(oAddIn.RequestRibbon(), LordaLiaRibbon)
        moRibbon.Ribbon_Load(New RibbonUI)
        moCustomUI = XDocument.Parse(moRibbon.GetCustomUI("Microsoft.Outlook.Explorer"))
        ' Startup is raised only after the ribbon has been handed over and its XML read.
        moApp.RaiseStartup()
        Console.WriteLine("Outlook " & moApp.Version & " is running. Commands: list, select N..., open N, new, close, ribbon, menu, click ID, toolbar CAPTION, quit.")

        Do
            ' End of input counts as "quit", so a piped script still shuts the add-in down.
            Dim sLine As String = If(Console.ReadLine(), "quit").Trim
            Dim sWords() As String = sLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sWords.Length = 0 Then Continue Do
            ' The rest of the line keeps its inner spaces: "toolbar Save Mail" gives "Save Mail".
            Dim sRest As String = sLine.Substring(sWords(0).Length).Trim
            Dim oItems As Outlook.Items = moApp.ActiveExplorer.CurrentFolder.Items
            Try
                Select Case sWords(0)
                    Case "list"
                        List()
                    Case "select"
                        ' "select" replaces the selection rather than extending it. Numbers are
                        ' 1-based, so "select 0" asks for index -1, which throws
                        ' ArgumentOutOfRangeException.
                        moApp.ActiveExplorer.ClearSelection()
                        For Each sNumber As String In sWords.Skip(1)
                            moApp.ActiveExplorer.AddToSelection(oItems(CInt(sNumber)))
                        Next
                    Case "open"
                        CType(oItems(CInt(sRest)), Outlook.MailItem).Display()
                    Case "new"
                        ' The new mail has no parent folder, so ActiveTab reports
                        ' TabNewMailMessage while it is open.
                        CType(moApp.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem).Display()
                    Case "close"
                        ' Only the most recently opened inspector is closed.
                        If moApp.ActiveInspector IsNot Nothing Then moApp.ActiveInspector.Close(Outlook.OlInspectorClose.olDiscard)
                    Case "ribbon"
                        ShowButtons(moCustomUI.Descendants().First(Function(oTab) CStr(oTab.Attribute("idMso")) = ActiveTab()))
                    Case "menu"
                        ' The event goes out with no command bar, then the buttons declared under
                        ' ContextMenuMailItem in the XML are listed.
                        moApp.RaiseItemContextMenuDisplay(Nothing, moApp.ActiveExplorer.Selection)
                        ShowButtons(moCustomUI.Descendants().First(Function(oMenu) CStr(oMenu.Attribute("idMso")) = "ContextMenuMailItem"))
                    Case "click"
                        Click(sRest)
                    Case "toolbar"
                        Dim oToolbar As CommandBar = moApp.ActiveExplorer.CommandBars("LordaLiaWD")
                        ' A missing toolbar and a missing caption both end in the same message.
                        Dim oButton As CommandBarButton = If(oToolbar Is Nothing, Nothing, oToolbar.Controls.FirstOrDefault(Function(oB) oB.Caption = sRest))
                        If oButton Is Nothing Then
                            Console.WriteLine("No toolbar button """ & sRest & """.")
                        Else
                            oButton.Execute()
                        End If
                    Case "quit"
                        ' Quit is raised before the add-in is unloaded, so Quit handlers run while
                        ' the add-in is still loaded.
                        moApp.RaiseQuit()
                        oAddIn.Unload()
                        Console.WriteLine("Outlook has quit.")
                        Return 0
                    Case Else
                        Console.WriteLine("Unknown command: " & sLine)
                End Select
            Catch ex As ArgumentOutOfRangeException
                ' The 1-based item indexer throws this for a number outside 1..Count.
                Console.WriteLine("No such mail: " & sLine)
            Catch ex As InvalidCastException
                ' CInt throws this for a word that is not a number, such as "open x".
                Console.WriteLine("Not a number: " & sLine)
            End Try
        Loop
    End Function

    ''' <summary>The folder's mails with their LordaLiaDocID, and the open mail's attachments.</summary>
    Private Sub List()
        Dim intNumber As Integer = 0
        For Each oMail As Outlook.MailItem In moApp.ActiveExplorer.CurrentFolder.Items
            ' Counting from 1 matches the numbers that "select" and "open" take.
            intNumber += 1
            Dim oProp As Outlook.UserProperty = oMail.UserProperties("LordaLiaDocID")
            Console.WriteLine(intNumber & ". " & oMail.Subject & If(oProp Is Nothing, "", "  [LordaLiaDocID " & CStr(oProp.Value) & "]"))
        Next
        ' Attachments are listed only while a mail is open.
        If moApp.ActiveInspector Is Nothing Then Return
        Dim oOpen As Outlook.MailItem = CType(moApp.ActiveInspector.CurrentItem, Outlook.MailItem)
        Console.WriteLine("Open: " & If(oOpen.Subject = "", "(new mail)", oOpen.Subject) & "; attachments: " & String.Join(", ", oOpen.Attachments.Select(Function(oA) oA.FileName)))
    End Sub

    ''' <summary>The tab Office shows for the active window.</summary>
    Private Function ActiveTab() As String
        If moApp.ActiveInspector Is Nothing Then Return "TabMail"
        ' A mail without a parent folder is one made by "new".
        If CType(moApp.ActiveInspector.CurrentItem, Outlook.MailItem).Parent Is Nothing Then Return "TabNewMailMessage"
        Return "TabReadMessage"
    End Function

    ''' <summary>Calls a ribbon callback named in the XML, as Office does.</summary>
    Private Function Callback(ByVal oButton As XElement, ByVal sAttribute As String, ByVal bDefault As Boolean) As Boolean
        Dim sName As String = CStr(oButton.Attribute(sAttribute))
        ' When the XML names no callback, the default is used, so a button without getVisible is
        ' shown.
        If sName Is Nothing Then Return bDefault
        ' The callback receives a control carrying the button's id, and its result is converted
        ' with CBool.
        Return CBool(CallByName(moRibbon, sName, CallType.Method, New RibbonControl(CStr(oButton.Attribute("id")))))
    End Function

    Private Sub ShowButtons(ByVal oParent As XElement)
        ' Descendants reaches buttons nested in groups, and only those whose getVisible gives True
        ' are listed.
        For Each oButton As XElement In oParent.Descendants().Where(Function(oE) oE.Name.LocalName = "button" AndAlso Callback(oE, "getVisible", True))
            Console.WriteLine(CStr(oButton.Attribute("id")) & "  """ & CStr(oButton.Attribute("label")) & """  " & If(Callback(oButton, "getEnabled", True), "enabled", "disabled"))
        Next
    End Sub

    Private Sub Click(ByVal sId As String)
        Dim oButton As XElement = moCustomUI.Descendants().FirstOrDefault(Function(oE) CStr(oE.Attribute("id")) = sId)
        ' Without an onAction there is nothing to call, so such an element counts as no button.
        If oButton Is Nothing OrElse oButton.Attribute("onAction") Is Nothing Then
            Console.WriteLine("No button " & sId & ".")
        ElseIf Not Callback(oButton, "getEnabled", True) Then
            Console.WriteLine(sId & " is disabled.")
        Else
            ' Whatever onAction returns is discarded.
            CallByName(moRibbon, CStr(oButton.Attribute("onAction")), CallType.Method, New RibbonControl(sId))
        End If
    End Sub
End Module
