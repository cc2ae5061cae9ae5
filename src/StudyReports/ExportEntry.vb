Namespace jR
    ''' <summary>One row of the field check list, keyed by X9Z.</summary>
    Public Class ExportEntry
        Public X9Z As String
        Public D9p As String
        Public s91 As String
        Public B9X As String
        Public w9Y As String
        Public f9V As String
        Public q98 As String
    End Class
End Namespace

Namespace xN
    ''' <summary>One row of the study summary.</summary>
    Public Class ResponseRow
        Public w9h As String
        Public w9K As String
        Public q9b As String
        Public f9E As String
        Public C9G As String
        Public y9g As String
        Public E9L As String
        Public h9v As String
        Public q9x As String
        Public n9N As String
        Public L95 As String
        Public N9R As String
    End Class
End Namespace
