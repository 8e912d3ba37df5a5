''' <summary>
''' The job's log: a log4net logger set up from the log4net section of App.config.
''' </summary>
Module Logger

    Public ReadOnly Log As log4net.ILog = Configure()

    Private Function Configure() As log4net.ILog
        log4net.Config.XmlConfigurator.Configure(log4net.LogManager.GetRepository(GetType(Logger).Assembly))
        Return log4net.LogManager.GetLogger(GetType(Logger))
    End Function

End Module
