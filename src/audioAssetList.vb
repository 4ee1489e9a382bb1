' Holds a list of audio assets guarded by a private lock object. It raises listChanged on AddItem,
' on RemoveItem and on explicit updateAsset calls. AssetList returns a copy taken under the lock,
' so callers can iterate it while other threads change the list. Events are raised after the lock
' is released, so a handler that calls back into the list does not wait on it. Option Compare Text
' makes the name match in findAsset case-insensitive.
Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Class audioAssetList
    Private ReadOnly MyList As New List(Of audioAsset)
    Private ReadOnly _lock As New Object
    Public Event listChanged(sender As Object, e As assetEventArg)

    Public ReadOnly Property AssetList As List(Of audioAsset)
        Get
            SyncLock _lock
                ' The copy is a new list, but it holds the same audioAsset objects, so changes to
                ' an asset are visible through both lists.
                Return New List(Of audioAsset)(MyList)
            End SyncLock
        End Get
    End Property

    Public Sub AddItem(item As audioAsset)
        SyncLock _lock
            MyList.Add(item)
        End SyncLock
        RaiseEvent listChanged(item, New assetEventArg(assetEventArg.updateType.assetadd, item.type))
    End Sub

    ''' <summary>
    ''' Used when an add should not notify listeners; no listChanged event is raised.
    ''' </summary>
    Public Sub AddItemNoUpdate(item As audioAsset)
        SyncLock _lock
            MyList.Add(item)
        End SyncLock
    End Sub

    Public Sub RemoveItem(item As audioAsset)
        SyncLock _lock
            MyList.Remove(item)
        End SyncLock
        ' The assetdelete event is raised even when the item was not in the list and Remove
        ' changed nothing.
        RaiseEvent listChanged(item, New assetEventArg(assetEventArg.updateType.assetdelete, item.type))
    End Sub

    Public ReadOnly Property count As Integer
        Get
            SyncLock (_lock)
                Return MyList.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Never throws for an out-of-range index: an empty list gives an empty string, and other
    ''' indexes are clamped. For example, with Count 3, index 5 returns item 2 and index -1 returns
    ''' item 0, and each clamp is logged at debug level.
    ''' </summary>
    Public Function getTrack(ByVal index As Integer) As String
        SyncLock _lock
            Dim requestedIndex As Integer = index

            ' Guard: empty list
            If MyList.Count = 0 Then
                Return String.Empty
            End If

            ' Clamp index
            If index < 0 Then
                index = 0
            ElseIf index >= MyList.Count Then
                index = MyList.Count - 1
            End If

            If requestedIndex <> index Then
                EmergencyPlayer.logger.Debug($"getTrack index clamped from {requestedIndex} to {index}, Count={MyList.Count}")
            End If

            Return MyList(index).name
        End SyncLock
    End Function

    Public Function findAsset(filename As String) As audioAsset
        SyncLock _lock
            ' Returns the first asset whose name matches, or Nothing when there is none.
            Return MyList.Find(Function(c) c.name = filename)
        End SyncLock
    End Function

    Public Sub updateAsset(asset As audioAsset, args As assetEventArg)
        RaiseEvent listChanged(asset, args)

    End Sub


End Class
