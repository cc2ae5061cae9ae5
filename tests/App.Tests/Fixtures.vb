''' <summary>A small study file and a main window that has opened it.</summary>
Module Fixtures
    Private Function Values(ByVal count As Integer) As String
        Return String.Concat(Enumerable.Range(1, count).Select(Function(i) String.Format("<LegalValueItem><Text>Month {0}</Text><Value>{0}</Value><ShortName>M{0}</ShortName></LegalValueItem>", i)))
    End Function

    Private Function Question(ByVal name As String, Optional ByVal table As String = "", Optional ByVal extra As String = "") As String
        Return String.Format("<Question><VariableName>{0}</VariableName><MainText>{0} text</MainText><DataType>_3228</DataType><ScreenTemplate>{1}</ScreenTemplate><LegalValueTable>{2}</LegalValueTable>{3}</Question>", name, If(table = "", "_12344", "_12412"), table, extra)
    End Function

    ''' <summary>
    ''' Set "Visit" (variable SETV) > questionnaire "Baseline" (QV) > section "First" (SV; AGE
    ''' required, SMOKER, an information, check point [CIGDAY, ONSET]) and section "Second" (DIAB).
    ''' </summary>
    Public Function StudyXml(Optional ByVal onsetValues As Integer = 16) As String
        Return "<Study><Name>Trial</Name><Version>2.1</Version><LegalValuesTables>" &
            "<LegalValuesTable><Name>YesNo</Name><LegalValues><LegalValueItem><Text>Yes</Text><Value>1</Value></LegalValueItem><LegalValueItem><Text>No</Text><Value>0</Value></LegalValueItem><LegalValueItem><Text>Not applicable</Text><Value>9</Value><Hidden>true</Hidden></LegalValueItem></LegalValues></LegalValuesTable>" &
            "<LegalValuesTable><Name>Month of onset</Name><LegalValues>" & Values(onsetValues) & "</LegalValues></LegalValuesTable>" &
            "</LegalValuesTables><QuestionnarieSets><QuestionnaireSet><Name>Visit</Name><Variables><Variable><VariableName>SETV</VariableName></Variable></Variables><Questionnaires>" &
            "<Questionnaire><Name>Baseline</Name><Variables><Variable><VariableName>QV</VariableName></Variable></Variables><Sections>" &
            "<Section><Name>First</Name><Variables><Variable><VariableName>SV</VariableName></Variable></Variables><SectionItems>" &
            Question("AGE", extra:="<Required>true</Required>") & Question("SMOKER", "YesNo") & "<Information><MainText>Note</MainText></Information>" &
            "<CheckPoint><MainText>Smokers</MainText><SectionItems>" & Question("CIGDAY") & Question("ONSET", "Month of onset") & "</SectionItems></CheckPoint>" &
            "</SectionItems></Section>" &
            "<Section><Name>Second</Name><SectionItems>" & Question("DIAB", "YesNo") & "</SectionItems></Section>" &
            "</Sections></Questionnaire></Questionnaires></QuestionnaireSet></QuestionnarieSets></Study>"
    End Function

    Public Function WriteStudy(Optional ByVal xml As String = Nothing) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(path, If(xml, StudyXml()))
        Return path
    End Function

    ''' <summary>A shown main window with the study file opened through it.</summary>
    Public Function OpenWindow(Optional ByVal xml As String = Nothing) As MainWindow
        Dim window As New MainWindow
        window.Show()
        window.OpenStudy(WriteStudy(xml))
        Return window
    End Function

    ''' <summary>The node at the child indices below the window's top node.</summary>
    Public Function NodeAt(ByVal window As MainWindow, ByVal ParamArray path As Integer()) As StudyNode
        Dim node As TreeNode = window.StructureControl1.Nodes(0)
        For Each index As Integer In path
            node = node.Nodes(index)
        Next
        Return DirectCast(node, StudyNode)
    End Function
End Module
