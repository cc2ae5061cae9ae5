' Stand-in for the program's string table. The program's own strings are hidden behind offsets
' into that table; this stand-in decodes nothing and gives one uniform token per offset.
Namespace Localization2
    Public Class StringTable
        ''' <summary>The token for a hidden string: TtA(3172) gives "_3172".</summary>
        Public Shared Function TtA(ByVal offset As Integer) As String
            Return "_" & offset
        End Function
    End Class
End Namespace
