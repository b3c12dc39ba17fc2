' Polls one file for changes by keeping its last-seen size and date text and comparing them with
' fresh values on request. Setting _FileName to a different name, or calling _LoadInformation,
' loads the values and restarts an internal stopwatch. _IsChanged reloads only once
' _CheckFileEvery milliseconds have passed since that load.
Imports ZenvaLio._File
Imports ZenvaLio._Misc
Imports System.Diagnostics

Namespace _File
Public Class CCheckChanged : Implements IDisposable
    Private disposed As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If

            Local_Finalize()
            Me.disposed = True
        End If
    End Sub
    Private stPrivate As S_Private
    Private Structure S_Private
        Public Filename As String
        Public swLastCheckFile As Stopwatch
    End Structure

    Public Property _DateTime As String = ""            'Datetime of file
    Public Property _FileSize As Long = 0L              'Size of file
    ''' <summary>
    ''' Only stamped by _LoadInformation; _IsChanged measures its interval with the stopwatch
    ''' instead.
    ''' </summary>
    Public Property _LastCheckFile As Date = Nothing    'Date do check file
    Public Property _CheckFileEvery As Long = 0L        'Milliseconds do check information file
    Public Property _TimeoutLoadInformation As Long = 2000     'Milliseconds to wait load information
    Public Property _FileName As String
        Get
            Return stPrivate.Filename
        End Get
        Set(value As String)
            ' Case-insensitive, so "C:\A.txt" after "c:\a.txt" keeps the old values and does not
            ' reload.
            If String.Compare(stPrivate.Filename, value, True) <> 0 Then
                stPrivate.Filename = value

                _LoadInformation()
            End If
        End Set
    End Property

    Public Sub New()
        stPrivate.Filename = ""
        ' Created stopped, so ElapsedMilliseconds stays 0 and _IsChanged reports nothing until a
        ' first load runs.
        stPrivate.swLastCheckFile = New Stopwatch()
    End Sub
    Private Sub Local_Finalize()
        Try
            stPrivate.swLastCheckFile.Reset()
        Catch ex As Exception

        End Try
        stPrivate.swLastCheckFile = Nothing

        stPrivate.Filename = Nothing
    End Sub

    Public Function _IsChanged() As Boolean
        Dim bChanged As Boolean = False
        Dim iFileSize As Long
        Dim sDateTime As String = ""

        ' Zero or negative disables checking, and the result is always False.
        If _CheckFileEvery > 0 Then
            ' With _CheckFileEvery = 1000, a call 1500 ms after the last load reloads and
            ' compares, while a call at 800 ms returns False without touching the file.
            If stPrivate.swLastCheckFile.ElapsedMilliseconds > _CheckFileEvery Then
                iFileSize = _FileSize
                sDateTime = _DateTime

                _LoadInformation()

                ' The size is compared numerically and the date text case-sensitively, so any
                ' difference in either counts as a change.
                If _FileSize <> iFileSize OrElse String.Compare(_DateTime, sDateTime) <> 0 Then
                    bChanged = True
                End If
            End If
        End If

        sDateTime = Nothing
        Return bChanged
    End Function
    ''' <summary>
    ''' Restarting the stopwatch here starts a new interval for _IsChanged after each load, whether
    ''' it was explicit or came from the property.
    ''' </summary>
    Public Sub _LoadInformation()
        _DateTime_Size(stPrivate.Filename, _FileSize, _DateTime, _TimeoutLoadInformation)
        _LastCheckFile = Nothing
        _LastCheckFile = Date.UtcNow
        stPrivate.swLastCheckFile.Restart()
    End Sub

End Class
End Namespace
