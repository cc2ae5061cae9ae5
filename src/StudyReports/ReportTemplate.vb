Imports System.IO
Imports System.Text
Imports System.Web
Imports BusinessObjects

Namespace StudyReports
    ''' <summary>
    ''' The extra sheets of an exported workbook ("Web Page" layout): one for each legal value
    ''' table too long to list inline, numbered after sheet001, and the entries that the main
    ''' page, filelist.xml and tabstrip.htm need for them.
    ''' </summary>
    Public Class ReportTemplate
        Public Const ValueSheetTemplate As String = "valuesheet.htm"
        Private ReadOnly folderName As String
        Private ReadOnly tables As New List(Of LegalValuesTable)
        Private ReadOnly sheetNames As New List(Of String)

        Public Sub New(ByVal studyName As String)
            folderName = studyName & Localization2.StringTable.TtA(8454)
        End Sub

        ''' <summary>The sheet name given to the table before, else Nothing.</summary>
        Public Function GetSheetName(ByVal table As LegalValuesTable) As String
            Dim index As Integer = tables.IndexOf(table)
            If index < 0 Then Return Nothing
            Return sheetNames(index)
        End Function

        ''' <summary>True when a sheet already has the name, ignoring case as Excel does.</summary>
        Public Function HasSheet(ByVal name As String) As Boolean
            Return sheetNames.Exists(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Gives the table the next sheet, under the name.</summary>
        Public Sub AddSheet(ByVal table As LegalValuesTable, ByVal name As String)
            tables.Add(table)
            sheetNames.Add(name)
        End Sub

        Public Function SheetCount() As Integer
            Return tables.Count
        End Function

        Private Function SheetFile(ByVal index As Integer) As String
            Return String.Format("sheet{0:000}.htm", index + 2)
        End Function

        Private Function Entries(ByVal format As String) As String
            Dim result As New StringBuilder
            For i As Integer = 0 To tables.Count - 1
                result.AppendLine(String.Format(format, i + 1, HttpUtility.HtmlEncode(sheetNames(i)), folderName & "/" & SheetFile(i), SheetFile(i)))
            Next
            Return result.ToString
        End Function

        ''' <summary>The tab script's sheet names.</summary>
        Public Function TabScriptEntries() As String
            Return Entries(" c_rgszSh[{0}] = ""{1}"";")
        End Function

        ''' <summary>The workbook XML's worksheet entries.</summary>
        Public Function WorksheetEntries() As String
            Return Entries("   <x:ExcelWorksheet><x:Name>{1}</x:Name><x:WorksheetSource HRef=""{2}""/></x:ExcelWorksheet>")
        End Function

        ''' <summary>The main page's links to the sheet files.</summary>
        Public Function SheetLinks() As String
            Return Entries("<link id=""shLink"" href=""{2}"">")
        End Function

        ''' <summary>filelist.xml's entries.</summary>
        Public Function FileListEntries() As String
            Return Entries(" <o:File HRef=""{3}""/>")
        End Function

        ''' <summary>tabstrip.htm's cells.</summary>
        Public Function TabStripCells() As String
            Return Entries("<td nowrap><a href=""{3}"" target=""frSheet"">{1}</a></td>")
        End Function

        ''' <summary>Writes each sheet into projectDir, listing its table's texts and values.</summary>
        Public Sub WriteSheets(ByVal projectDir As String, ByVal templateDir As String)
            Dim template As String = File.ReadAllText(Path.Combine(templateDir, ValueSheetTemplate))
            For i As Integer = 0 To tables.Count - 1
                Dim rows As New StringBuilder
                For Each item As LegalValueItem In tables(i).LegalValues
                    rows.AppendLine(String.Format("<tr><td>{0}</td><td>{1}</td></tr>", HttpUtility.HtmlEncode(item.Text), item.Value))
                Next
                File.WriteAllText(Path.Combine(projectDir, SheetFile(i)), template.Replace("%SheetName%", HttpUtility.HtmlEncode(sheetNames(i))).Replace("%Rows%", rows.ToString), Encoding.UTF8)
            Next
        End Sub
    End Class
End Namespace
