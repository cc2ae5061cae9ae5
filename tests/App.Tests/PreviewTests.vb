Imports System.Xml
Imports SurveyExport

''' <summary>
''' Options returns the Preview menu's drop-down entries as an array, so a test picks an option by
''' its position; Cast throws if any entry is not a ToolStripMenuItem.
''' </summary>
Public Class PreviewTests
    Private Shared Function Options(ByVal window As MainWindow) As ToolStripMenuItem()
        Return window.PreviewToolStripMenuItem.DropDownItems.Cast(Of ToolStripMenuItem).ToArray
    End Function

    ''' <summary>
    ''' Texts collects the inner text of every element matching the relative path under the node, in
    ''' document order; the ".//" prefix matches at any depth, so passing the XmlDocument searches
    ''' the whole page.
    ''' </summary>
    Private Shared Function Texts(ByVal node As XmlNode, ByVal elementName As String) As String()
        Return node.SelectNodes(".//" & elementName).Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray
    End Function

    <Fact>
    Public Sub SelectingAQuestionnaireWritesItsPreview()
        Using window As MainWindow = OpenWindow()
            window.StructureControl1.SelectedNode = NodeAt(window, 0, 1)
            Dim page As New XmlDocument
            ' ShowPreview returns the path of the file it wrote, which XmlDocument.Load parses.
            page.Load(window.ShowPreview())
            Assert.Equal({"Baseline", "First", "Second"}, Texts(page, "_12966/_12230").Take(3))
            ' Exactly five elements with this name and text must appear for the selected
            ' questionnaire.
            Assert.Equal(5, page.SelectNodes("//_12230[.='_12256']").Count)
            ' The filter drops texts starting with "Month", leaving the two option lists, each
            ' listed as its name followed by its values.
            Assert.Equal({"YesNo", "Yes", "No", "YesNo", "Yes", "No"}, Texts(page, "_12754/_12770").Where(Function(t) Not t.StartsWith("Month")))
            Assert.DoesNotContain("_12104", page.OuterXml)

            ' The sixth menu entry changes the output so that the combined text below appears,
            ' which the default options leave out.
            Options(window)(5).PerformClick()
            page.Load(window.ShowPreview())
            Assert.Contains("12104Visit_12104Baseline_12104First_3392", Texts(page, "_12978"))

            window.StructureControl1.SelectedNode = NodeAt(window, 0, 1, 1, 0)
            ' Node (0,1,1,0) is the first section's Variables group, and previewing it writes an
            ' empty file.
            Assert.Equal("", File.ReadAllText(window.ShowPreview()))
        End Using
    End Sub

    <Fact>
    Public Sub MarkupCharactersInTextsAreEscapedOnce()
        ' The study XML is edited before opening, so one value holds an escaped ampersand and a
        ' non-ASCII letter and a section name holds escaped angle brackets.
        Using window As MainWindow = OpenWindow(StudyXml().Replace("<Text>Yes</Text>", "<Text>Yes &amp; é</Text>").Replace("<Name>First</Name>", "<Name>First &lt;1&gt;</Name>"))
            Options(window)(5).PerformClick()
            window.StructureControl1.SelectedNode = NodeAt(window, 0, 1, 1, 2)
            Dim page As New XmlDocument
            page.Load(window.ShowPreview())
            ' After parsing, InnerText is "Yes & é". If the text were escaped twice, "&amp;" would
            ' still show here.
            Assert.Equal({"YesNo", "Yes & é", "No"}, Texts(page, "_12770"))
            Assert.Equal({"12104Visit_12104Baseline_12104First <1>_3392"}, Texts(page, "_12978"))
        End Using
    End Sub

    <Fact>
    Public Sub HiddenValuesShowOnlyWithTheirOption()
        Using window As MainWindow = OpenWindow()
            Dim question As SectionItem = DirectCast(NodeAt(window, 0, 1, 1, 2).GetObject, SectionItem)
            ' The question at (0,1,1,2) is exported with all eight flags False. The last flag
            ' alone adds the hidden "Not applicable" value.
            Dim withoutHidden As XmlDocument = QuestionnaireXmlExporter.ExportSectionItem(question, False, False, False, False, False, False, False, False)
            Assert.Equal({"YesNo", "Yes", "No"}, Texts(withoutHidden, "_12770"))
            Assert.DoesNotContain("Not applicable", withoutHidden.OuterXml)
            Dim withHidden As XmlDocument = QuestionnaireXmlExporter.ExportSectionItem(question, False, False, False, False, False, False, False, True)
            Assert.Equal({"YesNo", "Yes", "No", "Not applicable"}, Texts(withHidden, "_12770"))
            ' Within the table element carrying the attribute, the third child holds the hidden
            ' value's text and its code "9".
            Assert.Equal({"Not applicable", "9"}, Texts(withHidden, "_11692[@_12014]/_11668[3]/_11684"))
        End Using
    End Sub

    <Fact>
    Public Sub ALegalTableIsListedOnceHoweverManyQuestionsUseIt()
        Using window As MainWindow = OpenWindow()
            Dim study As Study = ContextClass.Study
            Dim page As XmlDocument = QuestionnaireXmlExporter.ExportStudy(study, False, False, False, False, False, False, False, False)
            ' The study is exported as a whole, and the filter keeps only the two table names. A
            ' second listing of YesNo would add an extra entry.
            Assert.Equal({"Month of onset", "YesNo"}, Texts(page, "_12966/_12230").Where(Function(t) t = "YesNo" OrElse t = "Month of onset"))
            ' One attributed element per table, two in all.
            Assert.Equal(2, page.SelectNodes("//_11692[@_12014]").Count)
        End Using
    End Sub

    <Fact>
    Public Sub CheckPointItemsAreNestedInTheCheckPoint()
        Using window As MainWindow = OpenWindow()
            Dim checkPoint As SectionItem = DirectCast(NodeAt(window, 0, 1, 1, 4).GetObject, SectionItem)
            ' Node (0,1,1,4) is the check point, exported with the sixth flag set.
            Dim page As XmlDocument = QuestionnaireXmlExporter.ExportSectionItem(checkPoint, False, False, False, False, False, True, False, False)
            Dim element As XmlNode = page.SelectSingleNode("//_11656[_12230='_12236']")
            Assert.Equal(2, element.SelectNodes(".//_12230[.='_12256']").Count)
            ' 17 matches are expected, since 17 - 1 = 16.
            Assert.Equal(16, element.SelectNodes(".//_12754/_12770").Count - 1)
            Assert.Equal({"12104Visit_12104Baseline_12104First_3392", "12104Visit_12104Baseline_12104First_3392", "12104Visit_12104Baseline_12104First_3392"}, Texts(page, "_12978"))
        End Using
    End Sub
End Class
