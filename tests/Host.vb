Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays Outlook and the VSTO runtime: builds the stand-in Outlook, loads the add-in into it, hands
''' the ribbon its IRibbonUI and raises Outlook's Startup. Globals take one add-in per AppDomain, so
''' the tests share one Host, and a test that needs a fresh load makes one in a domain of its own.
''' </summary>
Public Class Host
    Inherits MarshalByRefObject
    Implements IRibbonUI

    Public Shared ReadOnly Store As String = IO.Path.Combine(IO.Path.GetTempPath(), "LordaLiaTests" & Process.GetCurrentProcess().Id)
    Public Shared ReadOnly Marker As String = IO.Path.GetTempPath() & "WLOffice" & Process.GetCurrentProcess().Id & ".txt"
    Private Shared moShared As Host

    Public ReadOnly App As Outlook.Application
    Public ReadOnly AddIn As ThisAddIn
    Public ReadOnly Ribbon As LordaLiaRibbon
    Public ReadOnly Invalidated As New List(Of String)

    Public Sub New(ByVal sVersion As String)
        Environment.SetEnvironmentVariable("LORDALIA_STORE", Store)
        Environment.SetEnvironmentVariable("LORDALIA_BRANDING", "CalveTra")
        App = New Outlook.Application(sVersion)
        AddIn = New ThisAddIn(New Microsoft.Office.Tools.Outlook.Factory, App)
        AddIn.Load()
        Ribbon = CType(AddIn.RequestRibbon(), LordaLiaRibbon)
        Ribbon.Ribbon_Load(Me)
        App.RaiseStartup()
    End Sub

    ''' <summary>The add-in every test shares, with an empty folder, store and marker.</summary>
    Public Shared Function Fresh() As Host
        If moShared Is Nothing Then moShared = New Host("16.0.0.0")
        moShared.Clear()
        Return moShared
    End Function

    ''' <summary>A host in an AppDomain of its own.</summary>
    Public Shared Function InNewDomain(ByVal sVersion As String) As Host
        Dim oDomain As AppDomain = AppDomain.CreateDomain("Outlook " & sVersion, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Return CType(oDomain.CreateInstanceAndUnwrap(GetType(Host).Assembly.FullName, GetType(Host).FullName, False, 0, Nothing, {sVersion}, Nothing, Nothing), Host)
    End Function

    Private Sub Clear()
        App.ActiveExplorer.ClearSelection()
        App.ActiveExplorer.CurrentFolder.Items.Clear()
        While App.ActiveInspector IsNot Nothing
            App.ActiveInspector.Close(Outlook.OlInspectorClose.olDiscard)
        End While
        If IO.Directory.Exists(Store) Then IO.Directory.Delete(Store, True)
        IO.File.Delete(Marker)
        Invalidated.Clear()
    End Sub

    Public Function AddMail(ByVal sSubject As String, Optional ByVal sDocID As String = Nothing) As Outlook.MailItem
        Dim oMail As Outlook.MailItem = App.ActiveExplorer.CurrentFolder.Items.Add()
        oMail.Subject = sSubject
        oMail.Body = "Body of " & sSubject
        If sDocID IsNot Nothing Then oMail.UserProperties.Add("LordaLiaDocID", Outlook.OlUserPropertyType.olText).Value = sDocID
        Return oMail
    End Function

    ''' <summary>What an action prints, with sInput as its standard input.</summary>
    Public Shared Function Output(ByVal oAction As Action, Optional ByVal sInput As String = "") As String
        Dim oWriter As New IO.StringWriter
        Dim oOut As IO.TextWriter = Console.Out
        Dim oIn As IO.TextReader = Console.In
        Console.SetOut(oWriter)
        Console.SetIn(New IO.StringReader(sInput))
        Try
            oAction()
        Finally
            Console.SetOut(oOut)
            Console.SetIn(oIn)
        End Try
        Return oWriter.ToString
    End Function

    ''' <summary>What a step run on this host prints; a step for another domain is a Shared method.</summary>
    Public Function Run(ByVal oStep As Action(Of Host)) As String
        Return Output(Sub() oStep(Me))
    End Function

    Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
        Invalidated.Add(ControlID)
    End Sub
End Class
