' Each tree node carries one data object in its Tag, and the node tree mirrors the object
' hierarchy: Study, then QuestionnaireSet, Questionnaire, Section, and section items such as
' Question, Information and CheckPoint. A node with a Nothing Tag is the Variables group, which
' Populate places as the first child. Populate builds the nodes from the objects and numbers the
' items. SaveChildrenToObject does the reverse: it writes the current child order back into the
' objects' collections, and it also converts Question and Variable objects when they sit under the
' other kind of parent. ApplyDisplayStyle recomputes numbers, text, styles and icons, reading
' styles by name from the shared Tree. The custom serialization writes either the data object
' alone or the whole subtree, depending on ContextClass.TrailSerialization.
Imports DevComponents.AdvTree
Imports System.Runtime.Serialization
Imports BusinessObjects

Namespace Model
<Serializable()> _
Partial Public Class StudyNode : Inherits Node : Implements ISerializable
    ''' <summary>
    ''' Display number of a section item. The parent assigns it before calling Populate, for example
    ''' "3" for the third item of a section or "3.2" for the second item inside a checkpoint
    ''' numbered "3". It is copied into SectionItem.Number.
    ''' </summary>
    Friend ItemNumber As String
    ''' <summary>
    ''' Shared by all nodes. Its Styles collection is looked up by the names "Variables", "Section"
    ''' and "Required", so it must be assigned before Populate, ApplyDisplayStyle or deserialization
    ''' with a style.
    ''' </summary>
    Public Shared Tree As AdvTree
    ''' <summary>
    ''' Shared by all nodes. When it is False, SaveChildrenToObject skips restyling the subtree. The
    ''' deserialization constructor turns it off around its own call.
    ''' </summary>
    Public Shared SyncEnabled As Boolean = True

    ''' <summary>A node showing obj; Nothing makes the Variables group node.</summary>
    Public Sub New(ByVal obj As GenericObject)
        MyBase.New()
        Me.Tag = obj
    End Sub

    Public Function GetObject() As GenericObject
        Return DirectCast(Me.Tag, GenericObject)
    End Function
    Public Sub SetObject(ByVal value As GenericObject)
        Me.Tag = value
    End Sub
    ''' <summary>
    ''' Requires a non-Nothing Tag, so callers test GetObject first wherever the Variables group
    ''' node can appear.
    ''' </summary>
    Public Function GetObjectType() As Type
        Return Me.Tag.GetType
    End Function
    ''' <summary>
    ''' These casts assume every node in the tree is a StudyNode. They yield Nothing at the root or
    ''' at the ends of a sibling list.
    ''' </summary>
    Public Function GetParentNode() As StudyNode
        Return DirectCast(Me.Parent, StudyNode)
    End Function
    Public Function GetPreviousSibling() As StudyNode
        Return DirectCast(Me.PrevNode, StudyNode)
    End Function
    Public Function GetNextSibling() As StudyNode
        Return DirectCast(Me.NextNode, StudyNode)
    End Function
    ''' <summary>
    ''' Climbs to the root and inserts each index at the front, so the root itself contributes
    ''' nothing. For example, the third child of the root's second child gives {1, 2}, and the root
    ''' gives an empty list.
    ''' </summary>
    Public Function GetIndexPath() As List(Of Integer)
        Dim path As New List(Of Integer)
        Dim tmp As StudyNode = Me
        While Not tmp.Parent Is Nothing
            path.Insert(0, tmp.Index)
            tmp = DirectCast(tmp.Parent, StudyNode)
        End While
        Return path
    End Function

    ''' <summary>
    ''' Tells whether this node may become a child of n. The Debug.Print calls are diagnostics only
    ''' and do not affect the result.
    ''' </summary>
    Public Function CanDrop(ByVal n As StudyNode) As Boolean
        Dim result As Boolean
        If n Is Nothing Then
            Debug.Print("Null object passed.")
        ElseIf n.GetObject Is Nothing Then
            Debug.Print("Else Failure check")
        Else
            Debug.Print("IntDataObject" & n.GetObject.ToString)
        End If
        ' Questions and variables fit either into the Variables group (n holds Nothing) or into
        ' any object that holds section items.
        If Me.GetObjectType.Equals(GetType(Question)) OrElse Me.GetObjectType.Equals(GetType(Variable)) Then
            result = n.GetObject Is Nothing OrElse n.GetObject.HasSectionItems
        ElseIf n.GetObject Is Nothing Then
            ' No other type fits into the Variables group.
            result = False
        ElseIf Me.GetObjectType.Equals(GetType(CheckPoint)) Then
            ' A checkpoint goes only under an object that holds section items.
            result = n.GetObject.HasSectionItems
        ElseIf Me.GetObjectType.Equals(GetType(Information)) Then
            result = n.GetObject.HasSectionItems
        ElseIf Me.GetObjectType.Equals(GetType(Section)) Then
            ' The hierarchy is strict from here on: Section goes under Questionnaire,
            ' Questionnaire under QuestionnaireSet, QuestionnaireSet under Study, and anything
            ' else, such as Study, is refused.
            result = n.GetObjectType.Equals(GetType(Questionnaire))
        ElseIf Me.GetObjectType.Equals(GetType(Questionnaire)) Then
            result = n.GetObjectType.Equals(GetType(QuestionnaireSet))
        ElseIf Me.GetObjectType.Equals(GetType(QuestionnaireSet)) Then
            result = n.GetObjectType.Equals(GetType(Study))
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Despite the name, it returns True when n is this node or lies in this node's subtree. It
    ''' climbs from n and stops once n is above this node's level. For example, with Me at level 1
    ''' and n at level 3, it climbs two steps and then compares.
    ''' </summary>
    Public Function IsDescendantOf(ByVal n As StudyNode) As Boolean
        While Not n Is Nothing AndAlso Not Me.Equals(n) AndAlso n.Level >= Me.Level
            n = n.GetParentNode
        End While
        Return Me.Equals(n)
    End Function

    ''' <summary>
    ''' Discards the existing children and rebuilds them recursively from the object. The Variables
    ''' group comes first, then children chosen by the object's type.
    ''' </summary>
    Public Sub Populate()
        Dim tmpNode As StudyNode
        Dim tmpCount As Integer
        Me.Nodes.Clear()
        ' Only types whose direct base is SectionItem get a number, taken from ItemNumber, which
        ' the parent set before this call.
        If Me.GetObjectType.BaseType.Equals(GetType(SectionItem)) Then CType(Me.GetObject, SectionItem).Number = ItemNumber
        Me.Text = Me.GetObject.ToString
        tmpCount = 0
        If Me.GetObject.HasVariables Then
            ' A Nothing Tag is how the other methods recognise this group, always at row 0.
            tmpNode = New StudyNode(Nothing)
            tmpNode.Text = "Variables"
            tmpNode.Style = Tree.Styles("Variables")
            tmpNode.ImageKey = "Variables"
            For Each var As Variable In Me.GetObject.Variables
                Dim varNode As New StudyNode(var)
                varNode.Text = var.ToString
                varNode.Style = Tree.Styles("Section")
                varNode.ImageKey = "pencil.png"
                tmpNode.Nodes.Add(varNode)
            Next
            tmpNode.Nodes.Sort()
            Me.Nodes.Add(tmpNode)
        End If
        If Me.GetObjectType.Equals(GetType(Study)) Then
            Me.ImageKey = "photo_portrait.png"
            For Each questionnaireset As QuestionnaireSet In CType(Me.GetObject, Study).QuestionnarieSets
                tmpNode = New StudyNode(questionnaireset)
                tmpNode.Populate()
                Me.Nodes.Add(tmpNode)
                ' Links the child object back to its owner once the node has been attached.
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(QuestionnaireSet)) Then
            Me.ImageKey = "application_view_tile.png"
            For Each questionnaire As Questionnaire In CType(Me.GetObject, QuestionnaireSet).Questionnaires
                tmpNode = New StudyNode(questionnaire)
                tmpNode.Populate()
                Me.Nodes.Add(tmpNode)
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Questionnaire)) Then
            If CType(Me.GetObject, Questionnaire).MultipleInstances Then
                Me.ImageKey = "report.png"
            Else
                Me.ImageKey = "application_view_detail.png"
            End If
            For Each section As Section In CType(Me.GetObject, Questionnaire).Sections
                tmpNode = New StudyNode(section)
                tmpNode.Populate()
                Me.Nodes.Add(tmpNode)
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Section)) Then
            Me.ImageKey = "text_list_bullets.png"
            For Each sectionItem As SectionItem In CType(Me.GetObject, Section).SectionItems
                ' Counting starts at 1 and covers only section items, because the Variables group
                ' is added outside this loop.
                tmpCount += 1
                tmpNode = New StudyNode(sectionItem)
                tmpNode.ItemNumber = tmpCount.ToString
                tmpNode.Populate()
                Me.Nodes.Add(tmpNode)
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(CheckPoint)) Then
            Me.ImageKey = "stop.png"
            For Each sectionItem As SectionItem In CType(Me.GetObject, CheckPoint).SectionItems
                tmpCount += 1
                tmpNode = New StudyNode(sectionItem)
                ' Nested numbers extend the checkpoint's own number. A checkpoint "4" gives its
                ' children "4.1", "4.2" and so on.
                tmpNode.ItemNumber = String.Format("{0}.{1}", Me.ItemNumber, tmpCount)
                tmpNode.Populate()
                Me.Nodes.Add(tmpNode)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Question)) Then
            Me.ImageKey = "question.png"
            ' Required questions get the "Required" style instead of the default.
            If CType(Me.GetObject, Question).Required Then Me.Style = Tree.Styles("Required")
        ElseIf Me.GetObjectType.Equals(GetType(Information)) Then
            Me.ImageKey = "sitemap_color.png"
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the hierarchy only down to sections. It adds no Variables group and no section item
    ''' nodes. Sections keep no children, and a section item node is left empty with its text
    ''' unchanged.
    ''' </summary>
    Public Sub Rebuild()
        Dim tmpNode As StudyNode
        Me.Nodes.Clear()
        If Me.GetObjectType.BaseType.Equals(GetType(SectionItem)) Then Return
        Me.Text = Me.GetObject.ToString
        If Me.GetObjectType.Equals(GetType(Study)) Then
            Me.ImageKey = "photo_portrait.png"
            For Each questionnaireset As QuestionnaireSet In CType(Me.GetObject, Study).QuestionnarieSets
                tmpNode = New StudyNode(questionnaireset)
                tmpNode.Rebuild()
                Me.Nodes.Add(tmpNode)
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(QuestionnaireSet)) Then
            Me.ImageKey = "application_view_tile.png"
            For Each questionnaire As Questionnaire In CType(Me.GetObject, QuestionnaireSet).Questionnaires
                tmpNode = New StudyNode(questionnaire)
                tmpNode.Rebuild()
                Me.Nodes.Add(tmpNode)
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Questionnaire)) Then
            If CType(Me.GetObject, Questionnaire).MultipleInstances Then
                Me.ImageKey = "report.png"
            Else
                Me.ImageKey = "application_view_detail.png"
            End If
            For Each section As Section In CType(Me.GetObject, Questionnaire).Sections
                tmpNode = New StudyNode(section)
                tmpNode.Rebuild()
                Me.Nodes.Add(tmpNode)
                tmpNode.GetObject.SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Section)) Then
            Me.ImageKey = "text_list_bullets.png"
        End If
    End Sub

    ''' <summary>
    ''' Writes the present order of the child nodes back into the object's collections, for example
    ''' after nodes have been moved, then restyles the subtree.
    ''' </summary>
    Public Sub SaveChildrenToObject()
        ' The Variables group has no object of its own, so it saves through its parent.
        If Me.GetObject Is Nothing Then
            Me.GetParentNode.SaveChildrenToObject()
            Return
        End If
        ' A node with no children empties its SectionItems list and only restyles itself.
        If Me.Nodes.Count = 0 Then
            Me.ApplyDisplayStyle()
            If Me.GetObject.HasSectionItems Then Me.GetObject.SectionItems.Clear()
            Return
        End If
        ' Rebuilds the Variables list from the group node's children, in sorted order.
        If Me.GetObject.HasVariables AndAlso Me.Nodes(0).Tag Is Nothing Then
            Me.GetObject.Variables.Clear()
            Me.Nodes(0).Nodes.Sort()
            For Each varNode As StudyNode In Me.Nodes(0).Nodes
                If varNode.GetObjectType.Equals(GetType(Variable)) Then
                    Me.GetObject.Variables.Add(CType(varNode.GetObject, Variable))
                ElseIf varNode.GetObjectType.Equals(GetType(Question)) Then
                    ' A Question placed in the Variables group is replaced on the node by a new
                    ' Variable, scoped to the owner's type, before it is added.
                    varNode.SetObject(New Variable(CType(varNode.GetObject, Question)))
                    varNode.ApplyDisplayStyle()
                    CType(varNode.GetObject, Variable).SetVariableScope(Me.GetObjectType)
                    Me.GetObject.Variables.Add(CType(varNode.GetObject, Variable))
                End If
                varNode.GetObject.SetParent(Me.GetObject)
            Next
        End If
        ' Only direct SectionItem subclasses are kept as they are. A Variable node among the items
        ' is added as a Question through ToQuestion, while the node itself still holds the
        ' Variable.
        If Me.GetObject.HasSectionItems Then
            Me.GetObject.SectionItems.Clear()
            ' When row 0 is the Variables group, section items start at row 1.
            For row As Integer = If(Me.Nodes(0).Tag Is Nothing, 1, 0) To Me.Nodes.Count - 1
                If Me.Nodes(row).Tag.GetType.BaseType.Equals(GetType(SectionItem)) Then
                    Me.GetObject.SectionItems.Add(CType(Me.Nodes(row).Tag, SectionItem))
                    CType(Me.Nodes(row).Tag, SectionItem).SetParent(Me.GetObject)
                ElseIf Me.Nodes(row).Tag.GetType.Equals(GetType(Variable)) Then
                    Me.GetObject.SectionItems.Add(CType(Me.Nodes(row).Tag, Variable).ToQuestion)
                    CType(Me.Nodes(row).Tag, Variable).SetParent(Me.GetObject)
                End If
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Questionnaire)) Then
            CType(Me.GetObject, Questionnaire).Sections.Clear()
            ' Row 0 is skipped when it is the Variables group, which Populate adds first when the
            ' object has variables.
            For row As Integer = If(Me.Nodes(0).Tag Is Nothing, 1, 0) To Me.Nodes.Count - 1
                CType(Me.GetObject, Questionnaire).Sections.Add(CType(Me.Nodes(row).Tag, Section))
                CType(Me.Nodes(row).Tag, Section).SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(QuestionnaireSet)) Then
            CType(Me.GetObject, QuestionnaireSet).Questionnaires.Clear()
            For row As Integer = If(Me.Nodes(0).Tag Is Nothing, 1, 0) To Me.Nodes.Count - 1
                CType(Me.GetObject, QuestionnaireSet).Questionnaires.Add(CType(Me.Nodes(row).Tag, Questionnaire))
                CType(Me.Nodes(row).Tag, Questionnaire).SetParent(Me.GetObject)
            Next
        ElseIf Me.GetObjectType.Equals(GetType(Study)) Then
            CType(Me.GetObject, Study).QuestionnarieSets.Clear()
            ' Starts at row 0 without testing for a Variables group.
            For row As Integer = 0 To Me.Nodes.Count - 1
                CType(Me.GetObject, Study).QuestionnarieSets.Add(CType(Me.Nodes(row).Tag, QuestionnaireSet))
                CType(Me.Nodes(row).Tag, QuestionnaireSet).SetParent(Me.GetObject)
            Next
        End If
        ' Restyling renumbers every item according to its new position.
        If SyncEnabled Then Me.ApplyDisplayStyleToSubtree()
    End Sub

    ''' <summary>
    ''' Recomputes the number, text, style and icon from the object and the node's position. Parents
    ''' must be numbered before their children, because nested numbers read the parent's ItemNumber.
    ''' </summary>
    Public Sub ApplyDisplayStyle()
        If Me.GetObject Is Nothing Then
            Me.Text = "Variables"
            Me.ImageKey = "Variables"
            Return
        End If
        If Me.GetObjectType.BaseType.Equals(GetType(SectionItem)) Then
            If Me.GetParentNode.GetObjectType.BaseType.Equals(GetType(SectionItem)) Then
                ' An item inside another item extends the parent's number. For example, parent "2"
                ' and Index 0 give "2.1".
                ItemNumber = Me.GetParentNode.ItemNumber & "." & (Me.Index + 1).ToString
            Else
                ' Items are numbered from 1 after the Variables group, if there is one.
                ItemNumber = (Me.Index + If(Me.GetParentNode.Nodes(0).Tag Is Nothing, 0, 1)).ToString
            End If
            ' Either way the first item becomes "1": Index 1 after a Variables group, or Index 0
            ' plus 1 without one.
            CType(Me.GetObject, SectionItem).Number = ItemNumber
            Me.Text = Me.GetObject.ToString
        Else
            Me.Text = Me.GetObject.ToString
        End If
        ' The default style, replaced below for required questions.
        Me.Style = Tree.Styles("Section")
        If Me.GetObjectType.Equals(GetType(Study)) Then
            Me.ImageKey = "photo_portrait.png"
        ElseIf Me.GetObjectType.Equals(GetType(QuestionnaireSet)) Then
            Me.ImageKey = "application_view_tile.png"
        ElseIf Me.GetObjectType.Equals(GetType(Questionnaire)) Then
            If CType(Me.GetObject, Questionnaire).MultipleInstances Then
                Me.ImageKey = "report.png"
            Else
                Me.ImageKey = "application_view_detail.png"
            End If
        ElseIf Me.GetObjectType.Equals(GetType(Section)) Then
            Me.ImageKey = "text_list_bullets.png"
        ElseIf Me.GetObjectType.Equals(GetType(CheckPoint)) Then
            Me.ImageKey = "stop.png"
        ElseIf Me.GetObjectType.Equals(GetType(Question)) Then
            Me.ImageKey = "question.png"
            If CType(Me.GetObject, Question).Required Then
                Me.Style = Tree.Styles("Required")
            Else
                Me.Style = Tree.Styles("Section")
            End If
        ElseIf Me.GetObjectType.Equals(GetType(Information)) Then
            Me.ImageKey = "sitemap_color.png"
        ElseIf Me.GetObjectType.Equals(GetType(Variable)) Then
            Me.ImageKey = "pencil.png"
        End If
    End Sub

    ''' <summary>
    ''' Pre-order traversal, so each parent is renumbered before its children read its ItemNumber.
    ''' </summary>
    Private Sub ApplyDisplayStyleToSubtree()
        Me.ApplyDisplayStyle()
        For Each childNode As StudyNode In Me.Nodes
            childNode.ApplyDisplayStyleToSubtree()
        Next
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New()
        ' Without trail serialization only the data object is restored, and the node gets no
        ' children, text or style.
        If ContextClass.TrailSerialization Then
            Me.Tag = info.GetValue("DataObject", GetType(GenericObject))
        Else
            Me.Tag = info.GetValue("DataObject", GetType(GenericObject))
            Return
        End If
        ' The count is stored minus one, so -1 means no children and the inclusive loop below
        ' reads every key.
        If info.GetInt32("BaseSectionNodes") >= 0 Then
            Dim bnodes As Integer = info.GetInt32("BaseSectionNodes")
            For i As Integer = 0 To bnodes
                ' The key "Node(" plus the index has no closing parenthesis, matching the key
                ' written in GetObjectData.
                Me.Nodes.Add(CType(info.GetValue("Node(" & i.ToString, GetType(StudyNode)), Node))
            Next
            If Not Me.GetObject Is Nothing Then
                ' Refills the object's collections from the restored children without restyling
                ' them, so their saved text and numbers remain.
                SyncEnabled = False
                Me.SaveChildrenToObject()
                SyncEnabled = True
            End If
        End If
        Me.Expanded = info.GetBoolean("Expanded")
        Me.Text = info.GetString("Text")
        ' An empty name stands for no style. Otherwise the style is looked up by name in the
        ' shared Tree.
        If info.GetString("Style") <> "" Then Me.Style = Tree.Styles.Item(info.GetString("Style"))
        Me.ImageKey = info.GetString("ImageKey")
        ' ItemNumber is stored under the key "sortIndex".
        Me.ItemNumber = info.GetString("sortIndex")
    End Sub

    ''' <summary>
    ''' Mirrors the constructor: the non-trail path writes only the data object, and the trail path
    ''' also writes each child, the expansion state, the text, the style name, the icon and the
    ''' number.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Dim trailSerialization As Boolean = ContextClass.TrailSerialization
        If trailSerialization Then
            ' RecursiveSerialization is False while this node writes its entries and is set back
            ' to True at the end of the trail path. The non-trail path leaves it unchanged.
            ContextClass.RecursiveSerialization = False
            info.AddValue("DataObject", Me.GetObject)
        Else
            info.AddValue("DataObject", Me.GetObject)
            Return
        End If
        ' Written as count minus one. The constructor relies on this, reading -1 as no children.
        info.AddValue("BaseSectionNodes", Me.Nodes.Count - 1)
        For i As Integer = 0 To Me.Nodes.Count - 1
            info.AddValue("Node(" & i.ToString, Me.Nodes(i))
        Next
        info.AddValue("Expanded", Me.Expanded)
        info.AddValue("Text", Me.Text)
        If Not Me.Style Is Nothing Then
            info.AddValue("Style", Me.Style.Name)
        Else
            info.AddValue("Style", "")
        End If
        info.AddValue("ImageKey", Me.ImageKey)
        info.AddValue("sortIndex", Me.ItemNumber)
        ContextClass.RecursiveSerialization = True
    End Sub

End Class
End Namespace
