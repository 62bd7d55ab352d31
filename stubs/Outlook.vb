' Stand-in for Outlook (Microsoft.Office.Interop.Outlook), the host program, which is not on this
' machine. It holds one folder of mails in memory, the explorers with their selection and command
' bars, and the open inspectors; the program that plays Outlook's part raises its events.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
    End Enum

    Public Enum OlInspectorClose
        olDiscard = 1
    End Enum

    Public Class Application
        Implements IServiceProvider

        Public Event Startup()
        Public Event Quit()
        Public Event ItemLoad(ByVal Item As Object)
        Public Event ItemContextMenuDisplay(ByVal CommandBar As CommandBar, ByVal Selection As Selection)

        Private ReadOnly moInspectors As New List(Of Inspector)

        ''' <summary>Outlook of that version, with one explorer showing one empty folder.</summary>
        Public Sub New(ByVal sVersion As String)
            Version = sVersion
            Explorers.Add(New Folder(Me))
        End Sub

        Public ReadOnly Property Version As String
        Public ReadOnly Property Explorers As New Explorers

        Public Function ActiveExplorer() As Explorer
            If Explorers.Count = 0 Then Return Nothing
            Return Explorers(1)
        End Function

        Public Function ActiveInspector() As Inspector
            If moInspectors.Count = 0 Then Return Nothing
            Return moInspectors(moInspectors.Count - 1)
        End Function

        Public Function ActiveWindow() As Object
            If moInspectors.Count > 0 Then Return ActiveInspector()
            Return ActiveExplorer()
        End Function

        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            ' ItemType is ignored and a mail is always made, unlike Outlook, which creates an item
            ' of the requested type.
            Return New MailItem(Me, Nothing)
        End Function

        Friend Sub OpenInspector(ByVal oItem As Object)
            moInspectors.Add(New Inspector(oItem, moInspectors))
            RaiseItemLoad(oItem)
        End Sub

        Public Sub RaiseStartup()
            RaiseEvent Startup()
        End Sub

        Public Sub RaiseQuit()
            RaiseEvent Quit()
        End Sub

        Public Sub RaiseItemLoad(ByVal oItem As Object)
            RaiseEvent ItemLoad(oItem)
        End Sub

        Public Sub RaiseItemContextMenuDisplay(ByVal oCommandBar As CommandBar, ByVal oSelection As Selection)
            RaiseEvent ItemContextMenuDisplay(oCommandBar, oSelection)
        End Sub

        ''' <summary>Hands this Outlook to the add-in, as the VSTO runtime's host item provider does.</summary>
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            If serviceType Is GetType(Application) Then Return Me
            Return Nothing
        End Function
    End Class

    Public Class Explorers
        Inherits OfficeCollection(Of Explorer)

        Public Shadows Function Add(ByVal Folder As Folder) As Explorer
            Dim oExplorer As New Explorer(Folder)
            MyBase.Add(oExplorer)
            Return oExplorer
        End Function
    End Class

    Public Class Explorer
        Friend Sub New(ByVal oFolder As Folder)
            CurrentFolder = oFolder
        End Sub

        Public ReadOnly Property CurrentFolder As Folder
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property Selection As New Selection

        Public Sub AddToSelection(ByVal Item As Object)
            Selection.Add(Item)
        End Sub

        Public Sub ClearSelection()
            Selection.Clear()
        End Sub
    End Class

    Public Class Selection
        Inherits OfficeCollection(Of Object)
    End Class

    Public Class Inspector
        Private ReadOnly moOpen As List(Of Inspector)

        Friend Sub New(ByVal oItem As Object, ByVal oOpen As List(Of Inspector))
            CurrentItem = oItem
            moOpen = oOpen
        End Sub

        Public ReadOnly Property CurrentItem As Object

        Public Sub Close(ByVal SaveMode As OlInspectorClose)
            ' SaveMode is ignored and the window just goes. In Outlook it decides whether changes
            ' are saved, discarded or prompted for.
            moOpen.Remove(Me)
        End Sub
    End Class

    Public Class Folder
        Friend Sub New(ByVal oApplication As Application)
            Items = New Items(oApplication, Me)
        End Sub

        Public ReadOnly Property Items As Items
    End Class

    Public Class Items
        Inherits OfficeCollection(Of Object)

        Private ReadOnly moApplication As Application
        Private ReadOnly moFolder As Folder

        Friend Sub New(ByVal oApplication As Application, ByVal oFolder As Folder)
            moApplication = oApplication
            moFolder = oFolder
        End Sub

        ''' <summary>A new mail in this folder.</summary>
        Public Shadows Function Add() As MailItem
            Dim oMail As New MailItem(moApplication, moFolder)
            MyBase.Add(oMail)
            Return oMail
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly moApplication As Application

        Friend Sub New(ByVal oApplication As Application, ByVal oFolder As Folder)
            moApplication = oApplication
            Parent = oFolder
        End Sub

        ''' <summary>The folder holding the mail; Nothing for a new mail.</summary>
        Public ReadOnly Property Parent As Object
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public ReadOnly Property UserProperties As New UserProperties
        Public ReadOnly Property Attachments As New Attachments

        ''' <summary>The mail lives in memory only, so there is nothing to write.</summary>
        Public Sub Save()
        End Sub

        Public Sub Display()
            moApplication.OpenInspector(Me)
        End Sub
    End Class

    Public Class UserProperties
        Private ReadOnly moProperties As New List(Of UserProperty)

        ''' <summary>The property of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal Index As String) As UserProperty
            Get
                Return moProperties.Find(Function(oProp) oProp.Name = Index)
            End Get
        End Property

        Public Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType) As UserProperty
            ' The type argument is ignored, and any object can be stored as Value. Outlook creates
            ' the property with the given type.
            Dim oProp As New UserProperty(Name)
            moProperties.Add(oProp)
            Return oProp
        End Function
    End Class

    Public Class UserProperty
        Friend Sub New(ByVal sName As String)
            Name = sName
        End Sub

        Public ReadOnly Property Name As String
        Public Property Value As Object
    End Class

    Public Class Attachments
        Inherits OfficeCollection(Of Attachment)

        Public Shadows Function Add(ByVal Source As String) As Attachment
            ' Only the file name is recorded and the file is never read. Outlook copies the file's
            ' contents into the mail.
            Dim oAttachment As New Attachment(IO.Path.GetFileName(Source))
            MyBase.Add(oAttachment)
            Return oAttachment
        End Function
    End Class

    Public Class Attachment
        Friend Sub New(ByVal sFileName As String)
            FileName = sFileName
        End Sub

        Public ReadOnly Property FileName As String
    End Class

End Namespace
