''' <summary>
''' Names of the program parameters that ApConfig.initConfig reads from the configuration file.
''' </summary>
Public Module ApConstants
    ''' <summary>Program parameter: NOLOG turns the log file off, any other value turns it on.</summary>
    Public Const K_LOGFILE As String = "LOGFILE"
    ''' <summary>Program parameter: a numeric value sets the debug level.</summary>
    Public Const K_WEBDEBUG As String = "WEBDEBUG"
End Module
