' Keeps the asset sync clients and sends each of their subscriptions the play list of the matching
' local unit. A timer calls sendListUpdate every 30 minutes. That method stops the timer, walks
' every client's subscription list under a lock on MyList, then restarts the timer. AddItem either
' adds a client with a new id and sends all its subscriptions, or merges the new local/remote
' pairs into the existing client and sends only those. units belongs to the caller and is searched
' by guid on every send. Option Compare Text makes those id and guid equality checks
' case-insensitive.
Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading

Public Class AssetClientList

    Public MyList As New List(Of assetSyncClient)
    Public Event listChanged(sender As Object, e As assetEventArg)
    Public units As List(Of EmergencyPlayerUnit)
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, which is why sendListUpdate
    ''' locks MyList before walking it.
    ''' </summary>
    Public sendListtimer As New System.Timers.Timer
    Public logger As log4net.ILog

    Public Sub New(ByRef units As List(Of EmergencyPlayerUnit), logger As log4net.ILog)
        Me.logger = logger
        Me.units = units

        AddHandler sendListtimer.Elapsed, AddressOf sendListUpdate
        ' 30 * 60 * 1000 = 1,800,000 ms, which is one resend pass every 30 minutes.
        sendListtimer.Interval = 30 * 60 * 1000
        sendListtimer.Enabled = True
        sendListtimer.Start()

    End Sub

    Public Sub sendListUpdate()
        ' The timer is stopped for the length of the pass and restarted at the end, so a slow pass
        ' is not overlapped by the next Elapsed.
        sendListtimer.Stop()
        SyncLock MyList
            For i = 0 To MyList.Count - 1
                For j = 0 To MyList(i).subscribtionList.Count - 1
                    Try
                        ' If no unit has this guid, Find returns Nothing and reading
                        ' EmergencyPlayList throws. The Catch below logs it, and the loop goes on
                        ' to the next subscription.
                        Dim list As audioAssetList = units.Find(Function(xx) xx.EmergencyPlayerUnitGuid = MyList(i).subscribtionList(j).localunit).EmergencyPlayList
                        ' The payload pairs the local unit's play list with both unit ids, so the
                        ' receiver can tell which local list maps to which remote unit.
                        Dim listUpdate = New With {.assets = list, .id = MyList(i).subscribtionList(j).localunit, .remote = MyList(i).subscribtionList(j).remoteunit}
                        logger.Info("Sending List Update to LocalUnit: " & MyList(i).subscribtionList(j).localunit & " RemoteUnit: " & MyList(i).subscribtionList(j).remoteunit)

                        MyList(i).sendList(listUpdate, MyList(i).subscribtionList(j).remoteunit, MyList(i).subscribtionList(j).localunit)
                    Catch ex As Exception
                        logger.Error("Sending List Update to LocalUnit: " & MyList(i).subscribtionList(j).localunit & " failed", ex)
                    End Try
                Next
            Next
        End SyncLock
        sendListtimer.Start()

    End Sub

    Public Sub AddItem(item As assetSyncClient)

        SyncLock (MyList)
            ' Clients are matched by id alone. When there are several matches, only the first one
            ' (foundClients(0)) gets the merged subscriptions.
            Dim foundClients As List(Of assetSyncClient) = MyList.FindAll(Function(x) x.id = item.id)
            If foundClients.Count < 1 Then

                MyList.Add(item)

                For i = 0 To item.subscribtionList.Count - 1
                    Try
                        Dim list As audioAssetList = units.Find(Function(xx) xx.EmergencyPlayerUnitGuid = item.subscribtionList(i).localunit).EmergencyPlayList
                        Dim listUpdate = New With {.assets = list, .id = item.subscribtionList(i).localunit, .remote = item.subscribtionList(i).remoteunit}
                        logger.Info("Sending List Update to LocalUnit: " & item.subscribtionList(i).localunit & " RemoteUnit: " & item.subscribtionList(i).remoteunit)

                        item.sendList(listUpdate, item.subscribtionList(i).remoteunit, item.subscribtionList(i).localunit)
                    Catch ex As Exception
                        logger.Error("Sending List Update to LocalUnit: " & item.subscribtionList(i).localunit & " failed", ex)
                    End Try
                Next

            Else

                For i = 0 To item.subscribtionList.Count - 1
                    ' A subscription counts as already present only when both localunit and
                    ' remoteunit match. For example, if the existing client has A→X and the
                    ' incoming one has A→X and A→Y, only A→Y is added and sent.
                    If foundClients(0).subscribtionList.Find(Function(y) (y.localunit = item.subscribtionList(i).localunit And y.remoteunit = item.subscribtionList(i).remoteunit)) Is Nothing Then

                        foundClients(0).addNewSub(item.subscribtionList(i))
                        Try
                            Dim list As audioAssetList = units.Find(Function(xx) xx.EmergencyPlayerUnitGuid = item.subscribtionList(i).localunit).EmergencyPlayList
                            Dim listUpdate = New With {.assets = list, .id = item.subscribtionList(i).localunit, .remote = item.subscribtionList(i).remoteunit}
                            logger.Info("Sending List Update to LocalUnit: " & item.subscribtionList(i).localunit & " RemoteUnit: " & item.subscribtionList(i).remoteunit)

                            item.sendList(listUpdate, item.subscribtionList(i).remoteunit, item.subscribtionList(i).localunit)
                        Catch ex As Exception
                            logger.Error("Sending List Update to LocalUnit: " & item.subscribtionList(i).localunit & " failed", ex)
                        End Try
                    End If
                Next
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Adds the client without sending any list or checking for duplicates.
    ''' </summary>
    Public Sub AddItemNoUpdate(item As assetSyncClient)
        SyncLock MyList
            MyList.Add(item)
        End SyncLock
    End Sub

    Public Sub RemoveItem(item As assetSyncClient)
        SyncLock MyList
            MyList.Remove(item)
        End SyncLock
    End Sub

    Public ReadOnly Property count As Integer
        Get
            Return MyList.Count
        End Get

    End Property

    ''' <summary>
    ''' The index is not range-checked here, so an index outside 0..count-1 makes the List indexer
    ''' throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Function getTrack(ByVal index As Integer) As String
        SyncLock MyList
            Return MyList(index).name
        End SyncLock
    End Function
    ''' <summary>
    ''' Raises listChanged with the given client as sender. No other code in this class raises the
    ''' event.
    ''' </summary>
    Public Sub updateAsset(asset As assetSyncClient, args As assetEventArg)
        RaiseEvent listChanged(asset, args)

    End Sub

End Class
