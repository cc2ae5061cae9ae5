Namespace BusinessObjects
    Public Enum VariableScopes
        Section
        Questionnaire
        QuestionnaireSet
    End Enum

    ''' <summary>A variable of a set, questionnaire or section, keeping a question's data.</summary>
    <Serializable()> _
    Public Class Variable : Inherits GenericObject
        Public Property VariableName As String = ""
        Public Property DataType As String = ""
        Public Property ScreenTemplate As String = ""
        Public Property LegalValueTable As String = ""
        Public Property GroupText As String = ""
        Public Property MainText As String = ""
        Public Property AbsoluteMinimum As String = ""
        Public Property AbsoluteMaximum As String = ""
        Public Property Required As Boolean
        Public Property VariableScope As VariableScopes

        Public Sub New()
        End Sub

        Public Sub New(ByVal question As Question)
            Name = question.Name
            Guid = question.Guid
            DataTableName = question.DataTableName
            VariableName = question.VariableName
            DataType = question.DataType
            ScreenTemplate = question.ScreenTemplate
            LegalValueTable = question.LegalValueTable
            GroupText = question.GroupText
            MainText = question.MainText
            AbsoluteMinimum = question.AbsoluteMinimum
            AbsoluteMaximum = question.AbsoluteMaximum
            Required = question.Required
            VariableScope = question.VariableScope
        End Sub

        ''' <summary>A question with this variable's data, under this variable's parent.</summary>
        Public Function ToQuestion() As Question
            Dim result As New Question
            result.Name = Name
            result.Guid = Guid
            result.DataTableName = DataTableName
            result.VariableName = VariableName
            result.DataType = DataType
            result.ScreenTemplate = ScreenTemplate
            result.LegalValueTable = LegalValueTable
            result.GroupText = GroupText
            result.MainText = MainText
            result.AbsoluteMinimum = AbsoluteMinimum
            result.AbsoluteMaximum = AbsoluteMaximum
            result.Required = Required
            result.VariableScope = VariableScope
            result.SetParent(Parent)
            Return result
        End Function

        Public Sub SetVariableScope(ByVal ownerType As Type)
            If ownerType.Equals(GetType(Section)) Then
                VariableScope = VariableScopes.Section
            ElseIf ownerType.Equals(GetType(Questionnaire)) Then
                VariableScope = VariableScopes.Questionnaire
            ElseIf ownerType.Equals(GetType(QuestionnaireSet)) Then
                VariableScope = VariableScopes.QuestionnaireSet
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return VariableName
        End Function
    End Class
End Namespace
