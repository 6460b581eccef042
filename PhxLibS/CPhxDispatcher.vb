' Maps numeric object-type codes to handler classes, creates handler instances on demand, and
' writes optional dispatch logs. Load parses an XML dispatch file into mcolObjects, keyed by "K"
' plus the object-type id, with one CPhxDispatchObject per entry. GetHandler looks an entry up by
' enumcommObjType, resolves its class through reflection once, caches the System.Type on the entry
' and instantiates it as an IPhxHandler. Load must run before GetHandler. ReLoad repeats Load on
' the remembered file, which replaces every entry and so drops the cached types. The LogDispatch
' overloads append to a dispatch.txt file named from a caller-supplied prefix, gated by
' EnableLogging.
Imports System.Xml.Serialization

''' <summary>
''' One dispatch entry: ObjectType is the id used in the lookup key, AssemblyName is the file loaded
''' when the class lives outside this assembly, ClassName is the full type name, and TypeReference
''' stays Nothing until GetHandler first resolves the type.
''' </summary>
Public Class CPhxDispatchObject

    Public ObjectType As String
    Public AssemblyName As String
    Public ClassName As String
    Public TypeReference As System.Type

End Class

Public Class CPhxDispatcher

    ''' <summary>
    ''' Remembered by Load and LoadFlat so ReLoad can read the same file again and GetHandler can
    ''' name it in its error message.
    ''' </summary>
    Private msDispatchFile As String
    ''' <summary>
    ''' Keyed "K" &amp; ObjectType, so object type 2 is stored under "K2"; replaced by a new list on
    ''' every load.
    ''' </summary>
    Private mcolObjects As New SortedList

    'logging parameters
    Private mbLoggingEnabled As Boolean = False
    Private mbNetworkStatisticsEnabled As Boolean = False
    ''' <summary>
    ''' Only a default; the LogDispatch methods do not read it and take their own filename prefix
    ''' instead.
    ''' </summary>
    Private msLogPath As String = "C:\phoenix\sisroot\server\iislogs\"

    Public ReadOnly Property Objects() As SortedList
        Get
            Return mcolObjects
        End Get
    End Property

    Public Property EnableNetworkStatistics() As Boolean
        Get
            Return mbNetworkStatisticsEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbNetworkStatisticsEnabled = Value
        End Set
    End Property

    Public Property EnableLogging() As Boolean
        Get
            Return mbLoggingEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbLoggingEnabled = Value
        End Set
    End Property

    Public Property LogPath() As String
        Get
            Return msLogPath
        End Get
        Set(ByVal Value As String)

            msLogPath = Value
            ' CreateDirectory creates any missing parent folders and does nothing if the folder
            ' exists; an unusable path throws here after msLogPath has already changed.
            Dim info As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(msLogPath)

        End Set
    End Property

    ''' <summary>
    ''' Appends raw bytes to sLogFilenameBase &amp; "dispatch.txt"; the base is a prefix, so it
    ''' needs its own trailing separator to land inside a folder. bForce writes even when logging is
    ''' disabled.
    ''' </summary>
    Friend Sub LogDispatch(ByVal sLogFilenameBase As String, _
                                ByVal abData As Byte(), _
                                Optional ByVal nLen As Long = 0, _
                                Optional ByVal nOffset As Long = 0, _
                                Optional ByVal bForce As Boolean = False)

        'log the raw network data
        If (mbLoggingEnabled Or bForce) Then
            ' A length of 0 means the whole array: a 300-byte buffer with nLen 0 writes all 300
            ' bytes.
            If (nLen = 0) Then nLen = abData.Length

            ' FileShare.None locks the file while it is open, so a concurrent write to the same
            ' file throws rather than interleaving.
            Using Dispatchfs As New IO.FileStream(sLogFilenameBase & "dispatch.txt", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
                Dispatchfs.Write(abData, CInt(nOffset), CInt(nLen))
                Dispatchfs.Flush()
            End Using
        End If

    End Sub

    Friend Sub LogDispatch(ByVal sLogFilenameBase As String, _
                                ByVal sData As String, _
                                Optional ByVal bForce As Boolean = False)

        'log the raw network data
        If (mbLoggingEnabled Or bForce) Then
            IO.File.AppendAllText(sLogFilenameBase & "dispatch.txt", sData)
        End If

    End Sub

    ''' <summary>
    ''' Unlike the byte and string overloads, this one has no force flag and writes only when
    ''' logging is enabled.
    ''' </summary>
    Friend Sub LogDispatch(ByVal sLogFilenameBase As String, ByVal clsSession As CSession)

        'log the raw network data
        If (mbLoggingEnabled = True) Then
            IO.File.AppendAllText(sLogFilenameBase & "dispatch.txt", GetLogSessionString(clsSession))
        End If

    End Sub

    Friend Sub LogDispatch(ByVal sLogFilenameBase As String, ByVal sRequestType As String, ByVal bytaPayload As Byte())

        'this method is used to log the raw payload as it is read from the network along with the start of the operation.
        If (mbLoggingEnabled = True) Then
            Using fs As New System.IO.StreamWriter(sLogFilenameBase & "dispatch.txt", True)
                fs.WriteLine(sRequestType & vbNewLine)
                ' The writer is flushed before bytes go straight to BaseStream; otherwise the
                ' buffered request-type text would land after the payload. The base stream is
                ' flushed in turn before the trailing newline is written.
                fs.Flush()
                fs.BaseStream.Write(bytaPayload, 0, bytaPayload.Length)
                fs.BaseStream.Flush()
                fs.WriteLine(vbNewLine)
                fs.Flush()
            End Using
        End If
    End Sub

    Friend Sub LogDispatch(ByVal sLogFilenameBase As String, ByVal clsPacket As CCommPacket)

        'this method is used to log the fully decoded packet properties
        If (mbLoggingEnabled = True) Then
            Using fs As New System.IO.StreamWriter(sLogFilenameBase & "dispatch.txt", True)
                fs.WriteLine("__Decoded Packet Properties:" & vbNewLine & clsPacket.AsString() & vbNewLine)
                fs.Flush()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Builds one line per session property; the agency line is left out when the session has no
    ''' agency, since its ID cannot be read then.
    ''' </summary>
    Private Function GetLogSessionString(ByVal clsSession As CSession) As String

        Dim sConfirm As New System.Text.StringBuilder()

        sConfirm.Append("Session Properties:" & vbNewLine)
        sConfirm.AppendFormat("    Session ID: {0}" & vbNewLine, clsSession.SessionID)
        sConfirm.AppendFormat("    Is Admin Session: {0}" & vbNewLine, clsSession.AdminSession)
        If (clsSession.Agency IsNot Nothing) Then sConfirm.AppendFormat("    Agency ID: {0}" & vbNewLine, clsSession.Agency.ID)
        sConfirm.AppendFormat("    Assigned Time: {0}" & vbNewLine, clsSession.Assigned)
        sConfirm.AppendFormat("    Call Count: {0}" & vbNewLine, clsSession.CallCount)
        sConfirm.AppendFormat("    Client ID: {0}" & vbNewLine, clsSession.ClientID)
        sConfirm.AppendFormat("    Comm Code: {0}" & vbNewLine, clsSession.CommCode)
        sConfirm.AppendFormat("    Employee ID: {0}" & vbNewLine, clsSession.EmployeeID)
        sConfirm.AppendFormat("    Last Used Time: {0}" & vbNewLine, clsSession.LastUsed)
        sConfirm.AppendFormat("    Station Code: {0}" & vbNewLine, clsSession.StationCode)
        sConfirm.AppendFormat("    Station Name: {0}" & vbNewLine, clsSession.StationName)
        sConfirm.AppendFormat("    User Name: {0}" & vbNewLine, clsSession.UserName)

        Return sConfirm.ToString()

    End Function

    ''' <summary>
    ''' Reads object elements (name matched case-insensitively) carrying id, path, dll and name
    ''' attributes; path "lib\" with dll "Handler.dll" gives AssemblyName "lib\Handler.dll". Returns
    ''' True or throws, never False.
    ''' </summary>
    Public Function Load(ByVal sFile As String) As Boolean

        'this methiod will load the object types in the objects.dat
        'assuming that the object's dispatch file format is xml

        Dim [cobj] As CPhxDispatchObject
        Dim xmlReader As System.Xml.XmlTextReader = Nothing

        Try
            xmlReader = New System.Xml.XmlTextReader(sFile)
            ' Clearing the resolver stops the reader from fetching external DTDs or entities that
            ' the file references.
            xmlReader.XmlResolver = Nothing
        Catch ex As Exception
            Throw New Exception("CPhxDispatch.Load: Error opening object types file: " & ex.Message)
        End Try

        ' State changes only after the file has opened, so an open failure keeps the previous
        ' entries, while a parse failure leaves the new list partly filled.
        msDispatchFile = sFile
        mcolObjects = New SortedList

        Try
            ' This Read consumes the document's first node before the loop, so that node is never
            ' examined as an object element.
            xmlReader.Read()
            Do While xmlReader.Read()
                If xmlReader.NodeType = System.Xml.XmlNodeType.Element Then
                    If String.Compare(xmlReader.Name, "object", True) = 0 Then

                        ' A repeated id makes the later SortedList.Add throw, which ends the load
                        ' through the wrapped exception below.
                        [cobj] = New CPhxDispatchObject()
                        With [cobj]
                            ' An absent attribute yields Nothing, so a missing id gives the bare
                            ' key "K".
                            .ObjectType = xmlReader("id")
                            .AssemblyName = xmlReader("path") & xmlReader("dll")
                            .ClassName = xmlReader("name")
                        End With

                        'load the object properties
                        mcolObjects.Add("K" & [cobj].ObjectType, [cobj])

                    End If
                End If
            Loop
        Catch ex As Exception
            Throw New Exception("CPhxDispatch.Load: Error loading object types: " & ex.Message)
        Finally
            ' Runs on success and failure alike, so the file is released before any wrapped
            ' exception reaches the caller.
            xmlReader.Close()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Lines starting with a digit hold id|assembly|class; "12 | lib.dll | PhxLibS.CFoo" gives
    ''' ObjectType "12". All other lines are skipped.
    ''' </summary>
    Private Function LoadFlat(ByVal sFile As String) As Boolean

        'this method will load the object types in the original flat file format

        Dim [cobj] As CPhxDispatchObject
        Dim fs As System.IO.FileStream
        Dim ts As System.IO.StreamReader
        Dim aInfo() As String
        Dim sFileLine As String

        msDispatchFile = sFile

        Try

            fs = New System.IO.FileStream(sFile, System.IO.FileMode.Open)
            ts = New System.IO.StreamReader(fs)

            mcolObjects = New SortedList

            Do
                sFileLine = ts.ReadLine()
                If sFileLine Is Nothing Then
                    Exit Do
                End If

                ' Tabs become spaces so that Trim below strips them from each field.
                sFileLine = Replace(sFileLine, vbTab, " ")

                If IsNumeric(Left(sFileLine, 1)) Then
                    ' A qualifying line with fewer than three fields throws IndexOutOfRange below,
                    ' which is reported as a load error.
                    aInfo = Split(sFileLine, "|")
                    [cobj] = New CPhxDispatchObject
                    With [cobj]
                        .ObjectType = Trim(aInfo(0))
                        .AssemblyName = Trim(aInfo(1))
                        .ClassName = Trim(aInfo(2))
                    End With

                    'load the object properties
                    mcolObjects.Add("K" & [cobj].ObjectType, [cobj])

                End If

            Loop

            fs.Close()

        Catch ex As Exception
            Throw New Exception("CPhxDispatch.Load: Error loading object types: " & ex.Message)
        End Try

        Return True

    End Function

    Public Function ReLoad() As Boolean
        ' Re-reads the remembered file through Load, the XML parser.
        Return Load(msDispatchFile)
    End Function

    ''' <summary>
    ''' Returns a new handler instance on every call; only the type lookup is cached.
    ''' </summary>
    Public Function GetHandler(ByVal eCompType As MPhxDefs.enumcommObjType) As IPhxHandler

        Dim clsDispatchObject As CPhxDispatchObject
        Dim oAssembly As Reflection.Assembly
        Dim oHandler As Object
        Dim sType As String = ""
        Dim typ As System.Type

        Try
            ' Set before the lookup so the error message still names the ordinal, e.g. "File
            ' Ordinal: 2", when no entry exists and the Nothing entry throws on TypeReference.
            sType = "File Ordinal: " & CType(eCompType, Integer)
            clsDispatchObject = DirectCast(mcolObjects("K" & CType(eCompType, Integer)), CPhxDispatchObject)
            If clsDispatchObject.TypeReference Is Nothing Then

                'assume first name portion is assembly name
                sType = clsDispatchObject.AssemblyName

                ' The first dot-separated part of ClassName chooses the assembly: "PhxLibS.CFoo"
                ' gives "PhxLibS", which matches once upper-cased, so AssemblyName is never loaded
                ' for it.
                If UCase(ExtractField(clsDispatchObject.ClassName, 1, ".")) = "PHXLIBS" Then
                    'special case -- class in this assembly
                    oAssembly = Reflection.Assembly.GetExecutingAssembly()
                Else
                    'class is in a different assembly
                    oAssembly = Reflection.Assembly.LoadFrom(clsDispatchObject.AssemblyName)
                End If

                sType = sType & " :: " & clsDispatchObject.ClassName
                ' GetType returns Nothing for an unknown class name; that Nothing is cached, and
                ' CreateInstance then throws, which surfaces as the configuration error below.
                typ = oAssembly.GetType(clsDispatchObject.ClassName)

                clsDispatchObject.TypeReference = typ

            Else

                sType = clsDispatchObject.AssemblyName
                sType = sType & " :: " & clsDispatchObject.ClassName
                typ = clsDispatchObject.TypeReference

            End If

            ' Needs a public parameterless constructor; a type that is not an IPhxHandler fails at
            ' the cast below and is wrapped the same way.
            oHandler = System.Activator.CreateInstance(typ)

            Return CType(oHandler, IPhxHandler)

        Catch ex As Exception
            Throw New Exception("Requested Object Type not defined in the Server Configuration file '" & msDispatchFile & "'" & vbNewLine & "File Definition: " & sType & vbNewLine & ex.Message)
        End Try

    End Function

End Class
