' Replacement for LordaLiaFunctions.LordaliaOutlook, the client library of the LordaLia document
' store, which no registry serves. It does the library's work on a folder of documents: each
' document is a file <number>.txt holding the mail's subject and body. What the real library shows
' in its windows, this writes to standard output; its document picker reads standard input.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace LordaLiaFunctions

    Public Class LordaliaOutlook
        Private Const DocIDProperty As String = "LordaLiaDocID"

        Private ReadOnly msVersion As String
        Private moApplication As Outlook.Application

        Public Sub New(ByVal sVersion As String, ByVal oApplication As Outlook.Application)
            msVersion = sVersion
            moApplication = oApplication
        End Sub

        ''' <summary>LORDALIA_BRANDING, else "LordaLia".</summary>
        Public ReadOnly Property Branding As String
            Get
                Dim sBranding As String = Environment.GetEnvironmentVariable("LORDALIA_BRANDING")
                If String.IsNullOrEmpty(sBranding) Then Return "LordaLia"
                Return sBranding
            End Get
        End Property

        ''' <summary>LORDALIA_STORE, else "LordaLia" in the temp folder.</summary>
        Private ReadOnly Property StoreFolder As String
            Get
                Dim sFolder As String = Environment.GetEnvironmentVariable("LORDALIA_STORE")
                If String.IsNullOrEmpty(sFolder) Then sFolder = IO.Path.Combine(IO.Path.GetTempPath(), "LordaLia")
                IO.Directory.CreateDirectory(sFolder)
                Return sFolder
            End Get
        End Property

        Private Function DocumentFile(ByVal lngDocID As Integer) As String
            Return IO.Path.Combine(StoreFolder, lngDocID.ToString & ".txt")
        End Function

        ''' <summary>The mail's document number; 0 when it has none.</summary>
        Private Shared Function GetDocID(ByVal oMail As Outlook.MailItem) As Integer
            Dim oProp As Outlook.UserProperty = oMail.UserProperties(DocIDProperty)
            Dim lngDocID As Integer
            If oProp Is Nothing OrElse Not Integer.TryParse(CStr(oProp.Value), lngDocID) Then Return 0
            Return lngDocID
        End Function

        Private Function OpenMail() As Outlook.MailItem
            Dim oInspector As Outlook.Inspector = moApplication.ActiveInspector
            If oInspector Is Nothing Then Return Nothing
            Return TryCast(oInspector.CurrentItem, Outlook.MailItem)
        End Function

        Private Function SelectedMails() As List(Of Outlook.MailItem)
            Return moApplication.ActiveExplorer.Selection.OfType(Of Outlook.MailItem).ToList
        End Function

        Public Sub SaveMailToLordalia()
            Dim oMails As List(Of Outlook.MailItem) = SelectedMails()
            If oMails.Count = 0 Then
                Console.WriteLine("No mail is selected.")
                Return
            End If
            For Each oMail As Outlook.MailItem In oMails
                SaveMail(oMail)
            Next
        End Sub

        Public Sub SaveOpenMailToLordalia()
            Dim oMail As Outlook.MailItem = OpenMail()
            If oMail Is Nothing Then
                Console.WriteLine("No mail is open.")
                Return
            End If
            SaveMail(oMail)
        End Sub

        ''' <summary>Files the mail as a new document, unless it is filed already.</summary>
        Private Sub SaveMail(ByVal oMail As Outlook.MailItem)
            Dim lngDocID As Integer = GetDocID(oMail)
            If lngDocID <> 0 Then
                Console.WriteLine("""" & oMail.Subject & """ is filed already as document " & lngDocID & ".")
                Return
            End If
            lngDocID = 1
            For Each sFile As String In IO.Directory.GetFiles(StoreFolder, "*.txt")
                Dim lngExisting As Integer
                If Integer.TryParse(IO.Path.GetFileNameWithoutExtension(sFile), lngExisting) Then lngDocID = Math.Max(lngDocID, lngExisting + 1)
            Next
            IO.File.WriteAllText(DocumentFile(lngDocID), oMail.Subject & Environment.NewLine & oMail.Body)
            Dim oProp As Outlook.UserProperty = oMail.UserProperties(DocIDProperty)
            If oProp Is Nothing Then oProp = oMail.UserProperties.Add(DocIDProperty, Outlook.OlUserPropertyType.olText)
            oProp.Value = lngDocID.ToString
            oMail.Save()
            Console.WriteLine("""" & oMail.Subject & """ filed as document " & lngDocID & ".")
        End Sub

        ''' <summary>Shows the document of the open mail, else of the one selected mail.</summary>
        Public Sub FindMailInLordalia()
            Dim oMail As Outlook.MailItem = OpenMail()
            If oMail Is Nothing Then
                Dim oMails As List(Of Outlook.MailItem) = SelectedMails()
                If oMails.Count <> 1 Then
                    Console.WriteLine("Select one mail.")
                    Return
                End If
                oMail = oMails(0)
            End If
            Dim lngDocID As Integer = GetDocID(oMail)
            Dim sFile As String = DocumentFile(lngDocID)
            If lngDocID = 0 Then
                Console.WriteLine("""" & oMail.Subject & """ is not filed.")
            ElseIf Not IO.File.Exists(sFile) Then
                Console.WriteLine("Document " & lngDocID & " is not found.")
            Else
                Console.WriteLine("Document " & lngDocID & ": " & sFile & ": " & IO.File.ReadAllLines(sFile)(0))
            End If
        End Sub

        ''' <summary>Reports which mails of the current folder are filed.</summary>
        ''' <remarks>The add-in passes False for both flags, whose use is not known here; they are not read.</remarks>
        Public Sub CheckMailInLordalia(ByVal bFlag1 As Boolean, ByVal bFlag2 As Boolean)
            Dim intFiled As Integer = 0
            Dim intMails As Integer = 0
            For Each oMail As Outlook.MailItem In moApplication.ActiveExplorer.CurrentFolder.Items.OfType(Of Outlook.MailItem)
                intMails += 1
                Dim lngDocID As Integer = GetDocID(oMail)
                If lngDocID <> 0 AndAlso IO.File.Exists(DocumentFile(lngDocID)) Then
                    intFiled += 1
                Else
                    Console.WriteLine("Not filed: " & oMail.Subject)
                End If
            Next
            Console.WriteLine(intFiled & " of " & intMails & " filed.")
        End Sub

        ''' <summary>Attaches the document whose number is read from standard input to the open mail.</summary>
        Public Sub AddAttachmentsFromLordaLia()
            Dim oMail As Outlook.MailItem = OpenMail()
            If oMail Is Nothing Then
                Console.WriteLine("No mail is open.")
                Return
            End If
            Console.WriteLine("Document number to attach:")
            Dim lngDocID As Integer
            If Not Integer.TryParse(Console.ReadLine(), lngDocID) OrElse Not IO.File.Exists(DocumentFile(lngDocID)) Then
                Console.WriteLine("No such document; nothing attached.")
                Return
            End If
            oMail.Attachments.Add(DocumentFile(lngDocID))
            Console.WriteLine("Document " & lngDocID & " attached.")
        End Sub

        Public Sub PreviousEmail()
            ShowNeighbour(-1)
        End Sub

        Public Sub NextEmail()
            ShowNeighbour(1)
        End Sub

        ''' <summary>Shows the open mail's neighbour in its folder in place of the open mail.</summary>
        Private Sub ShowNeighbour(ByVal intStep As Integer)
            Dim oMail As Outlook.MailItem = OpenMail()
            Dim oFolder As Outlook.Folder = Nothing
            If oMail IsNot Nothing Then oFolder = TryCast(oMail.Parent, Outlook.Folder)
            If oFolder Is Nothing Then
                Console.WriteLine("No mail of a folder is open.")
                Return
            End If
            Dim intIndex As Integer = oFolder.Items.IndexOf(oMail) + 1 + intStep
            If intIndex < 1 OrElse intIndex > oFolder.Items.Count Then
                Console.WriteLine("There is no " & If(intStep < 0, "previous", "next") & " mail.")
                Return
            End If
            Dim oNeighbour As Outlook.MailItem = CType(oFolder.Items(intIndex), Outlook.MailItem)
            moApplication.ActiveInspector.Close(Outlook.OlInspectorClose.olDiscard)
            oNeighbour.Display()
            Console.WriteLine("Showing """ & oNeighbour.Subject & """.")
        End Sub

        Public Sub About()
            Console.WriteLine(Branding & " Office Integration " & msVersion & ", store " & StoreFolder)
        End Sub

        Public Sub CloseAddin()
            moApplication = Nothing
        End Sub
    End Class

End Namespace
