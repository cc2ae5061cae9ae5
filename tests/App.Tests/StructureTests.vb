''' <summary>
''' Exercises the study tree's structure editing through a MainWindow from OpenWindow: which node
''' kinds may be dropped onto which, subtree checks, moving items within and between sections,
''' turning questions into variables and back, undo, saving a node's children into its object, and
''' restoring a stored node by index path. Each test addresses nodes by child-index path with
''' NodeAt. It checks both the node texts, which carry position numbers, and the objects' lists and
''' Parent links, so every move must keep tree and objects in step. Names maps section items to
''' their MainText in list order so orders compare directly.
''' </summary>
Public Class StructureTests
    Private Shared Function Names(ByVal items As IEnumerable(Of SectionItem)) As String()
        Return items.Select(Function(i) i.MainText).ToArray
    End Function

    <Fact>
    Public Sub CanDropFitsEachTypeUnderItsOwnParent()
        Using window As MainWindow = OpenWindow()
            ' Positions in the opened study: the root study, set (0), questionnaire (0,1), first
            ' section (0,1,1), its first question (0,1,1,1) and its check point (0,1,1,4).
            Dim study As StudyNode = NodeAt(window), questionnaireSet As StudyNode = NodeAt(window, 0)
            Dim questionnaire As StudyNode = NodeAt(window, 0, 1), section As StudyNode = NodeAt(window, 0, 1, 1)
            Dim question As StudyNode = NodeAt(window, 0, 1, 1, 1), checkPoint As StudyNode = NodeAt(window, 0, 1, 1, 4)
            Assert.True(question.CanDrop(section))
            Assert.True(question.CanDrop(checkPoint))
            ' (0,1,1,0) is the section's Variables group, so a question may be dropped there as
            ' well as into a section or check point.
            Assert.True(question.CanDrop(NodeAt(window, 0, 1, 1, 0)))
            Assert.False(question.CanDrop(questionnaire))
            Assert.True(checkPoint.CanDrop(section))
            Assert.True(section.CanDrop(questionnaire))
            Assert.False(section.CanDrop(question))
            Assert.True(questionnaire.CanDrop(questionnaireSet))
            Assert.False(questionnaire.CanDrop(study))
            Assert.True(questionnaireSet.CanDrop(study))
            ' A check point may not go into a Variables group, nor a section into the
            ' questionnaire's group at (0,1,0).
            Assert.False(checkPoint.CanDrop(NodeAt(window, 0, 1, 1, 0)))
            Assert.False(section.CanDrop(NodeAt(window, 0, 1, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub IsDescendantOfHoldsForTheNodeAndItsSubtreeOnly()
        Using window As MainWindow = OpenWindow()
            Dim section As StudyNode = NodeAt(window, 0, 1, 1)
            ' The node itself and a node inside its subtree, here a check point child, give True.
            ' A node in the sibling section or the node's parent gives False.
            Assert.True(section.IsDescendantOf(section))
            Assert.True(section.IsDescendantOf(NodeAt(window, 0, 1, 1, 4, 1)))
            Assert.False(section.IsDescendantOf(NodeAt(window, 0, 1, 2, 1)))
            Assert.False(section.IsDescendantOf(NodeAt(window, 0, 1)))
        End Using
    End Sub

    <Fact>
    Public Sub DropMovesAQuestionToAnotherSectionAndRenumbersBoth()
        Using window As MainWindow = OpenWindow()
            Dim first As Section = DirectCast(NodeAt(window, 0, 1, 1).GetObject, Section)
            Dim second As Section = DirectCast(NodeAt(window, 0, 1, 2).GetObject, Section)
            ' AGE is dropped on the second section, which appends it after DIAB. Both sections
            ' renumber, so SMOKER becomes "1", and AGE sits at index 2 because index 0 holds the
            ' Variables group.
            Assert.True(window.MoveNode(NodeAt(window, 0, 1, 1, 1), NodeAt(window, 0, 1, 2)))
            Assert.Equal({"SMOKER text", "Note", "Smokers"}, Names(first.SectionItems))
            Assert.Equal({"DIAB text", "AGE text"}, Names(second.SectionItems))
            Assert.Equal("1 SMOKER text", NodeAt(window, 0, 1, 1, 1).Text)
            Assert.Equal("2 AGE text", NodeAt(window, 0, 1, 2, 2).Text)
            Assert.Same(second, second.SectionItems(1).Parent)
        End Using
    End Sub

    <Fact>
    Public Sub DropReordersBeforeASiblingAndRefusesWrongTargets()
        Using window As MainWindow = OpenWindow()
            Dim first As Section = DirectCast(NodeAt(window, 0, 1, 1).GetObject, Section)
            ' Dropping onto a sibling inserts before it: Note moves from index 3 to before AGE,
            ' giving Note, AGE, SMOKER, Smokers.
            Assert.True(window.MoveNode(NodeAt(window, 0, 1, 1, 3), NodeAt(window, 0, 1, 1, 1)))
            Assert.Equal({"Note", "AGE text", "SMOKER text", "Smokers"}, Names(first.SectionItems))
            Assert.Equal("1 Note", NodeAt(window, 0, 1, 1, 1).Text)
            Dim questionnaire As Questionnaire = DirectCast(NodeAt(window, 0, 1).GetObject, Questionnaire)
            ' Sections follow the same rule, so dropping Second on First swaps them, and (0,1,2)
            ' is now First.
            Assert.True(window.MoveNode(NodeAt(window, 0, 1, 2), NodeAt(window, 0, 1, 1)))
            Assert.Equal({"Second", "First"}, questionnaire.Sections.Select(Function(s) s.Name))
            ' Refused moves return False: a section onto a question, and the check point onto its
            ' own child, a Variables group or a variable.
            Assert.False(window.MoveNode(NodeAt(window, 0, 1, 1), NodeAt(window, 0, 1, 2, 1)))
            Assert.False(window.MoveNode(NodeAt(window, 0, 1, 2, 4), NodeAt(window, 0, 1, 2, 4, 0)))
            Assert.False(window.MoveNode(NodeAt(window, 0, 1, 2, 4), NodeAt(window, 0, 1, 2, 0)))
            Assert.False(window.MoveNode(NodeAt(window, 0, 1, 2, 4), NodeAt(window, 0, 1, 2, 0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub SavingANodeWithoutAVariablesGroupKeepsEveryChild()
        Using window As MainWindow = OpenWindow()
            Dim questionnaire As Questionnaire = DirectCast(NodeAt(window, 0, 1).GetObject, Questionnaire)
            ' A standalone node is built for the questionnaire. After Rebuild, saving its children
            ' back leaves both sections and the variable QV unchanged.
            Dim rebuilt As New StudyNode(questionnaire)
            rebuilt.Rebuild()
            rebuilt.SaveChildrenToObject()
            Assert.Equal({"First", "Second"}, questionnaire.Sections.Select(Function(s) s.Name))
            Assert.Equal({"QV"}, questionnaire.Variables.Select(Function(v) v.VariableName))

            Dim section As StudyNode = rebuilt.Nodes.Cast(Of StudyNode).Last
            ' The section node gets a single child and no Variables group. Saving must still write
            ' that child into SectionItems and number it 1 at index 0.
            section.Nodes.Add(New StudyNode(questionnaire.Sections(1).SectionItems(0)))
            section.SaveChildrenToObject()
            Assert.Equal({"DIAB text"}, Names(questionnaire.Sections(1).SectionItems))
            Assert.Equal("1 DIAB text", section.Nodes(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DropConvertsBetweenQuestionsAndVariables()
        Using window As MainWindow = OpenWindow()
            Dim section As Section = DirectCast(NodeAt(window, 0, 1, 1).GetObject, Section)
            ' Dropping the SMOKER question on the Variables group makes a section-scope Variable
            ' that keeps its table. The question leaves SectionItems, and the group lists SMOKER
            ' before SV.
            Assert.True(window.MoveNode(NodeAt(window, 0, 1, 1, 2), NodeAt(window, 0, 1, 1, 0)))
            Dim variable As Variable = section.Variables.Single(Function(v) v.VariableName = "SMOKER")
            Assert.Equal(VariableScopes.Section, variable.VariableScope)
            Assert.Equal("YesNo", variable.LegalValueTable)
            Assert.Same(section, variable.Parent)
            Assert.Equal({"AGE text", "Note", "Smokers"}, Names(section.SectionItems))
            Assert.Equal({"SMOKER", "SV"}, NodeAt(window, 0, 1, 1, 0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))

            Dim questionnaire As StudyNode = NodeAt(window, 0, 1)
            ' In reverse, the questionnaire variable QV dropped on the second section becomes a
            ' Question after DIAB, emptying the questionnaire's Variables.
            Assert.True(window.MoveNode(NodeAt(window, 0, 1, 0, 0), NodeAt(window, 0, 1, 2)))
            Dim second As Section = DirectCast(NodeAt(window, 0, 1, 2).GetObject, Section)
            Dim question As Question = Assert.IsType(Of Question)(second.SectionItems(1))
            Assert.Equal("QV", question.VariableName)
            Assert.Empty(DirectCast(questionnaire.GetObject, Questionnaire).Variables)
        End Using
    End Sub

    <Fact>
    Public Sub UndoBringsBackTheEarlierTreeAndObjects()
        Using window As MainWindow = OpenWindow()
            window.MoveNode(NodeAt(window, 0, 1, 1, 1), NodeAt(window, 0, 1, 2))
            window.MoveNode(NodeAt(window, 0, 1, 1, 1), NodeAt(window, 0, 1, 1, 0))
            ' Two undos reverse both moves, restoring item order, section variables, numbering and
            ' Parent links. The root again holds the study in ContextClass.Study.
            window.Undo()
            window.Undo()
            Dim study As Study = ContextClass.Study
            Assert.Same(study, NodeAt(window).GetObject)
            Dim sections As List(Of Section) = study.QuestionnarieSets(0).Questionnaires(0).Sections
            Assert.Equal({"AGE text", "SMOKER text", "Note", "Smokers"}, Names(sections(0).SectionItems))
            Assert.Equal({"DIAB text"}, Names(sections(1).SectionItems))
            Assert.Equal({"SV"}, sections(0).Variables.Select(Function(v) v.VariableName))
            Assert.Equal("1 AGE text", NodeAt(window, 0, 1, 1, 1).Text)
            Assert.Same(sections(0), NodeAt(window, 0, 1, 1, 1).GetObject.Parent)
            Assert.Same(sections(0).SectionItems(3), NodeAt(window, 0, 1, 1, 4, 0).GetObject.Parent)
        End Using
    End Sub

    <Fact>
    Public Sub RestorerPutsAStoredNodeBackAtADeeperPath()
        Using window As MainWindow = OpenWindow()
            Dim top As StudyNode = NodeAt(window)
            Dim restorer As New TreeNodeStore.NodeRestorer
            ' StoreNode records the check point's index path from the root, {0,1,1,4}.
            restorer.StoreNode(NodeAt(window, 0, 1, 1, 4))
            Assert.Equal({0, 1, 1, 4}, restorer.PathIndices)
            window.MoveNode(NodeAt(window, 0, 1, 1, 4, 1), NodeAt(window, 0, 1, 2))
            ' ONSET was moved away, yet placing the cached node back at that path restores both
            ' children in the tree and the objects, and puts the check point back at
            ' SectionItems(3).
            restorer.PlaceNodeAtPath(top)
            Dim restored As StudyNode = NodeAt(window, 0, 1, 1, 4)
            Assert.Same(restorer.CachedNode, restored)
            Dim checkPoint As CheckPoint = Assert.IsType(Of CheckPoint)(restored.GetObject)
            Assert.Equal({"CIGDAY text", "ONSET text"}, Names(checkPoint.SectionItems))
            Assert.Same(checkPoint, DirectCast(NodeAt(window, 0, 1, 1).GetObject, Section).SectionItems(3))
            Assert.Same(checkPoint, checkPoint.SectionItems(1).Parent)
        End Using
    End Sub
End Class
