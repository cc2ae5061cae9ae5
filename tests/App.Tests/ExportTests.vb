Imports StudyReports

Public Class ExportTests
    ''' <summary>Opens the study, runs one export to a new folder and returns the main page's path.</summary>
    Private Shared Function Export(ByVal summary As Boolean, Optional ByVal xml As String = Nothing) As String
        Dim mainPage As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Checks.htm")
        Directory.CreateDirectory(Path.GetDirectoryName(mainPage))
        Using window As MainWindow = OpenWindow(xml)
            If summary Then
                Call New StudyExporter().ExportStudySummary(mainPage)
            Else
                Call New StudyExporter().ExportStudy(mainPage)
            End If
        End Using
        Return mainPage
    End Function

    ''' <summary>With the string stand-in the study folder is folder_3172 + whole path + _8454.</summary>
    Private Shared Function ProjectDir(ByVal mainPage As String) As String
        Return Path.GetDirectoryName(mainPage) & "_3172" & mainPage & "_8454"
    End Function

    Private Shared Function Count(ByVal text As String, ByVal part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub CheckListWritesTheWorkbookWithOneRowPerVariable()
        Dim mainPage As String = Export(False)
        Dim folder As String = ProjectDir(mainPage)
        Dim page As String = File.ReadAllText(mainPage)
        Assert.Contains("var c_lTabs = 2;", page)
        Assert.Contains("<x:Name>Month of onset</x:Name><x:WorksheetSource HRef=""" & mainPage & "_8454/sheet002.htm""/>", page)
        Assert.Contains(Environment.UserName, page)
        Assert.Contains("<o:File HRef=""sheet002.htm""/>", File.ReadAllText(folder & "_8870"))
        Assert.Contains(">Month of onset</a>", File.ReadAllText(folder & "_9102"))
        Assert.Equal(File.ReadAllText(Application.StartupPath & "_8470_8900"), File.ReadAllText(folder & "_8968"))
        Assert.Equal(8, Count(File.ReadAllText(folder & "_9246"), "_3990"))
        Dim values As String = File.ReadAllText(Path.Combine(folder, "sheet002.htm"))
        Assert.Contains("<tr><td>Month 16</td><td>16</td></tr>", values)
        Assert.Contains("<title>Month of onset</title>", values)
    End Sub

    <Fact>
    Public Sub SummaryWritesOneRowPerQuestion()
        Dim mainPage As String = Export(True)
        Assert.Equal(5, Count(File.ReadAllText(ProjectDir(mainPage) & "_9246"), "_5600"))
        Assert.Contains("var c_lTabs = 2;", File.ReadAllText(mainPage))
    End Sub

    <Fact>
    Public Sub FifteenValuesStayInlineAndSixteenGetASheet()
        Assert.Contains("var c_lTabs = 1;", File.ReadAllText(Export(False, StudyXml(15))))
        Assert.Contains("var c_lTabs = 2;", File.ReadAllText(Export(False, StudyXml(16))))
    End Sub

    <Fact>
    Public Sub LongOrClashingSheetNamesAreCutTo31AndNumbered()
        Dim longName As String = "Month of onset of the first symptoms"
        Dim xml As String = StudyXml().Replace("Month of onset", longName).Replace("<LegalValuesTable><Name>YesNo</Name>", "<LegalValuesTable><Name>" & longName.ToUpper & "</Name>").Replace("YesNo</LegalValueTable>", longName.ToUpper & "</LegalValueTable>").Replace("<Hidden>true</Hidden></LegalValueItem></LegalValues>", "<Hidden>true</Hidden></LegalValueItem>" & String.Concat(Enumerable.Repeat("<LegalValueItem><Text>More</Text></LegalValueItem>", 13)) & "</LegalValues>")
        Dim page As String = File.ReadAllText(Export(False, xml))
        Assert.Contains("var c_lTabs = 3;", page)
        Assert.Contains("<x:Name>MONTH OF ONSET OF THE FIRST SYM</x:Name>", page)
        Assert.Contains("<x:Name>Month of onset of the first sy1</x:Name>", page)
    End Sub
End Class
