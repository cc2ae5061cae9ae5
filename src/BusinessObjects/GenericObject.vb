Imports System.Xml.Serialization

Namespace BusinessObjects
    ''' <summary>
    ''' Base of every element of a study. Variables and SectionItems are Nothing unless the type
    ''' holds them (HasVariables, HasSectionItems).
    ''' </summary>
    <Serializable()> _
    Public Class GenericObject
        <NonSerialized()> Private parentValue As GenericObject

        Public Property Name As String = ""
        Public Property Guid As System.Guid = System.Guid.NewGuid()
        Public Property DataTableName As String = ""
        Public Property Variables As List(Of Variable)
        <XmlArrayItem(GetType(Question)), XmlArrayItem(GetType(Information)), XmlArrayItem(GetType(CheckPoint))> _
        Public Property SectionItems As List(Of SectionItem)

        Public ReadOnly Property Parent As GenericObject
            Get
                Return parentValue
            End Get
        End Property

        Public Sub SetParent(ByVal obj As GenericObject)
            parentValue = obj
        End Sub

        Public ReadOnly Property HasVariables As Boolean
            Get
                Return TypeOf Me Is QuestionnaireSet OrElse TypeOf Me Is Questionnaire OrElse TypeOf Me Is Section
            End Get
        End Property

        Public ReadOnly Property HasSectionItems As Boolean
            Get
                Return TypeOf Me Is Section OrElse TypeOf Me Is CheckPoint
            End Get
        End Property

        Public Sub New()
            If HasVariables Then Variables = New List(Of Variable)
            If HasSectionItems Then SectionItems = New List(Of SectionItem)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
