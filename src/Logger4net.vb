Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports log4net.Repository.Hierarchy

''' <summary>
''' Programmatic log4net set-up, so each TCP control server can log to a file of its own.
''' </summary>
Public Class Logger4net
    Public Shared Sub SetLevel(loggerName As String, levelName As String)
        ' The cast needs log4net's default hierarchy repository; levelName is looked up by name in
        ' its LevelMap, e.g. "DEBUG".
        Dim log As Logger = CType(LogManager.GetLogger(loggerName).Logger, Logger)
        log.Level = log.Hierarchy.LevelMap(levelName)
    End Sub

    Public Shared Function CreateFileAppender(name As String, fileName As String) As IAppender
        Dim appender As New FileAppender With {
            .Name = name,
            .File = fileName.Replace("\", IO.Path.DirectorySeparatorChar),
            .AppendToFile = True,
            .Layout = New PatternLayout("%date [%thread] %-5level - %message%newline")
        }
        ' The appender opens its file only here, after its properties are set.
        appender.ActivateOptions()
        Return appender
    End Function

    Public Shared Sub AddAppender2(log As ILog, appender As IAppender)
        ' Added to this logger alone; with log4net's default additivity its events still also
        ' reach the root's console and file appenders.
        CType(log.Logger, Logger).AddAppender(appender)
    End Sub
End Class
