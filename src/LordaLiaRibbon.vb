' Supplies the add-in's Outlook ribbon and context-menu XML and answers the ribbon's callbacks.
' Office calls GetCustomUI to get the XML. It is read from an embedded resource, and "LordaLia" in
' chosen button and group attributes is replaced by the branding text from the add-in's moDL
' object. Ribbon_Load then stores the IRibbonUI so Invalidate can ask Office to re-query a single
' control. Image, enabled and visible queries are answered here; the Find controls are enabled
' only when the current mail item has a nonzero LordaLiaDocID user property. Click handlers pass
' straight through to methods on Globals.ThisAddIn.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml

<ComVisible(True)>
Public Class LordaLiaRibbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' Set only by Ribbon_Load; until then it is Nothing, and Invalidate's call lands in its empty
    ''' Catch, so invalidations requested before load have no effect.
    ''' </summary>
    Private ribbon As IRibbonUI
    ''' <summary>
    ''' Becomes the enabled state of the TestLordalia control through TestLordaliaEnabled; IsVisible
    ''' hides that control whatever this value is.
    ''' </summary>
    Private Const bTestMode As Boolean = False

    ''' <summary>
    ''' Makes Office drop its cached callback answers for the named control, so IsEnabled and the
    ''' other callbacks are asked again. The argument is cast from Object to String, and any failure
    ''' is swallowed.
    ''' </summary>
    Public Sub Invalidate(ByVal sControlName As Object)
        Try
            ribbon.InvalidateControl(CType(sControlName, String))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the ribbon XML with the branding applied. If reading moDL.Branding throws, the
    ''' default "LordaLia" is kept, which makes every replace a no-op. For example, with branding
    ''' "Acme", a label "Save to LordaLia" becomes "Save to Acme".
    ''' </summary>
    Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI

        Dim sBranding As String = "LordaLia"
        Try
            sBranding = Globals.ThisAddIn.moDL.Branding
        Catch
        End Try
        Dim sRibbonXML As String

        sRibbonXML = GetResourceText("NOutlookAddin.LordaLiaRibbon.xml")
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(sRibbonXML)
        Dim oNsMgr As New XmlNamespaceManager(xmlDoc.NameTable)
        ' The XML's elements live in the 2009/07 customUI namespace, so XPath needs a prefix bound
        ' to it; unprefixed element names would match nothing.
        oNsMgr.AddNamespace("c", "http://schemas.microsoft.com/office/2009/07/customui")
        Dim oRibbon As XmlElement = xmlDoc.SelectSingleNode("//c:ribbon", oNsMgr)
        ' oRibbon is reused to hold the tabs element and later the contextMenus element.
        oRibbon = oRibbon.SelectSingleNode("c:tabs", oNsMgr)
        Dim oTab As XmlElement = oRibbon.SelectSingleNode("c:tab[@idMso=""TabMail""]", oNsMgr)
        ' Only the first group of each tab is edited. Each named button must exist and carry all
        ' five attributes SetButtonBranding edits, or a NullReferenceException leaves GetCustomUI.
        Dim oGrp As XmlElement = oTab.SelectSingleNode("c:group", oNsMgr)
        Dim oBtn As XmlElement = oGrp.SelectSingleNode("c:button[@id=""btnExAddToLordalia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnExAbout""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnExTrawl""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        ' The group's own label is rebranded with the same case-sensitive replace used for the
        ' buttons.
        Dim oattr As XmlAttribute = CType(oGrp.Attributes.GetNamedItem("label"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)

        oTab = oRibbon.SelectSingleNode("c:tab[@idMso=""TabReadMessage""]", oNsMgr)
        oGrp = oTab.SelectSingleNode("c:group", oNsMgr)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnReadSaveToLordalia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnReadFindInLordalia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnReadAboutLordaLia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnPreviousEmailLordaLia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnNextEmailLordaLia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)

        oattr = CType(oGrp.Attributes.GetNamedItem("label"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)


        oTab = oRibbon.SelectSingleNode("c:tab[@idMso=""TabNewMailMessage""]", oNsMgr)
        oGrp = oTab.SelectSingleNode("c:group", oNsMgr)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnNewAddAttachment""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oBtn = oGrp.SelectSingleNode("c:button[@id=""btnNewAboutLordalia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)
        oattr = CType(oGrp.Attributes.GetNamedItem("label"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)

        ' Context menus sit outside the tabs element, so this search starts again from the
        ' document root.
        oRibbon = xmlDoc.SelectSingleNode("//c:contextMenus", oNsMgr)
        oRibbon = oRibbon.SelectSingleNode("c:contextMenu[@idMso=""ContextMenuMailItem""]", oNsMgr)
        oBtn = oRibbon.SelectSingleNode("c:button[@id=""FindInLordaLia""]", oNsMgr)
        SetButtonBranding(oBtn, sBranding)

        ' InnerXml turns the edited document back into the string Office parses.
        GetCustomUI = xmlDoc.InnerXml
        Exit Function

    End Function

    ''' <summary>
    ''' Edits the label, screentip, supertip, description and image attributes of one button in
    ''' place. Because the image attribute is rebranded too, the image name passed on for that
    ''' button changes with the branding.
    ''' </summary>
    Private Sub SetButtonBranding(oButton As XmlElement, sBranding As String)

        Dim oattr As XmlAttribute
        oattr = CType(oButton.Attributes.GetNamedItem("label"), XmlAttribute)
        ' Replace is case-sensitive, so only the exact spelling "LordaLia" is rebranded;
        ' "Lordalia" in the same text is left unchanged.
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)
        oattr = CType(oButton.Attributes.GetNamedItem("screentip"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)
        oattr = CType(oButton.Attributes.GetNamedItem("supertip"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)
        oattr = CType(oButton.Attributes.GetNamedItem("description"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)
        oattr = CType(oButton.Attributes.GetNamedItem("image"), XmlAttribute)
        oattr.Value = Replace(oattr.Value, "LordaLia", sBranding, , , CompareMethod.Binary)

    End Sub

    ''' <summary>
    ''' Office calls this on load with the ribbon object; storing it is what lets Invalidate work
    ''' later.
    ''' </summary>
    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        ribbon = ribbonUI
    End Sub

    ''' <summary>
    ''' Maps an image name to an embedded bitmap. A resource that fails to load, or a name not
    ''' listed here, gives an empty 32x32 bitmap instead of an error. Some names differ from their
    ''' resource, for example "LordaLia" returns DTTickBoxesWhite64.
    ''' </summary>
    Function GetImage(strImage As String) As System.Drawing.Bitmap
        Select Case strImage
            Case "Checklist"
                Try
                    Return My.Resources.Checklist
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "LordaLia"
                Try
                    Return My.Resources.DTTickBoxesWhite64
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "CalveTra"
                Try
                    Return My.Resources.OB64
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "Question"
                Try
                    Return My.Resources.QuestionMark
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "Find"
                Try
                    Return My.Resources.search128
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "PreviousArr"
                Try
                    Return My.Resources.PreviousArr
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "NextArr"
                Try
                    Return My.Resources.NextArr
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "UpArr"
                Try
                    Return My.Resources.UpArr
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case "DownArr"
                Try
                    Return My.Resources.DownArr
                Catch ex As Exception
                    Return New Bitmap(32, 32)
                End Try
            Case Else
                Return New Bitmap(32, 32)
        End Select
    End Function

    ''' <summary>
    ''' The context-menu item and the Read tab button share the document-ID check, TestLordalia
    ''' follows bTestMode, and every other control is enabled.
    ''' </summary>
    Public Function IsEnabled(ByVal oCtl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Select Case oCtl.Id.ToString
            Case "FindInLordaLia", "btnReadFindInLordalia"
                Return CType(FindInLordaliaEnabled(), Boolean)
            Case "TestLordalia"
                Return TestLordaliaEnabled()
            Case Else
        End Select
        Return True
    End Function


    ''' <summary>
    ''' Only TestLordalia is hidden; all other controls report visible.
    ''' </summary>
    Public Function IsVisible(ByVal oCtl As Microsoft.Office.Core.IRibbonControl) As Boolean
        Select Case oCtl.Id.ToString
            Case "TestLordalia"
                Return False
        End Select
        Return True
    End Function

    Private Function TestLordaliaEnabled() As Boolean

        Return bTestMode

    End Function

    ''' <summary>
    ''' Returns a Boolean boxed as Object, which IsEnabled casts back. The item is looked for in
    ''' order: the active window's current item, then the explorer's selection, which must hold
    ''' exactly one item, then the active inspector when no selection could be read.
    ''' </summary>
    Private Function FindInLordaliaEnabled() As Object

        Dim oExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim oSelection As Microsoft.Office.Interop.Outlook.Selection = Nothing
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim oProp As Outlook.UserProperty
        Dim lngDocID As Integer

        Try
            ' An item that is not a MailItem fails the implicit conversion, and the Catch leaves
            ' oMailItem as Nothing.
            oMailItem = Globals.ThisAddIn.Application.ActiveWindow.CurrentItem
        Catch ex As Exception
        End Try

        If oMailItem Is Nothing Then
            Try
                oExplorer = Globals.ThisAddIn.Application.ActiveExplorer
                oSelection = oExplorer.Selection
            Catch ex As Exception
                oExplorer = Nothing
            End Try

            If Not (oSelection Is Nothing) Then
                ' When zero or several items are selected, the Find controls are disabled at once
                ' without looking at any item.
                If Not (oSelection.Count = 1) Then Return False
                Try
                    oMailItem = CType(oSelection.Item(1), Outlook.MailItem)
                Catch ex As Exception

                End Try
            Else
                ' No Selection ... may be in Read Inspector format
                Try
                    ' Reached only when the explorer or its selection could not be read.
                    oInspector = Globals.ThisAddIn.Application.ActiveInspector
                    oMailItem = oInspector.CurrentItem
                Catch ex As Exception

                End Try
            End If
        End If

        ' Check that the Selected item is indeed an email ...
        If oMailItem Is Nothing Then
            Return False
        End If

        ' See whether the item is Shared with LordaLia ...
        oProp = Nothing
        Try
            ' A missing property gives Nothing or throws; either way oProp stays Nothing and the
            ' method returns False.
            oProp = oMailItem.UserProperties("LordaLiaDocID")
            If Not oProp Is Nothing Then

                ' A stored value of "0" is treated the same as having no property.
                If oProp.Value = "0" Then oProp = Nothing

            End If
        Catch ex As Exception
        End Try
        If oProp Is Nothing Then Return False

        lngDocID = 0
        Try
            ' The value is converted to Integer. For example, "1234" gives 1234 and enables the
            ' control, while "abc" throws, becomes 0 and disables it.
            lngDocID = oProp.Value
        Catch ex As Exception
            lngDocID = 0
        End Try
        If lngDocID = 0 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Click handlers named in the XML's onAction attributes; each ignores oCtl and forwards to the
    ''' matching ThisAddIn method.
    ''' </summary>
    Sub About(oCtl As IRibbonControl)
        Globals.ThisAddIn.About()
    End Sub

    Sub AddAttachment(oCtl As IRibbonControl)
        Globals.ThisAddIn.AddAttachments()
    End Sub

    Sub Trawl(oCtl As IRibbonControl)
        Globals.ThisAddIn.Trawl()
    End Sub

    Sub SaveToLordalia(oCtl As IRibbonControl)
        Globals.ThisAddIn.SaveMailToLordaLia()
    End Sub

    Sub SaveCurrentToLordalia(oCtl As IRibbonControl)
        Globals.ThisAddIn.SaveOpenMailToLordaLia()
    End Sub

    Sub FindInLordalia(oCtl As IRibbonControl)
        Globals.ThisAddIn.FindInLordalia()
    End Sub

    Sub PreviousEmail(oCtl As IRibbonControl)
        Globals.ThisAddIn.PreviousEmail()
    End Sub
    Sub NextEmail(oCtl As IRibbonControl)
        Globals.ThisAddIn.NextEmail()
    End Sub

    ''' <summary>
    ''' The right-click handler for the test control does nothing when invoked.
    ''' </summary>
    Sub TestLordaLiaRightClick(oCtl As IRibbonControl)

    End Sub

    ''' <summary>
    ''' Matches manifest resource names case-insensitively, so "noutlookaddin.lordaliaribbon.xml"
    ''' would also be found. It returns the text of the first match, or Nothing when no name
    ''' matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As IO.StreamReader = New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function


End Class
