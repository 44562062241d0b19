' Keeps a lock-guarded map of waiters keyed by string id, each holding an event and a result slot:
' AddSynch registers one, AddSynchResult stores a result and signals it, and ReleaseSynch removes
' it and signals.
Imports System.Data.SqlClient
Imports System.Threading

Module ElviTor
    Private dbSynchs As Dictionary(Of String, dbSynch) = New Dictionary(Of String, dbSynch)
    Public Sub AddSynch(ByVal sId As String, ByVal mrEvent As dbSynch)
        On Error GoTo Herr
        GoTo Hok
Herr:
        Common.DealError(Err.Description & "  @  Database.AddSynch")
        Resume Next
Hok:
        SyncLock dbSynchs
            ' A duplicate sId makes Add throw; the error is reported and the first waiter stays
            ' registered.
            dbSynchs.Add(sId, mrEvent)
        End SyncLock
    End Sub
    Public Sub AddSynchResult(ByVal sId As String, ByVal Result As dbResult)
        Try
            SyncLock dbSynchs
                ' Unknown or already released ids are skipped, so a late result is dropped.
                If dbSynchs.ContainsKey(sId) Then
                    Dim dSynch As dbSynch = dbSynchs(sId)
                    dSynch.Result = Result
                    dSynch.mrEvent.Set()
                End If
            End SyncLock
        Catch ex As Collections.Generic.KeyNotFoundException
        Catch ex As System.Exception
            Common.DealError(ex.Message & "  @  Database.AddSynchResult")
        End Try
    End Sub
    Public Sub ReleaseSynch(ByVal sId As String)
        On Error GoTo Herr
        GoTo Hok
Herr:
        Common.DealError(Err.Description & "  @  Database.ReleaseSynch")
        Resume Next
Hok:
        SyncLock dbSynchs
            Dim dSynch As dbSynch = dbSynchs(sId)
            dbSynchs.Remove(sId)
            ' The waiter still wakes here; its Result stays Nothing unless a result came first.
            dSynch.mrEvent.Set()
        End SyncLock
    End Sub
    Friend Class dbSynch
        Public mrEvent As ManualResetEvent
        Public Result As dbResult
    End Class
End Module
