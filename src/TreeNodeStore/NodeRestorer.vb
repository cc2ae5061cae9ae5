' Serializes a tree node and its subtree into memory along with its index path from the root, then
' later deserializes that copy and puts it back at the same path. StoreNode must run before
' CachedNode or PlaceNodeAtPath, because the stream is only created there. Both serialization
' calls set ContextClass.TrailSerialization only for their duration. After placement, the tree
' below the restored node's parent is walked breadth-first to save each parent's children.
Namespace TreeNodeStore
Public Class NodeRestorer

#Region " Fields "

    Private pathList As List(Of Integer)
    Private nodeStream As System.IO.MemoryStream
    Private cachedNodeValue As Model.StudyNode
    Private nodeKeyValue As String
    Private Shared formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

#End Region

#Region " Properties "

    Public ReadOnly Property CachedNode() As Model.StudyNode
        Get
            ' Deserializes at most once per stored stream, so later reads return the same
            ' instance. Seek rewinds because Serialize left the position at the end.
            If (cachedNodeValue Is Nothing AndAlso nodeStream.Length > 0) Then
                nodeStream.Seek(0, IO.SeekOrigin.Begin)
                BusinessObjects.ContextClass.TrailSerialization = True
                cachedNodeValue = CType(formatter.Deserialize(nodeStream), Model.StudyNode)
                BusinessObjects.ContextClass.TrailSerialization = False
            End If
            Return cachedNodeValue
        End Get
    End Property

    Public ReadOnly Property PathIndices() As List(Of Integer)
        Get
            Return pathList
        End Get
    End Property
    Public Property IsRestoring() As Boolean
        Get
            Return restoringValue
        End Get
        Set(ByVal value As Boolean)
            restoringValue = value
        End Set
    End Property
    Private restoringValue As Boolean
    Public Property NodeKey() As String
        Get
            Return nodeKeyValue
        End Get
        Set(ByVal value As String)
            nodeKeyValue = value
        End Set
    End Property

#End Region

#Region " Methods "

    Public Sub PlaceNodeAtPath(ByRef oTree As Model.StudyNode)
        ' Example: path {2, 0} walks to root.Nodes(2), then sets its Nodes(0). An empty path
        ' replaces the caller's root through ByRef.
        If pathList.Count = 0 Then
            oTree = Me.CachedNode
        ElseIf (pathList.Count = 1) Then
            oTree.Nodes(pathList.Item(0)) = Me.CachedNode
        Else
            Dim CurrentNode As Model.StudyNode = oTree
            For i As Integer = 0 To pathList.Count - 2
                CurrentNode = CType(CurrentNode.Nodes(pathList.Item(i)), Model.StudyNode)
            Next
            CurrentNode.Nodes(pathList(pathList.Count - 1)) = Me.CachedNode
        End If

        Dim srootNode As Model.StudyNode = Nothing
        ' Starting from the parent means the restored node's siblings are walked too.
        If (Not Me.CachedNode.Parent Is Nothing) Then
            srootNode = CType(Me.CachedNode.Parent, Model.StudyNode)
        Else
            srootNode = Me.CachedNode
        End If
        Dim qu As New Queue(Of Model.StudyNode)
        qu.Enqueue(srootNode)
        Do While (qu.Count > 0)
            ' SyncEnabled is off only while the parent saves its children.
            Model.StudyNode.SyncEnabled = False
            If (Not qu.Peek.Parent Is Nothing) Then qu.Peek.GetParentNode.SaveChildrenToObject()
            Model.StudyNode.SyncEnabled = True
            ' Assigning ImageKey to itself runs its setter again.
            qu.Peek.ImageKey = qu.Peek.ImageKey
            For Each n As Model.StudyNode In qu.Peek.Nodes
                qu.Enqueue(n)
            Next
            ' Peek stays the current node until its children are queued, then it is removed.
            qu.Dequeue()
        Loop
    End Sub

    Public Sub New()
        pathList = New List(Of Integer)
    End Sub

    ''' <summary>
    ''' Keeps the node's index path and the node itself, serialized with its subtree and data.
    ''' </summary>
    Public Sub StoreNode(ByVal node As Model.StudyNode)
        ' The path is taken from the node's position at the time it is stored.
        pathList = node.GetIndexPath()
        nodeStream = New System.IO.MemoryStream
        BusinessObjects.ContextClass.TrailSerialization = True
        formatter.Serialize(nodeStream, node)
        BusinessObjects.ContextClass.TrailSerialization = False
    End Sub

#End Region

End Class
End Namespace
