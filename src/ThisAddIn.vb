' Hosts the add-in inside Outlook: it builds the ribbon object, puts the add-in folder on the
' process PATH, and creates the moDL object that does the actual work. Every command method first
' marks the process as active through a per-process text file in the temp folder, then delegates
' to moDL. At Startup, SetAddinLocation runs before moDL is constructed, so the folder is already
' on PATH at that moment. On Quit and Shutdown the code closes moDL, removes the toolbar, clears
' the marker file and drops its references. Each cleanup step is wrapped in its own Try.
Imports System.IO
''' <summary>
''' VSTO entry class that wires Outlook events, adds the pre-ribbon toolbar, and routes every ribbon
''' or toolbar command to a single LordaliaOutlook instance.
''' </summary>
<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' Created in InitializeControls and disposed in OnShutdown; BeginInitialization and
    ''' EndInitialization dereference it, so they rely on InitializeControls having run first.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
    ''' <summary>
    ''' Assigned in Initialize; the Handles clauses below only fire while it holds the host
    ''' Application, and setting it to Nothing in Application_Quit detaches them.
    ''' </summary>
    Friend WithEvents Application As Microsoft.Office.Interop.Outlook.Application
    ''' <summary>
    ''' Set only by CreateRibbonExtensibilityObject; the handlers that invalidate ribbon controls
    ''' wrap the call in Try, so a missing ribbon is silently ignored.
    ''' </summary>
    Private mRibbonUI As LordaLiaRibbon
    ''' <summary>
    ''' Created in ThisAddIn_Startup and cleared on Quit or Shutdown; the command methods use it
    ''' without a Nothing check, so they depend on Startup having run and cleanup not yet having
    ''' happened.
    ''' </summary>
    Friend moDL As LordaLiaFunctions.LordaliaOutlook

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Outlook.Factory, ByVal serviceProvider As Global.System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' Stored globally because InitializeControls builds CustomTaskPanes through
        ' Globals.Factory.
        Globals.Factory = factory
    End Sub

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.Outlook.Application)(GetType(Global.Microsoft.Office.Interop.Outlook.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        ' Cached data is filled before controls exist, and controls are created before
        ' BeginInitialization calls BeginInit on CustomTaskPanes.
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which is what runs ThisAddIn_Startup.
        Me.OnStartup()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' With no data host there is no cache to fill, so initialization simply continues.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeData()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        ' Paired with EndInitialization, which ends in the reverse order: the collection first,
        ' then the add-in.
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub EndInitialization()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' The task panes are disposed before the base shutdown runs.
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub


    Private WithEvents btnSaveLordaLiaMail As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnAbout As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnTrawl As Microsoft.Office.Core.CommandBarButton

    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        ' Kept in mRibbonUI so the Outlook event handlers can later invalidate individual ribbon
        ' controls.
        mRibbonUI = New LordaLiaRibbon
        Return mRibbonUI
    End Function

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' The folder is added to PATH before moDL is created, so it is already present during
        ' construction.
        SetAddinLocation()
        moDL = New LordaLiaFunctions.LordaliaOutlook(My.Application.Info.Version.ToString, Application)
        ' A marker file left for this process id with the add-in's own text is removed, so the
        ' process starts out as inactive.
        If IsWLActive() = 1 Then
            SetWLInActive()
        End If
    End Sub


    ''' <summary>
    ''' CloseAddin failures are swallowed, and moDL is cleared whether or not closing succeeded.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        If moDL IsNot Nothing Then
            Try
                moDL.CloseAddin()
            Catch ex As Exception

            End Try
        End If

        Try
            moDL = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Application_ItemContextMenuDisplay _
        (ByVal CommandBar As Microsoft.Office.Core.CommandBar, ByVal Selection As Microsoft.Office.Interop.Outlook.Selection) _
        Handles Application.ItemContextMenuDisplay
        Try
            ' Invalidating "FindInLordaLia" makes the ribbon re-query that control's callbacks
            ' each time an item context menu opens.
            mRibbonUI.Invalidate("FindInLordaLia")
        Catch ex As Exception

        End Try


    End Sub

    Private Sub Application_ItemLoad(ByVal Item As Object) Handles Application.ItemLoad
        Try
            ' Each loaded item triggers the same re-query for "btnReadFindInLordalia".
            mRibbonUI.Invalidate("btnReadFindInLordalia")
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Each cleanup step has its own Try, so a failure in one step still lets the later steps run.
    ''' </summary>
    Private Sub Application_Quit() Handles Application.Quit
        Try
            If moDL IsNot Nothing Then
                moDL.CloseAddin()
            End If
        Catch ex As Exception

        End Try

        Try
            moDL = Nothing
        Catch ex As Exception

        End Try

        Try

            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer
            Dim toolbars As Microsoft.Office.Core.CommandBars
            ' The toolbar is looked up by name in every explorer window and deleted wherever it is
            ' found.
            For Each explorer In Application.Explorers
                toolbars = explorer.CommandBars
                If toolbars.Item("LordaLiaWD") IsNot Nothing Then
                    toolbars.Item("LordaLiaWD").Delete()
                End If
            Next


        Catch ex As Exception

        End Try

        Try
            ' TermVM is only called when the marker holds this add-in's own text (value 1); the
            ' marker is deleted first.
            If IsWLActive() = 1 Then
                SetWLInActive()
                WL.CClasseWDL.TermVM()
            End If
        Catch ex As Exception

        End Try

        ' Buttons and moDL are released only when no explorer windows remain; otherwise only
        ' Application is released.
        If Application.Explorers.Count = 0 Then
            Try
                btnSaveLordaLiaMail = Nothing
                btnAbout = Nothing
                btnTrawl = Nothing
                moDL = Nothing
                Application = Nothing
            Catch ex As Exception

            End Try
        Else
            Try
                Application = Nothing
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub Application_Startup() Handles Application.Startup
        Dim intVersion As Double
        intVersion = Val(Application.Version.Substring(0, Application.Version.IndexOf(".")))
        If intVersion > 13 Then
            Exit Sub
        End If
        Dim ActiveExplorer As Microsoft.Office.Interop.Outlook.Explorer
        Dim toolbars As Microsoft.Office.Core.CommandBars
        Dim toolbar As Microsoft.Office.Core.CommandBar

        ActiveExplorer = Application.ActiveExplorer
        Try
            toolbars = ActiveExplorer.CommandBars
            ' In CommandBars.Add the arguments are name, position, menu bar and temporary; True
            ' for temporary means Outlook does not keep the toolbar between sessions.
            toolbar = toolbars.Add("LordaLiaWD", Microsoft.Office.Core.MsoBarPosition.msoBarTop, False, True)
            ' The final True marks each button as temporary; the buttons appear in the order Save,
            ' Check Filing, About.
            btnSaveLordaLiaMail = DirectCast(toolbar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, True), Microsoft.Office.Core.CommandBarButton)
            btnTrawl = DirectCast(toolbar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, True), Microsoft.Office.Core.CommandBarButton)
            btnAbout = DirectCast(toolbar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, True), Microsoft.Office.Core.CommandBarButton)
            ' BeginGroup draws a separator before each button, and the Click handlers are attached
            ' through the WithEvents fields.
            With btnSaveLordaLiaMail
                .Caption = "Save to Lordalia"
                .Tag = "Save LordaLia Mail [WD]"
                .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                .FaceId = 721
                .TooltipText = "Save To LordaLia"
                .BeginGroup = True
                .Visible = True
            End With
            With btnAbout
                .Caption = "About"
                .Tag = "About LordaLia Mail [WD]"
                .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                .FaceId = 49
                .TooltipText = "About LordaLia Office Integration"
                .BeginGroup = True
                .Visible = True
            End With
            With btnTrawl
                .Caption = "Check Filing"
                .Tag = "Check Inbox [WD]"
                .Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                .FaceId = 527
                .TooltipText = "Check Inbox for Assigned Documents"
                .BeginGroup = True
                .Visible = True
            End With
            toolbar.Visible = True
        Catch ex As Exception

        End Try

    End Sub


    Private Sub btnSaveLordaLiaMail_Click _
        (ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnSaveLordaLiaMail.Click
        ' The process is marked active before moDL runs the command; every command except About
        ' follows this pattern.
        SetWLActive()
        moDL.SaveMailToLordalia()
    End Sub

    Private Sub btnAbout_Click _
      (ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnAbout.Click
        ' About refreshes PATH instead of marking the process active; repeating this is harmless
        ' because AddPathToEnvPath skips folders already present.
        SetAddinLocation()
        moDL.About()
    End Sub

    Public Sub SaveMailToLordaLia()
        SetWLActive()
        moDL.SaveMailToLordalia()
    End Sub

    Public Sub About()
        SetAddinLocation()
        moDL.About()
    End Sub

    ''' <summary>
    ''' Not marked Public, so it has the class default access; otherwise it matches
    ''' SaveMailToLordaLia but calls moDL's open-mail variant.
    ''' </summary>
    Sub SaveOpenMailToLordaLia()
        SetWLActive()
        moDL.SaveOpenMailToLordalia()
    End Sub
    Public Sub Trawl()
        SetWLActive()
        ' The toolbar's Check Filing button reaches this method through btnTrawl_Click.
        moDL.CheckMailInLordalia(False, False)
    End Sub

    Private Sub btnTrawl_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnTrawl.Click
        Trawl()
    End Sub

    Sub AddAttachments()
        SetWLActive()
        ' Same pattern as the other commands: mark the process active, then delegate.
        moDL.AddAttachmentsFromLordaLia()
    End Sub

    Public Sub FindInLordalia()
        SetWLActive()
        moDL.FindMailInLordalia()

    End Sub

    Sub PreviousEmail()
        SetWLActive()
        moDL.PreviousEmail()
    End Sub

    Sub NextEmail()
        SetWLActive()
        moDL.NextEmail()
    End Sub

    ''' <summary>
    ''' The folder is taken from the assembly's CodeBase, then from the current directory, then from
    ''' the SystemX86 folder. The first non-empty one is added to PATH, and the method returns. The
    ''' registry walk below runs only if all three come back empty.
    ''' </summary>
    Public Sub SetAddinLocation()
        Dim varRegValue As Object
        Dim strKeyname As String
        Dim strManifestName As String
        Dim objSubKey As Microsoft.Win32.RegistryKey
        Dim objNextSubKey As Microsoft.Win32.RegistryKey
        Dim colSubKeyNames() As String
        Dim intMark As Integer
        Dim strDirectory As String = ""
        Dim strAssemblyName As String = ""
        Dim uri As System.Uri
        Try
            ' GetName().ToString returns a display name such as "Name, Version=..., Culture=...";
            ' everything from the first comma on is cut, leaving the simple name.
            strAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
            If String.IsNullOrEmpty(strAssemblyName) Then
                strAssemblyName = ""
            End If
            If strAssemblyName.IndexOf(",") >= 0 Then
                strAssemblyName = strAssemblyName.Substring(0, strAssemblyName.IndexOf(","))
            End If
            uri = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            strDirectory = uri.LocalPath
            intMark = strDirectory.LastIndexOf("\")
            If intMark >= 0 Then
                strDirectory = strDirectory.Substring(0, intMark)
            End If
        Catch ex As Exception

        End Try

        ' The current directory is used only when the CodeBase step failed or returned an empty
        ' string.
        If strDirectory = "" Then
            Try
                strDirectory = System.IO.Directory.GetCurrentDirectory()
            Catch ex As Exception

            End Try

        End If

        If strDirectory = "" Then
            Try
                strDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
            Catch ex As Exception
                strDirectory = ""
            End Try

        End If
        ' The registry search is skipped whenever any of the three folder sources produced a
        ' value.
        If strDirectory <> "" Then
            AddPathToEnvPath(strDirectory)
            Exit Sub
        End If

        objSubKey = Nothing
        Try
            ' strDirectory is always empty from here on, so each fallback AddPathToEnvPath call
            ' below leaves PATH unchanged.
            objSubKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(strDirectory)
            Return
        End Try

        If objSubKey Is Nothing Then
            AddPathToEnvPath(strDirectory)
            Return
        End If

        Try
            objSubKey = objSubKey.OpenSubKey("Microsoft", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(strDirectory)
            Return
        End Try

        If objSubKey Is Nothing Then
            AddPathToEnvPath(strDirectory)
            Return
        End If

        Try
            objSubKey = objSubKey.OpenSubKey("Office", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(strDirectory)
            Return
        End Try

        If objSubKey Is Nothing Then
            AddPathToEnvPath(strDirectory)
            Return
        End If


        Try
            ' The search walks HKCU\Software\Microsoft\Office\Excel\Addins; a missing key at any
            ' level ends the search.
            objSubKey = objSubKey.OpenSubKey("Excel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)

        Catch ex As Exception
            AddPathToEnvPath(strDirectory)
            Return
        End Try

        If objSubKey Is Nothing Then
            AddPathToEnvPath(strDirectory)
            Return
        End If

        Try

            objSubKey = objSubKey.OpenSubKey("Addins", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            AddPathToEnvPath(strDirectory)
            Return
        End Try
        If objSubKey Is Nothing Then
            AddPathToEnvPath(strDirectory)
            Return
        End If

        ' With no add-in subkeys there are no manifests to inspect.
        If objSubKey.GetSubKeyNames.Length = 0 Then
            AddPathToEnvPath(strDirectory)
            Return
        End If
        colSubKeyNames = objSubKey.GetSubKeyNames
        For Each strKeyname In colSubKeyNames
            objNextSubKey = Nothing
            Try
                ' A subkey that cannot be opened stays Nothing and is skipped.
                objNextSubKey = objSubKey.OpenSubKey(strKeyname, Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception

            End Try
            If objNextSubKey IsNot Nothing Then
                varRegValue = Nothing
                Try
                    varRegValue = objNextSubKey.GetValue("manifest")
                Catch ex As Exception

                End Try
                If varRegValue IsNot Nothing Then
                    strManifestName = ""
                    Try
                        strManifestName = varRegValue.ToString
                    Catch ex As Exception

                    End Try
                    If String.IsNullOrEmpty(strManifestName) Then
                        strManifestName = ""
                    End If
                    If strManifestName.IndexOf(strAssemblyName & ".vsto", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                        If strManifestName.IndexOf("file:///", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            strManifestName = strManifestName.Substring(8).Replace("/", "\")
                        End If
                        strManifestName = strManifestName.Substring(0, strManifestName.LastIndexOf("\"))
                        ' Every matching subkey adds its folder, so several matches can add
                        ' several folders.
                        AddPathToEnvPath(strManifestName)
                    Else
                        strManifestName = ""
                    End If
                End If
            End If
        Next
        AddPathToEnvPath(strDirectory)
    End Sub


    ''' <summary>
    ''' Appends sPath only if it is not already present. The check is case-insensitive and includes
    ''' the trailing ";". The value is built from this process's PATH and written only to it, so
    ''' nothing outlives the process. Example: process "C:\A;C:\B" plus "C:\Addin" gives a
    ''' process PATH of "C:\A;C:\B;C:\Addin". An empty sPath changes nothing.
    ''' </summary>
    Private Sub AddPathToEnvPath(ByVal sPath As String)
        Try
            If sPath <> "" Then
                Dim strNewPath As String
                strNewPath = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
                strNewPath = strNewPath & ";"
                If strNewPath.ToLower.IndexOf((sPath & ";").ToLower) < 0 Then
                    strNewPath = strNewPath & sPath
                    Environment.SetEnvironmentVariable("PATH", strNewPath, EnvironmentVariableTarget.Process)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' The marker is written only when IsWLActive returns 0; a file holding other text (value 2) is
    ''' left untouched.
    ''' </summary>
    Public Sub SetWLActive()
        If IsWLActive() = 0 Then
            Try

                Dim intProcessId As Integer = System.Diagnostics.Process.GetCurrentProcess().Id
                ' The file name is the temp path plus "WLOffice", the process id and ".txt"; for
                ' process 4321 this gives "...\Temp\WLOffice4321.txt". WriteAllText with UTF8
                ' writes a byte order mark, and ReadAllText strips it, so the comparison in
                ' IsWLActive still matches.
                System.IO.File.WriteAllText(IO.Path.GetTempPath() & "WLOffice" & intProcessId.ToString & ".txt", "NOutlookAddin2010", System.Text.Encoding.UTF8)
            Catch ex As Exception

            End Try
        End If

    End Sub

    Public Sub SetWLInActive()
        Try
            Dim intProcessId As Integer = System.Diagnostics.Process.GetCurrentProcess().Id
            ' File.Delete does not throw when the file is missing, so calling this while inactive
            ' is harmless.
            System.IO.File.Delete(IO.Path.GetTempPath() & "WLOffice" & intProcessId.ToString & ".txt")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the marker file for this process is missing, empty or unreadable; 1 when it
    ''' holds exactly "NOutlookAddin2010"; and 2 for any other text.
    ''' </summary>
    Public Function IsWLActive() As Integer
        Dim intProcessId As Integer
        Try
            intProcessId = System.Diagnostics.Process.GetCurrentProcess().Id
        Catch ex As Exception
            Return 0
        End Try
        Dim stTxt As String = ""
        Try
            ' A missing file raises an exception here, which is swallowed; stTxt stays empty and
            ' the function returns 0.
            stTxt = System.IO.File.ReadAllText(IO.Path.GetTempPath() & "WLOffice" & intProcessId.ToString & ".txt")
        Catch ex As Exception

        End Try
        If stTxt = "" Then
            Return 0
        End If
        If stTxt = "NOutlookAddin2010" Then
            Return 1
        End If
        Return 2
    End Function

End Class
