Imports System.IO

Module hspi_logging

    ''' <summary>
    ''' The plug-in's logging level: a message is written to HomeSeer's log when its type is at or
    ''' below it. InitIO reads it from the INI file; the Options tab and LoggingLevel change it.
    ''' </summary>
    Public gLogLevel As Integer = LogLevel.Informational

    Public Enum LogLevel
        Off = 0
        [Error] = 2
        Warning = 4
        Informational = 6
        Debug = 8
    End Enum

    Public Enum MessageType
        [Error] = LogLevel.Error
        Warning = LogLevel.Warning
        Informational = LogLevel.Informational
        Debug = LogLevel.Debug
    End Enum

    ''' <summary>
    ''' Writes a message to HomeSeer's log, under the source and the message type. HomeSeer's log
    ''' takes no colour, priority or error code, so those are not passed on.
    ''' </summary>
    Public Sub WriteMessage(ByVal Message As String,
                            Optional ByVal Type As MessageType = MessageType.Debug,
                            Optional ByVal Color As String = "",
                            Optional ByVal Priority As Integer = 0,
                            Optional ByVal Source As String = "UltraLighting3",
                            Optional ByVal ErrorCode As Integer = 0)
        If Type > gLogLevel Then Exit Sub
        Try
            hspi_main.hs.WriteLog(String.Format("{0} {1}", Source, Type.ToString), Message)
        Catch ex As Exception
            ' Without HomeSeer the message still reaches the console.
            Console.WriteLine("{0} {1}: {2}", Source, Type.ToString, Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes key=value to the plug-in's file under HomeSeer's Logs folder. Append False starts the
    ''' file anew.
    ''' </summary>
    Public Sub WriteToDisk(ByVal strKey As String, ByVal strValue As String, ByVal bAppend As Boolean)
        Try
            Dim strLogDir As String = hspi_utils.FixPath(String.Format("{0}\Logs\", hspi_main.hs.GetAppPath))
            If Not Directory.Exists(strLogDir) Then Directory.CreateDirectory(strLogDir)
            Using sw As New StreamWriter(strLogDir & "UltraLighting3.log", bAppend)
                sw.WriteLine("{0}={1}", strKey, strValue)
            End Using
        Catch ex As Exception
            ProcessError(ex, "WriteToDisk")
        End Try
    End Sub

    Public Sub ProcessError(ByVal ex As Exception, ByVal strFunction As String)
        WriteMessage(String.Format("{0} raised error: {1}", strFunction, ex.Message), MessageType.Error)
    End Sub

End Module
