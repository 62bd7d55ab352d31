' Gives access to the add-in's ribbons per Outlook window, looked up by the inspector or explorer
' that shows them.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Tools.Ribbon

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
Friend NotInheritable Class ThisRibbonCollection

    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)

        MyBase.New(factory)

    End Sub

    ''' <summary>
    ''' Both Default overloads pass the window object to GetRibbonContextCollection as the context,
    ''' so callers can index with either an inspector or an explorer.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As NOutlookAddin.ThisRibbonCollection
        Get
            Return Me.GetRibbonContextCollection(Of NOutlookAddin.ThisRibbonCollection)(inspector)
        End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As NOutlookAddin.ThisRibbonCollection
        Get
            Return Me.GetRibbonContextCollection(Of NOutlookAddin.ThisRibbonCollection)(explorer)
        End Get
    End Property


End Class
