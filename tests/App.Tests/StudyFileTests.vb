''' <summary>
''' Checks how a study is opened, loaded and saved and how the main window shows it. This covers the
''' pane widths taken from user settings, node numbering and ordering after opening, the Parent
''' links set by Study.Load, and an edit that survives a save and reopen. Tests that create their
''' own MainWindow call Show before using it. WriteStudy supplies a file path that both Study.Load
''' and OpenStudy read. A width change is written back to the setting at once, and item nodes are
''' numbered by position, with check point children as "4.1" and "4.2" and Variables groups
''' unnumbered and placed first. Study.Load sets each child's Parent to the object whose list holds
''' it, with no window involved. ApplyDisplayStyle must run after editing the object so the node's
''' text and style pick up the change. Reopening the same path proves that SaveStudy wrote to the
''' file that was opened.
''' </summary>
Public Class StudyFileTests
    <Fact>
    Public Sub StartLaysOutTheWindowFromTheSettingsAndKeepsChanges()
        Using window As New MainWindow
            window.Show()
            Assert.Equal(My.Settings.Main_StructureControl1_Size.Width, window.StructureControl1.Width)
            Assert.Equal(My.Settings.Main_uxPropertyGrid_Size.Width, window.uxPropertyGrid.Width)
            window.StructureControl1.Width += 40
            Assert.Equal(window.StructureControl1.Width, My.Settings.Main_StructureControl1_Size.Width)
        End Using
    End Sub

    <Fact>
    Public Sub OpenNumbersItemsAndPutsVariablesGroupsFirst()
        Using window As MainWindow = OpenWindow()
            Dim first As StudyNode = NodeAt(window, 0, 1, 1)
            Assert.Equal("Trial", NodeAt(window).Text)
            Assert.Equal({"Variables", "Baseline"}, NodeAt(window, 0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"Variables", "1 AGE text", "2 SMOKER text", "3 Note", "4 Smokers"}, first.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"4.1 CIGDAY text", "4.2 ONSET text"}, first.Nodes(4).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal("SV", first.Nodes(0).Nodes(0).Text)
            Assert.Equal("Required", NodeAt(window, 0, 1, 1, 1).Style.Name)
            Assert.Same(ContextClass.Study, NodeAt(window).GetObject)
        End Using
    End Sub

    <Fact>
    Public Sub LoadLinksEveryObjectToItsParent()
        Dim study As Study = Study.Load(WriteStudy())
        Dim questionnaire As Questionnaire = study.QuestionnarieSets(0).Questionnaires(0)
        Dim section As Section = questionnaire.Sections(0)
        Dim checkPoint As CheckPoint = DirectCast(section.SectionItems(3), CheckPoint)
        Assert.Same(study, study.QuestionnarieSets(0).Parent)
        Assert.Same(study.QuestionnarieSets(0), study.QuestionnarieSets(0).Variables(0).Parent)
        Assert.Same(questionnaire, questionnaire.Variables(0).Parent)
        Assert.Same(questionnaire, section.Parent)
        Assert.Same(section, section.Variables(0).Parent)
        Assert.Same(section, checkPoint.Parent)
        Assert.Same(checkPoint, checkPoint.SectionItems(1).Parent)
        Assert.IsType(Of BusinessObjects.Information)(section.SectionItems(2))
    End Sub

    <Fact>
    Public Sub EditShowsInTheTreeAndSaveKeepsIt()
        Dim path As String = WriteStudy()
        Using window As New MainWindow
            window.Show()
            window.OpenStudy(path)
            Dim node As StudyNode = NodeAt(window, 0, 1, 1, 2)
            window.StructureControl1.SelectedNode = node
            Assert.Same(node.GetObject, window.uxPropertyGrid.SelectedObject)
            Dim question As Question = DirectCast(node.GetObject, Question)
            question.MainText = "Smokes now"
            question.Required = True
            node.ApplyDisplayStyle()
            Assert.Equal("2 Smokes now", node.Text)
            Assert.Equal("Required", node.Style.Name)
            window.SaveStudy()
            window.OpenStudy(path)
            Assert.Equal("2 Smokes now", NodeAt(window, 0, 1, 1, 2).Text)
            Assert.Equal("Required", NodeAt(window, 0, 1, 1, 2).Style.Name)
        End Using
    End Sub
End Class
