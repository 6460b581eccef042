''' <summary>
''' Wraps a log4net logger chosen by type or by category name, with a Log* method per level. Each
''' one forwards the message, and an optional exception, and returns the message text. The shared
''' constructor configures log4net from log4net.config in CServerSettings.ServerFolder before any
''' instance is used. Setting LogConfigPath points it at another folder and reconfigures. No
''' exception from obtaining or using the logger reaches the caller; the message is appended instead
''' to a fallback file in the same folder.
''' </summary>
Public Class CLog
    ''' <summary>
    ''' Holds both the folder that log4net.config is read from and the folder the fallback file is
    ''' written to.
    ''' </summary>
    Private Shared msServerDirectory As String
    ''' <summary>
    ''' Runs once, before the first use of CLog, so configuration happens before any instance asks
    ''' log4net for a logger.
    ''' </summary>
    Shared Sub New()
        msServerDirectory = CServerSettings.ServerFolder
        Reconfigure()
    End Sub
    Public Shared Property LogConfigPath() As String
        Get
            Return msServerDirectory
        End Get
        Set(ByVal Value As String)
            msServerDirectory = Value
            Reconfigure()
        End Set
    End Property
    Private Shared Sub Reconfigure()
        ' With LogWatchConfig set, log4net reloads the configuration whenever the file changes;
        ' otherwise the file is read once per Reconfigure.
        If CServerSettings.LogWatchConfig Then
            log4net.Config.XmlConfigurator.ConfigureAndWatch(New IO.FileInfo(IO.Path.Combine(msServerDirectory, "log4net.config")))
        Else
            log4net.Config.XmlConfigurator.Configure(New IO.FileInfo(IO.Path.Combine(msServerDirectory, "log4net.config")))
        End If
    End Sub
    ''' <summary>
    ''' Left Nothing after a failed lookup. When mclsType is set, the Log property retries by type;
    ''' otherwise it retries by msCategory.
    ''' </summary>
    Private mclsLog As log4net.ILog
    Private msCategory As String
    Private mclsType As Type
    ''' <summary>
    ''' Typed as Object, so calls through it are late-bound. If the logger is Nothing after a failed
    ''' initialization, each access retries the lookup by type or category.
    ''' </summary>
    Private ReadOnly Property Log() As Object
        Get
            If mclsLog Is Nothing Then
                If mclsType IsNot Nothing Then
                    InitLogByType()
                Else
                    InitLog()
                End If
            End If
            Return mclsLog
        End Get
    End Property

    Public Sub New(ByVal clsType As Type)
        mclsType = clsType
        InitLogByType()
    End Sub
    Public Sub New(ByVal clsType As Type, ByVal sPrefix As String)
        mclsType = clsType
        InitLogByType()
    End Sub
    Public Sub New(ByVal sCategory As String, ByVal sPrefix As String)
        msCategory = sCategory
        InitLog()
    End Sub
    <Obsolete("This constructor is depricated. Use the shared property LogConfigPath to set the path for logging configuration for your application")> _
    Public Sub New(ByVal sServerDirectory As String, ByVal sCategory As String, ByVal sPrefix As String)
        msCategory = sCategory
        InitLog()
    End Sub
    ''' <summary>
    ''' Uses the given logger as is. mclsType and msCategory stay Nothing, so if clsLog is Nothing
    ''' the Log property retries through InitLog with no category.
    ''' </summary>
    Public Sub New(ByVal clsLog As log4net.ILog, ByVal sPrefix As String)
        mclsLog = clsLog
    End Sub

    ''' <summary>
    ''' A failure is recorded in the fallback file and mclsLog is left Nothing, so the next Log
    ''' access tries again.
    ''' </summary>
    Private Sub InitLog()
        Try
            mclsLog = log4net.LogManager.GetLogger(msCategory)
        Catch ex As Exception
            WriteLastChanceLog("Log could not be initialized due to an exception", ex)
            mclsLog = Nothing
            Exit Sub
        End Try

    End Sub
    Private Sub InitLogByType()
        Try
            mclsLog = log4net.LogManager.GetLogger(mclsType)
        Catch ex As Exception
            WriteLastChanceLog("Log could not be initialized due to an exception", ex)
            mclsLog = Nothing
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' If the logger is still Nothing, the late-bound call throws and the catch sends the message
    ''' to the fallback file. The message is still returned, which lets a caller write Throw New
    ''' Exception(clsLog.LogError(...)).
    ''' </summary>
    Public Function LogError(ByVal sMsg As String) As String
        Try
            Log.Error(sMsg)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, ex)
        End Try
        Return sMsg
    End Function
    ''' <summary>
    ''' The exception overloads pass both the application exception and the logging failure to the
    ''' fallback file.
    ''' </summary>
    Public Function LogError(ByVal sMsg As String, ByVal clsException As Exception) As String
        Try
            Log.Error(sMsg, clsException)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, clsException, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogInfo(ByVal sMsg As String) As String
        Try
            Log.Info(sMsg)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogInfo(ByVal sMsg As String, ByVal clsException As Exception) As String
        Try
            Log.Info(sMsg, clsException)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, clsException, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogDebug(ByVal sMsg As String) As String
        Try
            Log.Debug(sMsg)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogDebug(ByVal sMsg As String, ByVal clsException As Exception) As String
        Try
            Log.Debug(sMsg, clsException)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, clsException, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogFatal(ByVal sMsg As String) As String
        Try
            Log.Fatal(sMsg)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogFatal(ByVal sMsg As String, ByVal clsException As Exception) As String
        Try
            Log.Fatal(sMsg, clsException)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, clsException, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogWarn(ByVal sMsg As String) As String
        Try
            Log.Warn(sMsg)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, ex)
        End Try
        Return sMsg
    End Function
    Public Function LogWarn(ByVal sMsg As String, ByVal clsException As Exception) As String
        Try
            Log.Warn(sMsg, clsException)
        Catch ex As Exception
            WriteLastChanceLog(sMsg, clsException, ex)
        End Try
        Return sMsg
    End Function

    ''' <summary>
    ''' Appends the message and the exception text, each followed by CRLF. Its own failures are
    ''' swallowed, so a log call never throws to the caller.
    ''' </summary>
    Private Sub WriteLastChanceLog(ByVal sMsg As String, ByVal clsLogException As Exception)
        Try
            Dim sFilename As String = IO.Path.Combine(msServerDirectory, "VERY_BAD_LOGGING_NOT_WORKING_LOG!!!.log")
            Dim sContent As String = sMsg & vbCrLf & clsLogException.ToString & vbCrLf
            IO.File.AppendAllText(sFilename, sContent)
        Catch ex As Exception
            ' This failed?  Nothing more to do I guess
        End Try
    End Sub
    Private Sub WriteLastChanceLog(ByVal sMsg As String, ByVal clsAppException As Exception, ByVal clsLogException As Exception)
        Try
            Dim sFilename As String = IO.Path.Combine(msServerDirectory, "VERY_BAD_LOGGING_NOT_WORKING_LOG!!!.log")
            ' Convert.ToString turns a Nothing application exception into an empty line instead of
            ' throwing.
            Dim sContent As String = sMsg & vbCrLf & Convert.ToString(clsAppException) & vbCrLf & clsLogException.ToString & vbCrLf
            IO.File.AppendAllText(sFilename, sContent)
        Catch ex As Exception
            ' This failed?  Nothing more to do I guess
        End Try
    End Sub

End Class
