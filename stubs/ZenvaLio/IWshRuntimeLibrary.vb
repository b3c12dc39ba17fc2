' Stand-in for the Windows Script Host shortcut objects (COM, not to be had here): only the members
' that modMiscellaneous._Shortcut_Create calls. Save writes a shell link file (.lnk) holding the
' description, target, working folder, arguments and icon as its string data.
Namespace IWshRuntimeLibrary
    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As Object
            If Not PathLink.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException(PathLink)
            Return New IWshShortcut(PathLink)
        End Function
    End Class

    Public Class IWshShortcut
        Private ReadOnly sFullName As String
        Public Property TargetPath As String = ""
        Public Property Arguments As String = ""
        Public Property Description As String = ""
        Public Property WorkingDirectory As String = ""
        Public Property IconLocation As String = ""

        Friend Sub New(ByVal FullName As String)
            sFullName = FullName
        End Sub

        Public Sub Save()
            Dim sIcon As String = IconLocation
            Dim iIcon As Integer = 0
            Dim iComma As Integer = sIcon.LastIndexOf(","c)
            If iComma >= 0 AndAlso Integer.TryParse(sIcon.Substring(iComma + 1), iIcon) Then sIcon = sIcon.Substring(0, iComma)

            Using oStream As New IO.FileStream(sFullName, IO.FileMode.Create), oWriter As New IO.BinaryWriter(oStream)
                oWriter.Write(&H4C)                                               'HeaderSize
                oWriter.Write(New Guid("00021401-0000-0000-C000-000000000046").ToByteArray())
                oWriter.Write(&H4 Or &H8 Or &H10 Or &H20 Or &H40 Or &H80)         'Name, RelativePath, WorkingDir, Arguments, IconLocation, Unicode
                oWriter.Write(New Byte(31) {})                                     'Attributes, times, size
                oWriter.Write(iIcon)
                oWriter.Write(1)                                                  'ShowNormal
                oWriter.Write(New Byte(11) {})                                     'HotKey, reserved
                For Each sValue As String In {Description, TargetPath, WorkingDirectory, Arguments, sIcon}
                    oWriter.Write(CUShort(sValue.Length))
                    oWriter.Write(System.Text.Encoding.Unicode.GetBytes(sValue))
                Next
            End Using
        End Sub
    End Class
End Namespace
