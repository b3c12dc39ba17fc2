Imports System.IO

Namespace _Drive
''' <summary>
''' modDrive
''' </summary>
Public Module modDrive
    ''' <summary>
    ''' Win32 call that returns the remote name behind a local drive name; a return of 0 means
    ''' success, and length passes in the buffer size.
    ''' </summary>
    Public Declare Ansi Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal localName As String, ByVal remoteName As System.Text.StringBuilder, ByRef length As Int32) As Int32
    Public Function _ToUNC(ByVal Drive As String) As String
        Dim sRet As String = Drive
        Dim szDrive As String = Nothing
        Dim di As DriveInfo
        Dim r As Integer
        Dim sbRoute As System.Text.StringBuilder = Nothing
        Try
            ' Keeps the text up to and including the first colon. With no colon, IndexOf gives -1,
            ' the substring is empty, and the input comes back unchanged.
            szDrive = Drive.Substring(0, Drive.IndexOf(":") + 1)
            If Not String.IsNullOrEmpty(szDrive) Then
                di = New DriveInfo(szDrive)
                If di.DriveType = DriveType.Network Then
                    sbRoute = New System.Text.StringBuilder(259)
                    r = WNetGetConnection(szDrive, sbRoute, sbRoute.Capacity)
                    ' On success the result is only the remote name for the drive, so any path
                    ' after the colon is dropped; any failure returns the input as given.
                    If r = 0 Then sRet = sbRoute.ToString
                End If
            End If
        Catch ex As Exception
        End Try
        If sbRoute IsNot Nothing Then sbRoute.Clear()
        sbRoute = Nothing
        Return sRet
    End Function
    Public Function _SpaceTotal(ByVal Drive As String) As Long
        Dim lSpace As Long
        Dim di As DriveInfo

        Try
            di = New DriveInfo(Drive)
            lSpace = di.TotalSize
            Return lSpace
        Catch ex As Exception
            ' Any error, such as a drive that is not ready or does not exist, returns 0, which
            ' callers cannot tell apart from a real size of 0.
            Return 0
        End Try
    End Function
    Public Function _SpaceFree(ByVal Drive As String) As Long
        Dim lSpace As Long
        Dim di As DriveInfo

        Try
            di = New DriveInfo(Drive)
            lSpace = di.AvailableFreeSpace
            Return lSpace
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Module
End Namespace
