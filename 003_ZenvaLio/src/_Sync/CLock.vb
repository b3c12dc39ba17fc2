Imports ZenvaLio._Date

Namespace _Sync
    ''' <summary>
    ''' Keyed lock table. Each key has a holder count lCnt. Two 0/1 flags set with
    ''' Interlocked.Exchange keep the table consistent: lCmp guards one entry, and Synch.lMT guards
    ''' appending a new one.
    ''' </summary>
    Public Class CLock
        Private Structure rcLock
            Public sKey As String
            Public sComment As String
            Public lCnt As Long       'r/w InSync 
            Public lCmp As Long       'r/w InAsync 
        End Structure
        Private Structure rcSynchro
            Public lMT As Long         'r/w InAsync
            Public lCLock As Long      'r/w InAsync
        End Structure

        Private Locks(-1) As rcLock
        Private Synch As rcSynchro
        Private lTimeoutMS, lTimeoutLogMS As Long

        Public Sub New()
            ' 0 means wait without limit; the log notice fires after 6000 ms.
            TimeOutMS = 0
            TimeOutLogMS = 6000
        End Sub
        Public Property TimeOutMS As Long
            Get
                Return lTimeoutMS
            End Get
            Set(value As Long)
                lTimeoutMS = value
            End Set
        End Property
        Public Property TimeOutLogMS As Long
            Get
                Return lTimeoutLogMS
            End Get
            Set(value As Long)
                lTimeoutLogMS = value
            End Set
        End Property
        Public Event _evNotifyTimeOutLog(Key As String, Comment As String)
        ''' <summary>
        ''' Linear, case-sensitive search, returning -1 when the key is absent.
        ''' </summary>
        Private Function LockIndex(_Key As String) As Integer

            Dim Rtn As Integer = -1
            Dim lId1, lId2 As Integer
            Try
                lId2 = Locks.Length - 1
                For lId1 = 0 To lId2
                    If String.Compare(Locks(lId1).sKey, _Key) = 0 Then
                        Rtn = lId1
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try

            Return Rtn
        End Function

        ' utiliser InSync, avant d'aquerir le verrou (et qu'il n'existe pas)
        ' necessite que les appels soit veculises dans le temps - par un Mutex la en l'occurence
        ' (sans qu'un autre thread puisse changer l'heure durant la gestion du verrou
        Public Sub _Lock(Key As String, Comment As String)

            ' Try Lock (in _InSync)

            ' if is already locked, sleep (5ms)
            ' try again until the lock is taken

            'TimeOutMS exceeded: the lock is taken anyway
            'TimeOutLogMS exceeded: _evNotifyTimeOutLog is raised once

            Dim lIdLock As Long
            ' Every timeout check uses this one start time, so time spent spinning on the guards
            ' counts too.
            Dim MT As Date = Date.UtcNow
            Dim bLogTimeOut As Boolean = False

            Do

                If Threading.Interlocked.Read(Synch.lCLock) = 0 Then
                    Dim bLocked As Boolean = False,
                        bInSyncAcquired As Boolean = False,
                        bItemAcquired As Boolean = False,
                        bInSyncExecuted As Boolean = False

                    If Threading.Interlocked.Read(Synch.lMT) = 0 Then
                        Try
                            ' if Key not found (not exist) LockIndex return -1 de toute façon
                            lIdLock = LockIndex(Key)
                            If lIdLock >= 0 Then
                                If Threading.Interlocked.Exchange(Locks(lIdLock).lCmp, 1) = 0 Then
                                    ' An append that began meanwhile copies the table, so the
                                    ' entry is given back and the pass tried again.
                                    If Threading.Interlocked.Read(Synch.lMT) = 0 Then
                                        bLocked = True
                                        bItemAcquired = True 'lock entry aquired.
                                    Else
                                        Threading.Interlocked.Exchange(Locks(lIdLock).lCmp, 0)
                                    End If
                                End If
                            ElseIf Threading.Interlocked.Exchange(Synch.lMT, 1) = 0 Then
                                bLocked = True
                                bInSyncAcquired = True 'mutex aquired.
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    If bLocked Then
                        Try


                            If 0 > lIdLock Then
                                ' Entries held by other threads are given back before the table
                                ' is copied or dropped.
                                For lIdLock = 0 To Locks.Length - 1
                                    Do While Threading.Interlocked.Read(Locks(lIdLock).lCmp) <> 0
                                        Threading.Thread.Sleep(1)
                                    Loop
                                Next
                                lIdLock = Locks.Length
                                ' Past 40000 entries the whole table is dropped before appending,
                                ' so keys held at that moment are forgotten and start again at
                                ' count 1.
                                If lIdLock > 40000 Then
                                    Erase Locks
                                    ReDim Locks(-1)
                                    lIdLock = Locks.Length
                                End If
                                ReDim Preserve Locks(Locks.Length)
                                Locks(lIdLock).sKey = Key
                                Locks(lIdLock).sComment = Comment
                                Locks(lIdLock).lCnt = 1
                                bInSyncExecuted = True
                            Else
                                If Locks(lIdLock).lCnt <= 0 Then
                                    Locks(lIdLock).sComment = Comment
                                    Locks(lIdLock).lCnt = 1
                                    bInSyncExecuted = True
                                Else
                                    ' With a positive TimeOutMS, a busy key is shared once the
                                    ' wait runs out, pushing lCnt above 1. The notice below is
                                    ' only reachable when TimeOutMS is 0 or less.
                                    If TimeOutMS > 0 Then
                                        If _ElapsedMilliseconds(MT) >= TimeOutMS Then
                                            Locks(lIdLock).lCnt += 1
                                            bInSyncExecuted = True
                                        End If
                                    Else
                                        If TimeOutLogMS > 0 AndAlso bLogTimeOut = False AndAlso _ElapsedMilliseconds(MT) >= TimeOutLogMS Then
                                            bLogTimeOut = True
                                            ' Raised while this entry's lCmp is held, so a handler
                                            ' that calls _Lock for the same key, or for a new key
                                            ' of this table, never gets it.
                                            RaiseEvent _evNotifyTimeOutLog(Key, Comment)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                        ' Both guards are released after every pass, success or not, so each is
                        ' held for one attempt only and never across the Sleep.
                        If bInSyncAcquired Then Threading.Interlocked.Exchange(Synch.lMT, 0)
                        If bItemAcquired Then Threading.Interlocked.Exchange(Locks(lIdLock).lCmp, 0)
                        If bInSyncExecuted Then Exit Do
                    End If


                ElseIf Threading.Interlocked.Read(Synch.lMT) = 1 Then
                    Threading.Interlocked.Exchange(Synch.lMT, 0)
                End If
                Threading.Thread.Sleep(5)
            Loop
            MT = Nothing
        End Sub

        ''' <summary>
        ''' Lowers the key's holder count under the entry's guard, as _Lock takes it, so a waiter
        ''' gets the key once the count reaches 0. An unknown key is left alone.
        ''' </summary>
        Public Sub _UnLock(Key As String)
            Dim lIdLock As Long

            Do
                If Threading.Interlocked.Read(Synch.lCLock) = 0 AndAlso Threading.Interlocked.Read(Synch.lMT) = 0 Then
                    Try
                        lIdLock = LockIndex(Key)
                        If 0 > lIdLock Then Exit Do
                        If Threading.Interlocked.Exchange(Locks(lIdLock).lCmp, 1) = 0 Then
                            ' As in _Lock, an append that began meanwhile goes first.
                            If Threading.Interlocked.Read(Synch.lMT) = 0 Then
                                If Locks(lIdLock).lCnt > 0 Then Locks(lIdLock).lCnt -= 1
                                Threading.Interlocked.Exchange(Locks(lIdLock).lCmp, 0)
                                Exit Do
                            End If
                            Threading.Interlocked.Exchange(Locks(lIdLock).lCmp, 0)
                        End If
                    Catch ex As Exception

                    End Try
                End If
                Threading.Thread.Sleep(5)
            Loop
        End Sub

    End Class

End Namespace
