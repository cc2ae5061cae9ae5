' Stand-in for the commercial DevComponents AdvTree control (no registry serves it): the Windows
' Forms TreeView with only the members this program calls: named styles, a node's style and
' expanded state, and sorting a node collection by text.
Imports System.Runtime.CompilerServices

Namespace DevComponents.AdvTree

    Public Class AdvTree : Inherits TreeView
        Public ReadOnly Property Styles As New ElementStyleCollection
    End Class

    Public Class ElementStyle
        Public Property Name As String
    End Class

    Public Class ElementStyleCollection : Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ElementStyle)
        Protected Overrides Function GetKeyForItem(ByVal item As ElementStyle) As String
            Return item.Name
        End Function
    End Class

    <Serializable()> _
    Public Class Node : Inherits TreeNode
        Public Property Style As ElementStyle

        Public Property Expanded As Boolean
            Get
                Return Me.IsExpanded
            End Get
            Set(ByVal value As Boolean)
                If value Then Me.Expand() Else Me.Collapse()
            End Set
        End Property
    End Class

    Public Module NodeCollectionExtensions
        ''' <summary>Orders the nodes by Text; nodes with equal text keep their order.</summary>
        <Extension()> _
        Public Sub Sort(ByVal nodes As TreeNodeCollection)
            Dim sorted As TreeNode() = nodes.Cast(Of TreeNode).OrderBy(Function(n) n.Text, StringComparer.CurrentCulture).ToArray
            nodes.Clear()
            nodes.AddRange(sorted)
        End Sub
    End Module

End Namespace
