' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraBars (menu item click handlers, accordion elements),
' only the members the project calls.

Namespace DevExpress.XtraBars

    ''' <summary>
    ''' Arguments of this kind carry no members in this stub, unlike DevExpress, whose
    ''' ItemClickEventArgs give the clicked Item and its Link.
    ''' </summary>
    Public Class ItemClickEventArgs
        Inherits EventArgs
    End Class
    Public Delegate Sub ItemClickEventHandler(ByVal sender As Object, ByVal e As ItemClickEventArgs)

End Namespace

Namespace DevExpress.XtraBars.Navigation

    Public Enum ElementStyle
        Group = 0
        Item = 1
    End Enum

    ''' <summary>An element (group or item) of an accordion menu.</summary>
    Public Class AccordionControlElement
        Inherits Component
        Private ReadOnly _elements As New AccordionControlElementCollection(Me)
        Public Property Text As String = ""
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Style As ElementStyle = ElementStyle.Group
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Expanded As Boolean
        Public Property OwnerElement As AccordionControlElement
        Public ReadOnly Property Elements As AccordionControlElementCollection
            Get
                Return _elements
            End Get
        End Property
        Public Event Click As EventHandler
        Public Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class AccordionControlElementCollection
        Inherits ObjectModel.Collection(Of AccordionControlElement)
        Private ReadOnly _owner As AccordionControlElement
        Public Sub New(ByVal owner As AccordionControlElement)
            _owner = owner
        End Sub
        Public Sub AddRange(ByVal items As AccordionControlElement())
            For Each i In items
                Add(i)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As AccordionControlElement)
            item.OwnerElement = _owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

End Namespace
