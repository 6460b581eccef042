''' <summary>
''' Holds one row of sSCH_GetMarketingTasks plus the agency it came from. Load is the only way
''' fields are set.
''' </summary>
Public Class CMarketingTask
    ''' <summary>
    ''' Each constant is the exact column name that Load passes to GetOrdinal, so renaming a
    ''' constant or the matching column in the reader without the other makes that lookup throw and
    ''' the whole load fail.
    ''' </summary>
    Private Const MT_FIELD_MktTaskID As String = "MktTaskID"
    Private Const MT_FIELD_ProcessName As String = "ProcessName"
    Private Const MT_FIELD_ClassName As String = "ClassName"
    Private Const MT_FIELD_SendDt As String = "SendDt"
    Private Const MT_FIELD_OwnerIDList As String = "OwnerIDList"
    Private Const MT_FIELD_EmployeeID As String = "EmployeeID"
    Private Const MT_FIELD_EmployeeName As String = "EmployeeName"
    Private Const MT_FIELD_CustomText As String = "CustomText"
    Private Const MT_FIELD_CustomTitle As String = "CustomTitle"

    ''' <summary>
    ''' These columns are all NULL-checked in Load except EntityID, which is read directly with
    ''' GetInt32 and so must always hold a value.
    ''' </summary>
    Private Const MT_FIELD_NoteTitleID As String = "NoteTitleID"
    Private Const MT_FIELD_EntityID As String = "EntityID"
    Private Const MT_FIELD_Name As String = "Name"
    Private Const MT_FIELD_Subject As String = "Subject"
    Private Const MT_FIELD_ReplyToAddress As String = "ReplyToAddress"
    Private Const MT_FIELD_CC As String = "CC"
    Private Const MT_FIELD_BCC As String = "BCC"
    Private Const MT_FIELD_RolodexValueList As String = "RolodexValueList"
    Private Const MT_FIELD_TFDocumentList As String = "TFDocumentList"
    Private Const MT_FIELD_PhoneNo_EmployeeID As String = "PhoneNo_EmployeeID"

    ''' <summary>
    ''' StartDt and LastRemindedDt in this group are read as strings, while TemplateID, PatternCde,
    ''' DayFlags and ReoccurringInd keep numeric or boolean types.
    ''' </summary>
    Private Const MT_FIELD_TaskType As String = "TaskType"
    Private Const MT_FIELD_Title As String = "Title"
    Private Const MT_FIELD_TemplateID As String = "TemplateID"
    Private Const MT_FIELD_StartDt As String = "StartDt"
    Private Const MT_FIELD_LastRemindedDt As String = "LastRemindedDt"
    Private Const MT_FIELD_ReoccurringInd As String = "ReoccurringInd"
    Private Const MT_FIELD_PatternCde As String = "PatternCde"
    Private Const MT_FIELD_DayFlags As String = "DayFlags"

    ''' <summary>
    ''' Every column in this group except ReminderDesc is read with GetByte and stored in a Byte
    ''' field, so values must fit 0 to 255.
    ''' </summary>
    Private Const MT_FIELD_IterationCde As String = "IterationCde"
    Private Const MT_FIELD_IntervalCde As String = "IntervalCde"
    Private Const MT_FIELD_DayNo As String = "DayNo"
    Private Const MT_FIELD_MonthNo As String = "MonthNo"
    Private Const MT_FIELD_Every As String = "Every"
    Private Const MT_FIELD_ReminderDesc As String = "ReminderDesc"


    ''' <summary>
    ''' Comes from Load's argument, not from the reader, and is the only field set from outside the
    ''' data row.
    ''' </summary>
    Private miAgencyId As Integer
    Private miMktTaskID As Integer
    Private msProcessName As String
    Private msClassName As String
    ''' <summary>
    ''' The only Date-typed field; IsDue compares it with the current time.
    ''' </summary>
    Private mdtSendDt As Date
    Private msOwnerIDList As String
    ''' <summary>
    ''' Holds a value widened from Int16, or 0 when the column is NULL.
    ''' </summary>
    Private miEmployeeID As Integer
    Private msEmployeeName As String
    Private msCustomText As String
    Private msCustomTitle As String

    Private miNoteTitleID As Integer
    Private miEntityID As Integer
    Private msName As String
    Private msSubject As String
    Private msReplyToAddress As String
    Private msCC As String
    Private msBCC As String
    Private msRolodexValueList As String
    Private msTFDocumentList As String
    Private miPhoneNo_EmployeeID As Integer

    Private msTaskType As String
    Private msTitle As String
    Private miTemplateID As Integer
    ''' <summary>
    ''' Despite its prefix this field is a String holding the StartDt column text, or "" for NULL.
    ''' </summary>
    Private mdtStartDt As String
    ''' <summary>
    ''' No EndDt column is read; Load fills this field from LastRemindedDt, and the LastRemindedDt
    ''' property returns it.
    ''' </summary>
    Private mdtEndDt As String
    ''' <summary>
    ''' Declared Boolean despite its prefix and set through GetBoolean, with NULL mapped to False.
    ''' </summary>
    Private miReoccurringInd As Boolean
    ''' <summary>
    ''' Short matches the GetInt16 call used for PatternCde in Load.
    ''' </summary>
    Private miPatternCde As Short
    ''' <summary>
    ''' Byte matches the GetByte call in Load, so a DayFlags value above 255 cannot be held here.
    ''' </summary>
    Private miDayFlags As Byte

    Private miIterationCde As Byte
    Private miIntervalCde As Byte
    Private miDayNo As Byte
    Private miMonthNo As Byte
    Private miEvery As Byte
    Private msReminderDesc As String

    ''' <summary>
    ''' A new log is created on every Load.
    ''' </summary>
    Private mclsLog As MelviVan.CLog

    ''' <summary>
    ''' Columns are found by name, so the reader must return every MT_FIELD_* column even when its
    ''' value is NULL. A missing column makes GetOrdinal throw.
    ''' </summary>
    Friend Sub Load(ByVal drReader As IDataReader, ByVal iAgencyId As Integer)
        ' Set before the Try, so the agency is recorded even when a later column read throws.
        miAgencyId = iAgencyId
        ' Created before the Try so that the Catch block always has a log to write to, whichever
        ' column read fails.
        mclsLog = New MelviVan.CLog(Me.GetType, "AGENCY")


        ' Any exception is logged and rethrown, so a partly loaded task never reaches the caller.
        Try
            ' Each nullable column calls GetOrdinal twice, once for IsDBNull and once for the
            ' typed read, so a column name is resolved by the same constant both times.
            With drReader
                ' MktTaskID, ProcessName, ClassName, SendDt, OwnerIDList and EntityID are read
                ' without a NULL check, so a NULL in any of them ends the load.
                miMktTaskID = .GetInt32(.GetOrdinal(MT_FIELD_MktTaskID))
                ' GetString expects a string column; a column of another type makes the read fail
                ' and the load ends through the Catch.
                msProcessName = .GetString(.GetOrdinal(MT_FIELD_ProcessName))
                msClassName = .GetString(.GetOrdinal(MT_FIELD_ClassName))
                ' GetDateTime needs a date-typed SendDt column, and the value is stored as a Date,
                ' unlike StartDt and LastRemindedDt.
                mdtSendDt = .GetDateTime(.GetOrdinal(MT_FIELD_SendDt))
                msOwnerIDList = .GetString(.GetOrdinal(MT_FIELD_OwnerIDList))

                ' NULL numeric columns become 0 and NULL text columns become "", so callers cannot
                ' tell NULL from a stored 0 or empty string.
                If .IsDBNull(.GetOrdinal(MT_FIELD_EmployeeID)) Then
                    ' For example, a row whose EmployeeID is NULL gives EmployeeID 0, the same as
                    ' a stored 0.
                    miEmployeeID = 0
                Else
                    ' The value is read as Int16 and widened to Integer, so the column must hold a
                    ' 16-bit value.
                    miEmployeeID = .GetInt16(.GetOrdinal(MT_FIELD_EmployeeID))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_EmployeeName)) Then
                    msEmployeeName = ""
                Else
                    msEmployeeName = .GetString(.GetOrdinal(MT_FIELD_EmployeeName))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_CustomText)) Then
                    msCustomText = ""
                Else
                    msCustomText = .GetString(.GetOrdinal(MT_FIELD_CustomText))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_CustomTitle)) Then
                    msCustomTitle = ""
                Else
                    msCustomTitle = .GetString(.GetOrdinal(MT_FIELD_CustomTitle))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_NoteTitleID)) Then
                    miNoteTitleID = 0
                Else
                    ' NoteTitleID is read as Int32, unlike EmployeeID and PhoneNo_EmployeeID,
                    ' which are read as Int16.
                    miNoteTitleID = .GetInt32(.GetOrdinal(MT_FIELD_NoteTitleID))
                End If

                miEntityID = .GetInt32(.GetOrdinal(MT_FIELD_EntityID))

                If .IsDBNull(.GetOrdinal(MT_FIELD_Name)) Then
                    msName = ""
                Else
                    msName = .GetString(.GetOrdinal(MT_FIELD_Name))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_Subject)) Then
                    msSubject = ""
                Else
                    msSubject = .GetString(.GetOrdinal(MT_FIELD_Subject))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_ReplyToAddress)) Then
                    msReplyToAddress = ""
                Else
                    msReplyToAddress = .GetString(.GetOrdinal(MT_FIELD_ReplyToAddress))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_CC)) Then
                    msCC = ""
                Else
                    msCC = .GetString(.GetOrdinal(MT_FIELD_CC))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_BCC)) Then
                    msBCC = ""
                Else
                    msBCC = .GetString(.GetOrdinal(MT_FIELD_BCC))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_RolodexValueList)) Then
                    msRolodexValueList = ""
                Else
                    msRolodexValueList = .GetString(.GetOrdinal(MT_FIELD_RolodexValueList))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_TFDocumentList)) Then
                    msTFDocumentList = ""
                Else
                    msTFDocumentList = .GetString(.GetOrdinal(MT_FIELD_TFDocumentList))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_PhoneNo_EmployeeID)) Then
                    miPhoneNo_EmployeeID = 0
                Else
                    ' Read as Int16, like EmployeeID.
                    miPhoneNo_EmployeeID = .GetInt16(.GetOrdinal(MT_FIELD_PhoneNo_EmployeeID))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_TaskType)) Then
                    msTaskType = ""
                Else
                    msTaskType = .GetString(.GetOrdinal(MT_FIELD_TaskType))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_Title)) Then
                    msTitle = ""
                Else
                    msTitle = .GetString(.GetOrdinal(MT_FIELD_Title))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_TemplateID)) Then
                    miTemplateID = 0
                Else
                    miTemplateID = .GetInt32(.GetOrdinal(MT_FIELD_TemplateID))
                End If

                ' StartDt is read with GetString and kept as text, not parsed as a date.
                If .IsDBNull(.GetOrdinal(MT_FIELD_StartDt)) Then
                    mdtStartDt = ""
                Else
                    ' Whatever text the column holds is kept unchanged, so any format checking is
                    ' left to code that reads the StartDt property.
                    mdtStartDt = .GetString(.GetOrdinal(MT_FIELD_StartDt))
                End If

                ' LastRemindedDt is stored in mdtEndDt.
                If .IsDBNull(.GetOrdinal(MT_FIELD_LastRemindedDt)) Then
                    mdtEndDt = ""
                Else
                    ' The value lands in mdtEndDt, so code looking for LastRemindedDt must use the
                    ' LastRemindedDt property, which returns this field.
                    mdtEndDt = .GetString(.GetOrdinal(MT_FIELD_LastRemindedDt))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_ReoccurringInd)) Then
                    ' NULL counts as not recurring.
                    miReoccurringInd = False
                Else
                    ' GetBoolean needs a boolean-typed column; a stored true becomes True and a
                    ' NULL never reaches this call.
                    miReoccurringInd = .GetBoolean(.GetOrdinal(MT_FIELD_ReoccurringInd))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_PatternCde)) Then
                    miPatternCde = 0
                Else
                    ' A PatternCde value outside the Int16 range cannot be read through GetInt16.
                    miPatternCde = .GetInt16(.GetOrdinal(MT_FIELD_PatternCde))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_DayFlags)) Then
                    miDayFlags = 0
                Else
                    ' This column and the codes below are read with GetByte, so they must hold
                    ' single bytes, 0 to 255.
                    miDayFlags = .GetByte(.GetOrdinal(MT_FIELD_DayFlags))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_IterationCde)) Then
                    miIterationCde = 0
                Else
                    miIterationCde = .GetByte(.GetOrdinal(MT_FIELD_IterationCde))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_IntervalCde)) Then
                    miIntervalCde = 0
                Else
                    miIntervalCde = .GetByte(.GetOrdinal(MT_FIELD_IntervalCde))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_DayNo)) Then
                    miDayNo = 0
                Else
                    ' DayNo and MonthNo are stored as raw bytes; no range such as 1 to 31 or 1 to
                    ' 12 is checked here.
                    miDayNo = .GetByte(.GetOrdinal(MT_FIELD_DayNo))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_MonthNo)) Then
                    miMonthNo = 0
                Else
                    miMonthNo = .GetByte(.GetOrdinal(MT_FIELD_MonthNo))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_Every)) Then
                    miEvery = 0
                Else
                    ' Every is kept as the raw byte from the column, with 0 standing for NULL as
                    ' well as a stored 0.
                    miEvery = .GetByte(.GetOrdinal(MT_FIELD_Every))
                End If

                If .IsDBNull(.GetOrdinal(MT_FIELD_ReminderDesc)) Then
                    msReminderDesc = ""
                Else
                    msReminderDesc = .GetString(.GetOrdinal(MT_FIELD_ReminderDesc))
                End If

            End With

        Catch ex As Exception
            ' The exception object is passed to the log along with the fixed message prefix, so
            ' the failing column shows only through the exception's own details.
            mclsLog.LogInfo("CMarketingTask-Load error: ", ex)
            ' A bare Throw rethrows the same exception with its original stack trace, so the
            ' caller sees the reader's error rather than a new one.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the agency passed to Load, not a value read from the reader.
    ''' </summary>
    Public ReadOnly Property AgencyID() As Integer
        Get
            Return miAgencyId
        End Get
    End Property

    ''' <summary>
    ''' Exposes the MktTaskID column under the name TaskID.
    ''' </summary>
    Public ReadOnly Property TaskID() As Integer
        Get
            Return miMktTaskID
        End Get
    End Property

    Public ReadOnly Property ProcessName() As String
        Get
            Return msProcessName
        End Get
    End Property

    Public ReadOnly Property ClassName() As String
        Get
            Return msClassName
        End Get
    End Property

    ''' <summary>
    ''' The value IsDue tests; it is never NULL-substituted, since a NULL SendDt stops Load.
    ''' </summary>
    Public ReadOnly Property SendDt() As Date
        Get
            Return mdtSendDt
        End Get
    End Property

    Public ReadOnly Property OwnerIDList() As String
        Get
            Return msOwnerIDList
        End Get
    End Property

    ''' <summary>
    ''' 0 when the EmployeeID column was NULL, so 0 cannot be told apart from a stored 0.
    ''' </summary>
    Public ReadOnly Property EmployeeID() As Integer
        Get
            Return miEmployeeID
        End Get
    End Property

    Public ReadOnly Property EmployeeName() As String
        Get
            Return msEmployeeName
        End Get
    End Property

    Public ReadOnly Property CustomText() As String
        Get
            Return msCustomText
        End Get
    End Property

    Public ReadOnly Property CustomTitle() As String
        Get
            Return msCustomTitle
        End Get
    End Property

    Public ReadOnly Property NoteTitleID() As Integer
        Get
            Return miNoteTitleID
        End Get
    End Property

    ''' <summary>
    ''' Always a value read from the row, since a NULL EntityID makes Load throw.
    ''' </summary>
    Public ReadOnly Property EntityID() As Integer
        Get
            Return miEntityID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        Get
            Return msSubject
        End Get
    End Property

    Public ReadOnly Property ReplyToAddress() As String
        Get
            Return msReplyToAddress
        End Get
    End Property

    Public ReadOnly Property CC() As String
        Get
            Return msCC
        End Get
    End Property

    Public ReadOnly Property BCC() As String
        Get
            Return msBCC
        End Get
    End Property

    Public ReadOnly Property RolodexValueList() As String
        Get
            Return msRolodexValueList
        End Get
    End Property

    Public ReadOnly Property TFDocumentList() As String
        Get
            Return msTFDocumentList
        End Get
    End Property

    ''' <summary>
    ''' Like EmployeeID, 0 stands for both NULL and a stored 0.
    ''' </summary>
    Public ReadOnly Property PhoneNo_EmployeeID() As Integer
        Get
            Return miPhoneNo_EmployeeID
        End Get
    End Property

    Public ReadOnly Property TaskType() As String
        Get
            Return msTaskType
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return msTitle
        End Get
    End Property

    Public ReadOnly Property TemplateID() As Integer
        Get
            Return miTemplateID
        End Get
    End Property

    ''' <summary>
    ''' Returns the column text as read, or "" when it was NULL, never a parsed date.
    ''' </summary>
    Public ReadOnly Property StartDt() As String
        Get
            Return mdtStartDt
        End Get
    End Property

    ''' <summary>
    ''' Returns mdtEndDt, which Load fills from the LastRemindedDt column.
    ''' </summary>
    Public ReadOnly Property LastRemindedDt() As String
        Get
            Return mdtEndDt
        End Get
    End Property

    ''' <summary>
    ''' False both for a stored false and for a NULL ReoccurringInd column.
    ''' </summary>
    Public ReadOnly Property ReoccurringInd() As Boolean
        Get
            Return miReoccurringInd
        End Get
    End Property

    Public ReadOnly Property PatternCde() As Short
        Get
            Return miPatternCde
        End Get
    End Property

    ''' <summary>
    ''' The raw DayFlags byte; its bits are not interpreted anywhere in this class.
    ''' </summary>
    Public ReadOnly Property DayFlags() As Byte
        Get
            Return miDayFlags
        End Get
    End Property


    Public ReadOnly Property IterationCde() As Byte
        Get
            Return miIterationCde
        End Get
    End Property

    Public ReadOnly Property IntervalCde() As Byte
        Get
            Return miIntervalCde
        End Get
    End Property

    Public ReadOnly Property DayNo() As Byte
        Get
            Return miDayNo
        End Get
    End Property

    Public ReadOnly Property MonthNo() As Byte
        Get
            Return miMonthNo
        End Get
    End Property

    Public ReadOnly Property Every() As Byte
        Get
            Return miEvery
        End Get
    End Property

    Public ReadOnly Property ReminderDesc() As String
        Get
            Return msReminderDesc
        End Get
    End Property

    ''' <summary>
    ''' Before Load runs, mdtSendDt holds the default Date value, which is earlier than any current
    ''' time, so IsDue returns True for an unloaded task.
    ''' </summary>
    Public Function IsDue() As Boolean
        ' Compared against the local clock. A task whose SendDt equals the current time counts as
        ' due.
        If mdtSendDt <= Date.Now Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
