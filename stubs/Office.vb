' Stand-in for Office's shared library (Microsoft.Office.Core): the ribbon interfaces Office calls
' and hands in, and the command bars of the old toolbars. Office itself is not on this machine; this
' holds the members the add-in calls, and pressing a button (Execute) as Office does.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub InvalidateControl(ByVal ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    ''' <summary>The control Office hands to a ribbon callback.</summary>
    Public Class RibbonControl
        Implements IRibbonControl

        Public Sub New(ByVal sId As String)
            Id = sId
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
    End Class

    ''' <summary>Office's collections count from 1.</summary>
    Public Class OfficeCollection(Of T)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
    End Class

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Private ReadOnly moBars As New List(Of CommandBar)

        ''' <summary>The bar of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal Index As String) As CommandBar
            Get
                Return moBars.Find(Function(oBar) oBar.Name = Index)
            End Get
        End Property

        Public Function Add(ByVal Name As String, ByVal Position As MsoBarPosition, ByVal MenuBar As Boolean, ByVal Temporary As Boolean) As CommandBar
            Dim oBar As New CommandBar(Name, moBars)
            moBars.Add(oBar)
            Return oBar
        End Function
    End Class

    Public Class CommandBar
        Private ReadOnly moOwner As List(Of CommandBar)

        Friend Sub New(ByVal sName As String, ByVal oOwner As List(Of CommandBar))
            Name = sName
            moOwner = oOwner
        End Sub

        Public ReadOnly Property Name As String
        Public Property Visible As Boolean
        Public ReadOnly Property Controls As New CommandBarControls

        Public Sub Delete()
            moOwner.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits OfficeCollection(Of CommandBarButton)

        Public Shadows Function Add(ByVal Type As MsoControlType, ByVal Id As Object, ByVal Parameter As Object, ByVal Before As Object, ByVal Temporary As Object) As CommandBarButton
            Dim oButton As New CommandBarButton
            MyBase.Add(oButton)
            Return oButton
        End Function
    End Class

    Public Class CommandBarButton
        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Property Caption As String
        Public Property Tag As String
        Public Property Style As MsoButtonStyle
        Public Property FaceId As Integer
        Public Property TooltipText As String
        Public Property BeginGroup As Boolean
        Public Property Visible As Boolean

        ''' <summary>Presses the button, as a click on it does.</summary>
        Public Sub Execute()
            Dim bCancelDefault As Boolean = False
            RaiseEvent Click(Me, bCancelDefault)
        End Sub
    End Class

End Namespace
