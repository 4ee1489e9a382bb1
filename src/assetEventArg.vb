' Describes one asset change for listChanged events: which kind of update happened, which asset
' category it concerns, and, for renames, the previous file name.
Imports System

Public Class assetEventArg
    Inherits EventArgs
    Public Enum updateType
        metadata
        audio
        fullasset
        assetdelete
        assetadd
        subscribe
        unsubscribe
        assetrename
    End Enum

    Public Enum assetType
        none
        stationid
        playlists
    End Enum

    Public update As updateType
    Public type As assetType
    ''' <summary>
    ''' Starts as an empty string, and passing Nothing to the constructor leaves it that way, so
    ''' handlers never read Nothing here.
    ''' </summary>
    Public oldname As String = ""
    Public Sub New(update As updateType, type As assetType, Optional oldfilename As String = Nothing)
        If Not oldfilename Is Nothing Then
            oldname = oldfilename
        End If
        Me.update = update
        Me.type = type
    End Sub
End Class
