' Stand-in for the licensing component MSBTLC60.CInfo (COM, not to be had here), with only the
' members that CHwKey, CRockey4ND and HardwareLicense call. It finds no key and always refuses:
' reads and writes return False with the error from GetError, and nothing ever yields key data.
Namespace MSBTLC60
    Public Class CInfo
        Private Const NoKey As String = "No licence key found"

        Public Function GetInfo(ByVal Index As Short) As String
            Return String.Empty
        End Function

        Public Function GetInfoMax() As Integer
            Return 0
        End Function

        Public Sub SetInfo(ByVal Buffer() As Byte, ByVal Length As UShort, ByRef Value As String)
            Value = String.Empty
        End Sub

        Public Sub SetInfo2(ByVal Buffer() As Byte, ByVal Length As UShort, ByVal Value As String)
        End Sub

        Public Sub SetInfo3(ByVal Value As String)
        End Sub

        Public Sub SetInfo4(ByVal Value As String)
        End Sub

        Public Sub SetInfo5(ByVal Value As String, ByRef Target As String)
            Target = String.Empty
        End Sub

        Public Sub SetInfo6(ByVal Value As String, ByRef Text As String)
            Text = String.Empty
        End Sub

        Public Sub SetInfo7(ByRef Value As String)
            Value = String.Empty
        End Sub

        Public Function ValueRead2(ByRef ClientID As String, ByRef Data As String) As Boolean
            ClientID = String.Empty
            Data = String.Empty
            Return False
        End Function

        Public Function ValueWrite2(ByVal ClientID As String, ByVal Data As String) As Boolean
            Return False
        End Function

        Public Sub GetError(ByRef Number As Long, ByRef Description As String)
            Number = 1
            Description = NoKey
        End Sub
    End Class
End Namespace
