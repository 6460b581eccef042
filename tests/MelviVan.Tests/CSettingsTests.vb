Imports System.Xml

Public Class CSettingsTests
    ''' <summary>
    ''' Init has to run before any setting is read, because it points MONO_REGISTRY_PATH at the
    ''' values file it writes. Later calls return at once, so every test sees the same root.
    ''' </summary>
    Public Sub New()
        CTestEnvironment.Init()
    End Sub

    <Fact>
    Public Sub ServerSettingsReadTheRegistryValuesFile()
        ' Init writes ProcessManagerWorkerCount = 7 into the values file, so 7 shows the settings
        ' come from that file.
        Assert.Equal(7, CServerSettings.ProcessManagerWorkerCount)
        ' Init writes no value under this name, only OverrideVersionCheck = 1. The test expects
        ' false from that file.
        Assert.False(CServerSettings.ServerCheckClientVersion)
        Assert.Equal(Path.Combine(CTestEnvironment.Root, "server"), CServerSettings.ServerFolder)
        ' The values file holds no retry count, so 3 is what the settings give when the value is
        ' absent.
        Assert.Equal(3, CServerSettings.ProcessManagerStartRetryCount)
    End Sub

    <Fact>
    Public Sub LogWritesThroughTheLog4netConfig()
        Dim sFolder As String = CTestEnvironment.NewFolder()
        Dim sLogFile As String = Path.Combine(sFolder, "test.log")
        ' MinimalLock opens and closes the file on each write, so the ReadAllText below can open
        ' it. The pattern gives level, logger name and message, and level ALL lets ERROR through.
        File.WriteAllText(Path.Combine(sFolder, "log4net.config"),
            "<log4net><appender name=""F"" type=""log4net.Appender.FileAppender"">" &
            "<file value=""" & sLogFile & """ /><lockingModel type=""log4net.Appender.FileAppender+MinimalLock"" />" &
            "<layout type=""log4net.Layout.PatternLayout""><conversionPattern value=""%level %logger %message%newline"" /></layout>" &
            "</appender><root><level value=""ALL"" /><appender-ref ref=""F"" /></root></log4net>")
        ' Points CLog at the folder that holds the log4net.config written above.
        CLog.LogConfigPath = sFolder

        Dim clsLog As New CLog(GetType(CSettingsTests))
        Assert.Equal("written", clsLog.LogError("written"))

        ' The logger name is the full type name passed to CLog, with its namespace.
        Assert.Contains("ERROR MelviVan.Tests.CSettingsTests written", File.ReadAllText(sLogFile))
    End Sub

    <Fact>
    Public Sub SimpleCacheDropsTheLeastRecentlyUsedItem()
        Dim clsCache As New CSimpleCache(2)
        clsCache.Add("a", 1)
        ' The sleeps put each add and read at a distinct time, so the order of use is unambiguous.
        Threading.Thread.Sleep(20)
        clsCache.Add("b", 2)
        Threading.Thread.Sleep(20)
        ' Reading "a" makes it more recent than "b". Adding "c" to the full two-item cache then
        ' drops "b", which reads back as Nothing.
        Assert.Equal(1, clsCache("a"))
        Threading.Thread.Sleep(20)
        clsCache.Add("c", 3)

        Assert.Null(clsCache("b"))
        Assert.Equal(1, clsCache("a"))
        Assert.Equal(3, clsCache("c"))
    End Sub

    <Fact>
    Public Sub XmlConfigProcessorSetsMembersAndCallsMethods()
        Dim clsTarget As New CConfigTarget
        ' The comment node, the unknown Missing element and the Other element must not stop the
        ' rest. The second SetPair takes one argument from an attribute and the other from a child
        ' element.
        Dim sXml As String =
            "<!-- settings --><target>" &
            "<Other type=""" & GetType(CConfigTarget).AssemblyQualifiedName & """ />" &
            "<Count value=""12"" />" &
            "<Name value=""\\%MACHINENAME%\logs"" />" &
            "<SetPair first=""a"" second=""b"" />" &
            "<Day value=""Friday"" />" &
            "<Missing value=""1"" />" &
            "<SetPair first=""x""><second value=""y"" /></SetPair>" &
            "<Child type=""" & GetType(CConfigTarget).AssemblyQualifiedName & """><Count value=""5"" /></Child>" &
            "</target>"

        Call New CXmlConfigProcessor().Configure(clsTarget, XmlReader.Create(New StringReader(sXml)))

        Assert.Equal(12, clsTarget.Count)
        ' %MACHINENAME% in a value is replaced by Environment.MachineName.
        Assert.Equal("\\" & Environment.MachineName & "\logs", clsTarget.Name)
        Assert.Equal(DayOfWeek.Friday, clsTarget.Day)
        ' The second SetPair call runs after the first, so "x,y" replaces "a,b".
        Assert.Equal("x,y", clsTarget.Pair)
        ' Child is created from its type attribute and then configured from its own nested
        ' elements.
        Assert.Equal(5, clsTarget.Child.Count)
    End Sub

    Public Class CConfigTarget
        Public Count As Integer
        Public Property Name As String
        Public Property Day As DayOfWeek
        Public Property Child As CConfigTarget
        Public Property Other As CConfigTarget
        Public Pair As String
        Public Sub SetPair(first As String, second As String)
            Pair = first & "," & second
        End Sub
    End Class
End Class
