''' <summary>
''' Prepares the application before a job runs.
''' </summary>
Public Module modApplicationPropertyInit_dotNet
    ''' <summary>
    ''' Configures log4net from the log4net section of App.config.
    ''' </summary>
    Public Sub initApplicationPrep(ByVal productName As String)
        log4net.Config.XmlConfigurator.Configure()
    End Sub
End Module
