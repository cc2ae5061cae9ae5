Namespace BusinessObjects
    <Serializable()> _
    Public Class SectionItem : Inherits GenericObject
        Public Property Number As String = ""
        Public Property MainText As String = ""

        Public Overrides Function ToString() As String
            Return (Number & " " & MainText).Trim
        End Function
    End Class

    <Serializable()> _
    Public Class Question : Inherits SectionItem
        ' The exporters call string methods on these, so they must not be Nothing.
        Public Property VariableName As String = ""
        Public Property DataType As String = ""
        Public Property ScreenTemplate As String = ""
        Public Property LegalValueTable As String = ""
        Public Property GroupText As String = ""
        Public Property AbsoluteMinimum As String = ""
        Public Property AbsoluteMaximum As String = ""
        Public Property Required As Boolean
        Public Property Visible As Boolean = True
        Public Property VariableScope As VariableScopes
    End Class

    <Serializable()> _
    Public Class Information : Inherits SectionItem
    End Class

    <Serializable()> _
    Public Class CheckPoint : Inherits SectionItem
        Public Property Condition As String = ""
        Public Property BranchIf As Boolean
    End Class
End Namespace
