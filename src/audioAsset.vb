' Records an audio file by its path, together with its owning player id, its category and the
' file's last write time in UTC.
Imports System
Imports Newtonsoft.Json
Imports LiteDB

Public Class audioAsset
    Public fileInfo As IO.FileInfo
    Public name As String
    Public lastUpdated As DateTime
    Public playerid As String
    Public type As assetEventArg.assetType
    Public Sub New(name As String, playerid As String, type As assetEventArg.assetType)
        Me.playerid = playerid
        Me.name = name
        ' Constructing a FileInfo does not require the file to exist. For a missing file,
        ' LastWriteTimeUtc returns a fixed placeholder time instead of throwing.
        fileInfo = New IO.FileInfo(name)
        lastUpdated = fileInfo.LastWriteTimeUtc
        Me.type = type
    End Sub

    ''' <summary>
    ''' Points the asset at a new path and refreshes its timestamp. playerid and type stay the same.
    ''' </summary>
    Public Sub updateAsset(filename As String)
        name = filename
        fileInfo = New IO.FileInfo(filename)
        lastUpdated = fileInfo.LastWriteTimeUtc
    End Sub
End Class
