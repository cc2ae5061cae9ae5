Namespace StudyReports
    ''' <summary>One row of the field check list, keyed by VariableName.</summary>
    Public Class ExportEntry
        Public VariableName As String
        Public Text As String
        Public DataType As String
        Public LegalValues As String
        Public Range As String
        Public Locations As String
        Public Tables As String
    End Class

    ''' <summary>One row of the study summary.</summary>
    Public Class ResponseRow
        Public MacroName As String
        Public QuestionnaireName As String
        Public SectionName As String
        Public Number As String
        Public VariableNames As String
        Public Text As String
        Public DataType As String
        Public Range As String
        Public LegalValues As String
        Public Required As String
        Public VariableScope As String
        Public TableName As String
    End Class
End Namespace
