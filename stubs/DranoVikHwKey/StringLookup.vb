' Stand-in for the code's own hidden strings (StringLookup.a(n)), which CRemote reads: it decodes
' nothing and puts no text in their place, so every call gives an empty string and never throws.
Friend NotInheritable Class StringLookup
    Private Sub New()
    End Sub

    Public Shared Function a(ByVal Index As Integer) As String
        Return String.Empty
    End Function
End Class
