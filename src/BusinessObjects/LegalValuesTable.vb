Namespace BusinessObjects
    <Serializable()> _
    Public Class LegalValuesTable
        Public Property Name As String = ""
        Public Property LegalValues As New List(Of LegalValueItem)

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    <Serializable()> _
    Public Class LegalValueItem
        Public Property Text As String = ""
        Public Property Value As Integer
        Public Property ShortName As String = ""
        Public Property Hidden As Boolean
    End Class

    ''' <summary>State shared by the whole program: the open study and the serialization mode.</summary>
    Public Class ContextClass
        Public Shared Property Study As Study
        Public Shared Property TrailSerialization As Boolean
        Public Shared Property RecursiveSerialization As Boolean
    End Class
End Namespace
