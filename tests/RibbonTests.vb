Imports Microsoft.Office.Core
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The ribbon as Office asks it: its XML, its images and its getEnabled and getVisible.</summary>
Public Class RibbonTests
    ''' <summary>
    ''' Each call builds the explorer's ribbon XML from the shared host, with the brand from
    ''' LORDALIA_BRANDING.
    ''' </summary>
    Private Shared Function Ribbon() As XDocument
        Return XDocument.Parse(Host.Fresh().Ribbon.GetCustomUI("Microsoft.Outlook.Explorer"))
    End Function

    Private Shared Function Brandable(ByVal oXml As XDocument) As IEnumerable(Of XAttribute)
        ' Keeps only the attributes that carry visible text or an image name, since the brand
        ' appears only in these.
        Return oXml.Descendants().Attributes().Where(Function(oAttr) {"label", "screentip", "supertip", "description", "image"}.Contains(oAttr.Name.LocalName))
    End Function

    <Fact>
    Public Sub GetCustomUI_PutsTheBrandInEveryLabelTipDescriptionAndImage()
        ' Reads the unbranded XML straight from the embedded resource, to count how many
        ' attributes name LordaLia before branding.
        Dim oResource As XDocument = XDocument.Load(GetType(LordaLiaRibbon).Assembly.GetManifestResourceStream("NOutlookAddin.LordaLiaRibbon.xml"))
        Dim oBranded As IEnumerable(Of XAttribute) = Brandable(Ribbon())
        Assert.DoesNotContain(oBranded, Function(oAttr) oAttr.Value.Contains("LordaLia"))
        ' Each of those attributes must carry the brand instead, so the two counts must match.
        Assert.Equal(Brandable(oResource).Count(Function(oAttr) oAttr.Value.Contains("LordaLia")), oBranded.Count(Function(oAttr) oAttr.Value.Contains("CalveTra")))
    End Sub

    <Fact>
    Public Sub EveryCallbackOfTheXml_IsAPublicMethodOfTheRibbon()
        ' Office finds each callback by its name, so every name in these attributes must be a
        ' public method of the ribbon. The name itself is given as the failure message.
        For Each oAttr As XAttribute In Ribbon().Descendants().Attributes().Where(Function(oA) {"onLoad", "loadImage", "onAction", "getEnabled", "getVisible"}.Contains(oA.Name.LocalName))
            Assert.True(GetType(LordaLiaRibbon).GetMethod(oAttr.Value) IsNot Nothing, oAttr.Value)
        Next
    End Sub

    <Fact>
    Public Sub GetImage_GivesTheResourceForAListedName_AndABlankForAnother()
        Dim oRibbon As LordaLiaRibbon = Host.Fresh().Ribbon
        ' A listed name gives its 16 by 16 resource, and any other name still gives an image, a 32
        ' by 32 blank.
        Assert.Equal(New Size(16, 16), oRibbon.GetImage("Checklist").Size)
        Assert.Equal(New Size(32, 32), oRibbon.GetImage("Unlisted").Size)
    End Sub

    <Theory>
    <InlineData("7", True)>
    <InlineData("", False)>
    <InlineData("7 7", False)>
    <InlineData("0", False)>
    <InlineData("abc", False)>
    Public Sub Find_IsEnabledForExactlyOneSelectedMailWithADocument(ByVal sSelectedDocIDs As String, ByVal bEnabled As Boolean)
        Dim oHost As Host = Host.Fresh()
        ' Each space-separated id becomes one selected mail. "7" is one filed mail, "" selects
        ' nothing, "7 7" selects two mails, and "0" and "abc" give one mail whose id must not
        ' count.
        For Each sDocID As String In sSelectedDocIDs.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            oHost.App.ActiveExplorer.AddToSelection(oHost.AddMail("Mail", sDocID))
        Next
        ' No mail is open, so both Find controls follow the selection rule.
        Assert.Equal(bEnabled, oHost.Ribbon.IsEnabled(New RibbonControl("FindInLordaLia")))
        Assert.Equal(bEnabled, oHost.Ribbon.IsEnabled(New RibbonControl("btnReadFindInLordalia")))
    End Sub

    <Fact>
    Public Sub Find_IsEnabledForAnOpenMailWithADocument()
        Dim oHost As Host = Host.Fresh()
        oHost.AddMail("Open", "7").Display()
        ' Nothing is selected here, so the open mail's id alone enables the read-mail Find.
        Assert.True(oHost.Ribbon.IsEnabled(New RibbonControl("btnReadFindInLordalia")))
    End Sub

    <Fact>
    Public Sub TestControl_IsHiddenAndDisabled_AndOthersEnabled()
        Dim oRibbon As LordaLiaRibbon = Host.Fresh().Ribbon
        ' TestLordalia must be both hidden and disabled, while btnExAbout stands in for an
        ' ordinary control that is enabled.
        Assert.False(oRibbon.IsVisible(New RibbonControl("TestLordalia")))
        Assert.False(oRibbon.IsEnabled(New RibbonControl("TestLordalia")))
        Assert.True(oRibbon.IsEnabled(New RibbonControl("btnExAbout")))
    End Sub
End Class
