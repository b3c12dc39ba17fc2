' Turns a mapped network drive into the remote name it points to, using the Windows
' WNetGetConnection call, and reads a drive's total and free space through DriveInfo. Each
' function swallows its errors and falls back to its input or to 0.
Namespace _Drive
Public Module modDrive

    ''' <summary>
    ''' Returns 0 on success and puts the remote name in remoteName; length gives the buffer size in
    ''' characters.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("mpr.dll", EntryPoint:="WNetGetConnectionA", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Public Function WNetGetConnection(<System.Runtime.InteropServices.MarshalAs(System.Runtime. _
        InteropServices.UnmanagedType.VBByRefStr)> ByRef localName As String,
                                      ByVal remoteName As System.Text.StringBuilder,
                                      ByRef length As Integer) As Integer

    End Function

#Region "Drive: Get UNC"

    Public Function _ToUNC(ByVal Drive As String) As String
        Dim _Return As String = Drive
        Dim di As System.IO.DriveInfo
        Dim sb As System.Text.StringBuilder = Nothing
        Dim sMappedDrive As String

        Try
            'Check if drive is network
            sMappedDrive = Drive.Substring(0, Drive.IndexOf(":") + 1)
            If Not (String.IsNullOrEmpty(sMappedDrive)) Then
                'check if drive is map to network
                di = New System.IO.DriveInfo(sMappedDrive)
                If di.DriveType = IO.DriveType.Network Then
                    sb = New Text.StringBuilder(259)
                    Select Case WNetGetConnection(sMappedDrive, sb, sb.Capacity)
                        Case 0  'success
                            ' Only the remote name is returned, so any path after the drive letter
                            ' in the input is dropped; the folder module's _ToUNC appends that
                            ' part itself.
                            _Return = sb.ToString
                        Case Else 'error try in other ways
                    End Select
                Else
                    'not a mapping drive
                    'not network
                End If
            End If
        Catch ex As Exception
        End Try

        'Return
        _ToUNC = _Return

        'Clear
        If sb IsNot Nothing Then sb.Clear()
        sb = Nothing
        di = Nothing
        _Return = Nothing
        sMappedDrive = Nothing
    End Function

#End Region

#Region "Disk: Retrieve SpaceTotal"

    Public Function _SpaceTotal(ByVal Drive As String) As Long
        Dim di As System.IO.DriveInfo = Nothing
        Try
            di = New System.IO.DriveInfo(Drive)
            ' An absent or not-ready drive throws here, so 0 stands for any failure.
            _SpaceTotal = di.TotalSize
        Catch ex As Exception
            _SpaceTotal = 0
        End Try
        di = Nothing
    End Function

#End Region

#Region "Disk: Retrieve SpaceFree"

    Public Function _SpaceFree(ByVal Drive As String) As Long
        Dim di As System.IO.DriveInfo = Nothing
        Try
            di = New System.IO.DriveInfo(Drive)
            ' AvailableFreeSpace counts only the space the current user may use, so disk quotas
            ' can make it smaller than the drive's total free space.
            _SpaceFree = di.AvailableFreeSpace
        Catch ex As Exception
            _SpaceFree = 0
        End Try
        di = Nothing
    End Function

#End Region

End Module
End Namespace
