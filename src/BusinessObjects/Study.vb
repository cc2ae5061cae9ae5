Imports System.IO
Imports System.Xml.Serialization

Namespace BusinessObjects
    <Serializable()> _
    Public Class Study : Inherits GenericObject
        Public Property Version As String = ""
        Public Property lastModification As Date
        Public Property QuestionnarieSets As New List(Of QuestionnaireSet)
        Public Property LegalValuesTables As New List(Of LegalValuesTable)

        ''' <summary>The legal value table of ContextClass.Study with that name, else Nothing.</summary>
        Public Shared Function GetLegalValuesByName(ByVal name As String) As LegalValuesTable
            Return ContextClass.Study.LegalValuesTables.Find(Function(t) t.Name = name)
        End Function

        ''' <summary>Reads a study file and links every object to its parent.</summary>
        Public Shared Function Load(ByVal path As String) As Study
            Dim result As Study
            Using reader As New StreamReader(path)
                result = CType(New XmlSerializer(GetType(Study)).Deserialize(reader), Study)
            End Using
            For Each questionnaireSet As QuestionnaireSet In result.QuestionnarieSets
                LinkChildren(questionnaireSet, result)
                For Each questionnaire As Questionnaire In questionnaireSet.Questionnaires
                    LinkChildren(questionnaire, questionnaireSet)
                    For Each section As Section In questionnaire.Sections
                        LinkChildren(section, questionnaire)
                    Next
                Next
            Next
            Return result
        End Function

        Private Shared Sub LinkChildren(ByVal obj As GenericObject, ByVal parent As GenericObject)
            obj.SetParent(parent)
            If obj.HasVariables Then
                For Each var As Variable In obj.Variables
                    var.SetParent(obj)
                Next
            End If
            If obj.HasSectionItems Then
                For Each item As SectionItem In obj.SectionItems
                    LinkChildren(item, obj)
                Next
            End If
        End Sub

        Public Sub Save(ByVal path As String)
            Using writer As New StreamWriter(path)
                Call New XmlSerializer(GetType(Study)).Serialize(writer, Me)
            End Using
        End Sub
    End Class

    <Serializable()> _
    Public Class QuestionnaireSet : Inherits GenericObject
        Public Property Questionnaires As New List(Of Questionnaire)
    End Class

    <Serializable()> _
    Public Class Questionnaire : Inherits GenericObject
        Public Property MultipleInstances As Boolean
        Public Property Sections As New List(Of Section)
    End Class

    <Serializable()> _
    Public Class Section : Inherits GenericObject
    End Class
End Namespace
