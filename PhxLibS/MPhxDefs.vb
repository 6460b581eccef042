''' <summary>
''' Defines the wire layout of the communication protocol and its codes. It gives the sizes and byte
''' offsets of the 42-byte message header, the 10-byte method header and the 6-byte parameter
''' header, both as constants and as the enumcommProtocol enum. It also holds enums for message
''' result types, parameter types and object types. The object-type values are the ordinals that
''' CPhxDispatcher.GetHandler looks up as "K" followed by the number.
''' </summary>
Public Module MPhxDefs

    Public Const COMM_MSG_TYPE_SIZE As Integer = 4
    Public Const COMM_CLIENT_ID_SIZE As Integer = 4
    Public Const COMM_RESERVED_SIZE As Integer = 4
    Public Const COMM_FLAGS_SIZE As Integer = 4
    Public Const COMM_ORIGSIZE_SIZE As Integer = 4
    Public Const COMM_CHECKSUM_SIZE As Integer = 4
    Public Const COMM_GUID_SIZE As Integer = 16
    Public Const COMM_METHOD_COUNT_SIZE As Integer = 2
    ''' <summary>
    ''' Sum of the message fields: 4 bytes each for type, client ID, reserved, flags, original size
    ''' and checksum, 16 for the GUID and 2 for the count, so 4*6+16+2 = 42.
    ''' </summary>
    Public Const COMM_MSG_HEADER_SIZE As Integer = 42
    Public Const COMM_METHOD_LENGTH_SIZE As Integer = 4
    Public Const COMM_OBJ_TYPE_SIZE As Integer = 2
    Public Const COMM_METHOD_TYPE_SIZE As Integer = 2
    Public Const COMM_PARAM_COUNT_SIZE As Integer = 2
    ''' <summary>
    ''' 4 for the length, 2 for the object type, 2 for the method type and 2 for the parameter count
    ''' make 10.
    ''' </summary>
    Public Const COMM_METHOD_HEADER_SIZE As Integer = 10
    Public Const COMM_PLENGTH_SIZE As Integer = 4
    Public Const COMM_PTYPE_SIZE As Integer = 2
    ''' <summary>
    ''' 4 for the length plus 2 for the type make 6.
    ''' </summary>
    Public Const COMM_PARAM_HEADER_SIZE As Integer = 6
    Public Const COMM_ZERO_OFFSET As Integer = 0
    Public Const COMM_MSG_TYPE_OFFSET As Integer = 0
    Public Const COMM_CLIENT_ID_OFFSET As Integer = 4
    Public Const COMM_RESERVED_OFFSET As Integer = 8
    Public Const COMM_FLAGS_OFFSET As Integer = 12
    Public Const COMM_ORIGSIZE_OFFSET As Integer = 16
    Public Const COMM_CHECKSUM_OFFSET As Integer = 20
    Public Const COMM_GUID_OFFSET As Integer = 24
    Public Const COMM_COMMAND_COUNT_OFFSET As Integer = 40
    ''' <summary>
    ''' The first method starts right after the 42-byte message header.
    ''' </summary>
    Public Const COMM_FIRST_COMMAND_OFFSET As Integer = 42
    ''' <summary>
    ''' 42 + 10: the first parameter of the first method.
    ''' </summary>
    Public Const COMM_FIRST_PARAM_OFFSET As Integer = 52
    ''' <summary>
    ''' 52 + 6: the data of that first parameter.
    ''' </summary>
    Public Const COMM_FIRST_PDATA_OFFSET As Integer = 58
    ''' <summary>
    ''' The _M offsets count from the start of a method, the _P offsets from the start of a
    ''' parameter.
    ''' </summary>
    Public Const COMM_METHOD_LENGTH_OFFSET_M As Integer = 0
    Public Const COMM_OBJ_TYPE_OFFSET_M As Integer = 4
    Public Const COMM_METHOD_TYPE_OFFSET_M As Integer = 6
    Public Const COMM_PARAM_COUNT_OFFSET_M As Integer = 8
    Public Const COMM_FIRST_PARAM_OFFSET_M As Integer = 10
    Public Const COMM_PLENGTH_OFFSET_P As Integer = 0
    Public Const COMM_PTYPE_OFFSET_P As Integer = 4
    Public Const COMM_PDATA_OFFSET_P As Integer = 6

    Public Enum enumSerializeParams
        paramState = 1
        paramPropertyBag = 2
    End Enum

    Public Enum enumcommMsgType
        msgReq = 0
        msgRespSuccess = 100
        msgRespFailure = 200
        msgRespPartialSuccess = 300
        msgRespInvalidClientID = 500
    End Enum

    Public Enum enumcommParamType
        paramError = 0
        paramInteger = 1
        paramString = 2
        paramRecordset = 3
        paramBinary = 4
        paramBoolean = 5
        ''' <summary>
        ''' These aliases share the values above, so the two names compare equal.
        ''' </summary>
        clsParam_PType_Int = paramInteger
        clsParam_PType_AsciiString = paramString
        clsParam_PType_RecordSet = paramRecordset
        clsParam_PType_BinaryData = paramBinary
        clsParam_PType_Boolean = paramBoolean
    End Enum

    Public Enum enumcommObjType
        'all items < 1000 are reserved by veltevik
        commObjphxctDB = 1
        commObjphxctH2 = 2
    End Enum

    ''' <summary>
    ''' Repeats the constants as enum members with the same values.
    ''' </summary>
    Public Enum enumcommProtocol

        ''---------------------------------------------------------------
        ''MESSAGE WIDE FIELD SIZES--------------------------------------
        commMsgTypeSize = 4
        commClientIDSize = 4
        CommReservedSize = 4
        CommGUIDSize = 16
        commFlagsSize = 4
        commOrigSizeSize = 4
        commChecksumSize = 4
        commMethodCountSize = 2
        commMsgHeaderSize = 42
        ''---------------------------------------------------------------
        ''METHOD WIDE FIELD SIZES---------------------------------------
        commMethodLengthSize = 4
        commObjTypeSize = 2
        commMethodTypeSize = 2
        commParamCountSize = 2
        commMethodHeaderSize = 10
        ''---------------------------------------------------------------
        ''PARAMETER WIDE FIELD SIZES------------------------------------
        commParamHeaderSize = 6
        commPTypeSize = 2
        commPLengthSize = 4

        ''---------------------------------------------------------------
        ''MESSAGE WIDE OFFSETS------------------------------------------
        commMsgTypeOffset = 0
        commClientIDOffset = 4
        commReservedOffset = 8
        ''' <summary>
        ''' Listed out of order but equal to COMM_GUID_OFFSET, right after the 4-byte checksum at
        ''' 20.
        ''' </summary>
        commGUIDOffset = 24
        commFlagsOffset = 12
        commOrigSizeOffset = 16
        commChecksumOffset = 20
        commMethodCountOffset = 40
        commFirstMethodOffset = 42
        commFirstParamOffset = 52

        ''---------------------------------------------------------------
        ''METHOD WIDE OFFSETS-------------------------------------------
        commMethodLengthOffsetM = 0
        commObjTypeOffsetM = 4
        commMethodTypeOffsetM = 6
        commParamCountOffsetM = 8
        commFirstParamOffsetM = 10
        ''---------------------------------------------------------------
        ''PARAMETER WIDE OFFSETS----------------------------------------
        commPLengthOffsetP = 0
        commPTypeOffsetP = 4
        commPDataOffsetP = 6

    End Enum
End Module
