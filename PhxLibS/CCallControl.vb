Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports MelviVan

Public Class CPhxMethod


#Region " internal variables"

	''' <summary>
	''' Total byte length of the method, including its 10-byte header. It stays 0 for a method built
	''' with the type constructor until CalMethodLength or SerializeMethod sets it.
	''' </summary>
	Private miMethodLength As Integer
	Private miObjType As Integer
	Private miMethodType As Integer
	''' <summary>
	''' Parameters in wire order. Serialization writes them in the order they were added, and the
	''' count field in the header comes from this collection's size.
	''' </summary>
	Private mColPhxParams As CPhxParams
#End Region

#Region " internal properties"
    ''' <summary>
    ''' Looks up the "DISPATCHER" logger through log4net on every access rather than caching it.
    ''' </summary>
    Private ReadOnly Property Log() As log4net.ILog
        Get
            Return log4net.LogManager.GetLogger("DISPATCHER")
        End Get
    End Property
#End Region

#Region " new methods"


	''' <summary>
	''' Parses a method that starts at iMethodBase inside a larger received buffer. The parsed
	''' parameters keep a reference to baData rather than a copy, so later changes to that buffer
	''' show through in their data.
	''' </summary>
	Public Sub New(ByVal baData As Byte(), ByVal iMethodBase As Integer)
		MyBase.New()
		' The collection must exist before parsing because DeserializeMethod adds each parameter
		' to it.
		mColPhxParams = New CPhxParams
		DeserializeMethod(baData, iMethodBase)
	End Sub

	''' <summary>
	''' Starts an empty outgoing method. Add parameters with AddParam, then call SerializeMethod,
	''' which computes the length itself because miMethodLength is still 0.
	''' </summary>
	Public Sub New(ByVal iObjectType As Integer, ByVal iMethodType As Integer)
		MyBase.New()
		mColPhxParams = New CPhxParams
		miObjType = iObjectType
		miMethodType = iMethodType
	End Sub

	''' <summary>
	''' Reads the header fields at fixed offsets 0, 4, 6 and 8 from iMethodBase, then walks the
	''' parameters starting right after the 10-byte header. Each PLength already includes that
	''' parameter's own 6-byte header, so adding it gives the next start. With a method at 0 and
	''' parameters of 10 and 7 bytes, they sit at 10 and 20 and end at 27.
	''' </summary>
	Private Sub DeserializeMethod(ByVal baData As Byte(), ByVal iMethodBase As Integer)
		Dim iFor As Integer
		Dim iParamCount As Integer
		Dim iParamBase As Integer
		Dim clsParam As CPhxParam

		' The 4-byte length is read with sign handling; the three 2-byte fields are read unsigned
		' (0..65535).
		miMethodLength = CPhxCommUtil.BytesToNumber(baData, iMethodBase + 0, 4)
		miObjType = CPhxCommUtil.BytesToNumber(baData, iMethodBase + 4, 2)
		miMethodType = CPhxCommUtil.BytesToNumber(baData, iMethodBase + 6, 2)
		iParamCount = CPhxCommUtil.BytesToNumber(baData, iMethodBase + 8, 2)

		' A count of 0 leaves the collection empty, while the stored length is still the one read
		' from the header.
		If iParamCount < 1 Then
			'Method does not have any parameters attached to it.
			Exit Sub
		End If

		iParamBase = iMethodBase + 10

		For iFor = 1 To iParamCount
			' A parameter whose length field is negative or runs past the end of the buffer makes
			' the CPhxParam constructor throw. The error is logged and rethrown, and parameters
			' already added stay in the collection.
			Try
				clsParam = New CPhxParam(baData, iParamBase)
                mColPhxParams.Add(clsParam)
                iParamBase = iParamBase + clsParam.PLength
            Catch ex As System.Exception
                Log.Error("DeserializeMethod failed", ex)
                Throw ex
			End Try
		Next iFor

	End Sub


#End Region

#Region " SerializeMethod methods"

	''' <summary>
	''' Returns the live collection, not a copy, so callers can add or remove parameters directly.
	''' </summary>
	Public ReadOnly Property Params() As CPhxParams
		Get
			Params = mColPhxParams
		End Get
	End Property

	Public Property ObjType() As Integer
		Get
			ObjType = miObjType
		End Get
		Set(ByVal Value As Integer)
			miObjType = Value
		End Set
	End Property

	Public Property MethodType() As Integer
		Get
			MethodType = miMethodType
		End Get
		Set(ByVal Value As Integer)
			miMethodType = Value
		End Set
	End Property

	Public ReadOnly Property MethodLength() As Integer
		Get
			MethodLength = miMethodLength
		End Get
	End Property

	''' <summary>
	''' Adding a parameter does not update miMethodLength; see SerializeMethod for when the length
	''' has to be recomputed.
	''' </summary>
	Public Sub AddParam(ByRef clsParam As CPhxParam)
		mColPhxParams.Add(clsParam)
	End Sub

	''' <summary>
	''' The length is 10 header bytes plus every parameter's PLength, so parameters of 7 and 10
	''' bytes give 27. The result is also stored, so later SerializeMethod calls reuse it.
	''' </summary>
	Public Function CalMethodLength() As Integer
		Dim miLength As Integer
		Dim clsParam As CPhxParam

        miLength = 0
        For Each clsParam In mColPhxParams
            miLength = miLength + clsParam.PLength
        Next clsParam

		miMethodLength = 10 + miLength
		CalMethodLength = miMethodLength
	End Function

	''' <summary>
	''' Builds the outgoing bytes. Parameters are copied in from offset 10 first, then the header is
	''' written over the first 10 bytes. A nonzero miMethodLength is used as is, so if parameters
	''' change after the length was read or computed, CalMethodLength must run first for the array
	''' size to match the parameters.
	''' </summary>
	Public Function SerializeMethod() As Byte()
		Dim baData As Byte()
		Dim clsParam As CPhxParam
		Dim iParamOffset As Integer

		If miMethodLength = 0 Then
			miMethodLength = CalMethodLength
		End If

		ReDim baData(miMethodLength - 1)

		iParamOffset = 10
        For Each clsParam In mColPhxParams
            ' Param yields the parameter's bytes starting at its own header, so each copy carries
            ' its 6-byte parameter header.
            Array.Copy(clsParam.Param, 0, baData, iParamOffset, clsParam.PLength)
            iParamOffset = iParamOffset + clsParam.PLength
        Next clsParam
        CPhxCommUtil.NumberToBytes(miMethodLength, 4, baData, 0)
        CPhxCommUtil.NumberToBytes(miObjType, 2, baData, 4)
        CPhxCommUtil.NumberToBytes(miMethodType, 2, baData, 6)
        ' The count written is the current collection size, not any value read earlier.
        CPhxCommUtil.NumberToBytes(mColPhxParams.Count, 2, baData, 8)

		SerializeMethod = baData
	End Function
#End Region

End Class

''' <summary>
''' Parameter list with 1-based indexes, like the classic VB Collection. For Each still walks the
''' items in insertion order through the CollectionBase enumerator.
''' </summary>
Public Class CPhxParams
	Inherits CollectionBase
	Public Sub New()
		MyBase.New()
	End Sub
    Public Sub Remove(ByVal index As Integer)
        ' Valid indexes are 1 to Count; 0 or Count+1 throws here before the list is touched.
        If index > Count Or index < 1 Then Throw New Exception("Index not valid!")
        List.RemoveAt(index - 1)
        'Keep in mind that Index of Collection starts in 1
    End Sub

    Public Sub Add(ByVal clsParam As CPhxParam)
        List.Add(clsParam)
    End Sub

    ''' <summary>
    ''' There is no range check here: index 0 asks the underlying list for item -1, which throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As CPhxParam
        Get
			'  Keep in mind that Index of Collection starts in 1
			Return CType(List.Item(index - 1), CPhxParam)
		End Get
	End Property

End Class

''' <summary>
''' One parameter: a 4-byte total length (header included), a 2-byte type, then the data. It either
''' points into a shared buffer at miParamBase, when parsed, or owns an array holding the whole
''' parameter from index 0, when built by a Serialize method or read from a file.
''' </summary>
Public Class CPhxParam

#Region " internal variables"

	''' <summary>
	''' Either the whole received buffer or this parameter's own bytes; miParamBase tells which.
	''' </summary>
	Private mbytParam As Byte()
	''' <summary>
	''' Offset of this parameter's header inside mbytParam. 0 means mbytParam starts with this
	''' parameter.
	''' </summary>
	Private miParamBase As Integer
	Private miPType As Integer
	''' <summary>
	''' Total length in bytes, the 6-byte header included.
	''' </summary>
	Private miPLength As Integer

#End Region

#Region " new methods, repository"

	''' <summary>
	''' Keeps the caller's buffer and offset without copying. The length field must lie between 0
	''' and the bytes remaining from iParamBase, so a truncated buffer is rejected before the type
	''' is read.
	''' </summary>
	Public Sub New(ByVal bytes As Byte(), ByVal iParamBase As Integer)
		MyBase.New()

		mbytParam = bytes
		miParamBase = iParamBase
		miPLength = CPhxCommUtil.BytesToNumber(bytes, iParamBase + 0, 4)
		If miPLength < 0 OrElse miPLength > bytes.Length - iParamBase Then
			Throw New Exception("Param PLength size error!")
		End If
		miPType = CPhxCommUtil.BytesToNumber(bytes, iParamBase + 4, 2)
	End Sub

	''' <summary>
	''' Empty parameter, to be filled by one of the Serialize methods or by DeSerializeFromFile.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

    ''' <summary>
    ''' Writes type and length as 4-byte Int32 values through BinaryWriter, then PLength parameter
    ''' bytes starting at the header. The directory is created first when missing.
    ''' FileMode.CreateNew makes File.Open throw IOException if the file already exists.
    ''' </summary>
    Public Sub SerializeToFile(ByVal sFileName As String)
        If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sFileName)) Then System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFileName))
        Dim writer As New IO.BinaryWriter(IO.File.Open(sFileName, IO.FileMode.CreateNew))
        writer.Write(miPType)
        writer.Write(miPLength)
        writer.Write(mbytParam, miParamBase, miPLength)
        writer.Close()

    End Sub

    ''' <summary>
    ''' Reads the layout SerializeToFile writes into a new private array. miParamBase is left as it
    ''' was, which is 0 on an instance made with New(), matching bytes that start at the parameter
    ''' header.
    ''' </summary>
    Public Sub DeSerializeFromFile(ByVal sFileName As String)
        Dim reader As New IO.BinaryReader(IO.File.Open(sFileName, IO.FileMode.Open))
        miPType = reader.ReadInt32
        miPLength = reader.ReadInt32
        ReDim mbytParam(miPLength - 1)
        reader.Read(mbytParam, 0, miPLength)
        reader.Close()
    End Sub

#End Region

#Region " SerializeMethod methods"

    Public ReadOnly Property PType() As MPhxDefs.enumcommParamType
        Get
            PType = CType(miPType, MPhxDefs.enumcommParamType)
        End Get
    End Property

    Public ReadOnly Property PLength() As Integer
        Get
            PLength = miPLength
        End Get
    End Property


    ''' <summary>
    ''' For a parameter inside a shared buffer, a new array is filled from the slice. Otherwise the
    ''' stored array itself is returned, so changing it changes this parameter.
    ''' </summary>
    Public ReadOnly Property Param() As Byte()
        Get
            Dim bytParam() As Byte

			If miParamBase > 0 Then
                ReDim bytParam(miPLength)
                Array.Copy(mbytParam, miParamBase, bytParam, 0, miPLength)
            Else
                bytParam = mbytParam
            End If

            Param = bytParam
        End Get
    End Property

    ''' <summary>
    ''' Each Serialize method replaces type, bytes and length together and resets the base to 0,
    ''' since the new array holds only this parameter.
    ''' </summary>
    Public Sub SerializeBooleanParam(ByVal [bool] As Boolean)
        miPType = MPhxDefs.enumcommParamType.clsParam_PType_Boolean
        mbytParam = CPhxCommUtil.SerializeBooleanParam([bool])
        miPLength = mbytParam.Length
        miParamBase = 0
    End Sub

    ''' <summary>
    ''' Builds a string parameter, then zeroes the 2-byte type field in its header, so miPType and
    ''' the embedded type are both 0; the bytes match CPhxCommUtil.MakeErrParam.
    ''' </summary>
    Public Sub SerializeErrorParam(ByVal str As String)
        miPType = 0
        mbytParam = CPhxCommUtil.SerializeStringParam(str)
        CPhxCommUtil.NumberToBytes(0, 2, mbytParam, 4)
        miPLength = mbytParam.Length
        miParamBase = 0
    End Sub

    Public Sub SerializeIntegerParam(ByVal [int] As Integer)
		miPType = MPhxDefs.enumcommParamType.clsParam_PType_Int
		mbytParam = CPhxCommUtil.SerializeIntegerParam([int])
		miPLength = mbytParam.Length
		miParamBase = 0
	End Sub

	Public Sub SerializeStringParam(ByVal str As String)
		miPType = MPhxDefs.enumcommParamType.clsParam_PType_AsciiString
		mbytParam = CPhxCommUtil.SerializeStringParam(str)
		miPLength = mbytParam.Length
		miParamBase = 0
	End Sub
    ''' <summary>
    ''' Stores the XML text under the RecordSet type with no inner length prefix, unlike the ADO
    ''' overloads that write length-prefixed ADTG blocks.
    ''' </summary>
    <CLSCompliant(False)> _
	Public Sub SerializeRecordsetParam(ByVal xml As String)
        miPType = MPhxDefs.enumcommParamType.clsParam_PType_RecordSet
        Try
            mbytParam = CPhxCommUtil.SerializeRecordsetParam(xml)
        Catch ex As Exception
            Throw ex
        End Try


        miPLength = mbytParam.Length
        miParamBase = 0
    End Sub
    ''' <summary>
    ''' The recordset and any following recordsets become ADTG blocks, and the helper closes the
    ''' recordset's connection once the data is taken.
    ''' </summary>
    <CLSCompliant(False)> _
	Public Sub SerializeRecordsetParam(ByVal rs As ADODB.Recordset)
		miPType = MPhxDefs.enumcommParamType.clsParam_PType_RecordSet
        Try
            mbytParam = CPhxCommUtil.SerializeRecordsetParam(rs)
        Catch ex As Exception
            Throw ex
        End Try


		miPLength = mbytParam.Length
		miParamBase = 0
	End Sub


    ''' <summary>
    ''' Each string becomes its own length-prefixed block holding a complete XML parameter; see
    ''' CPhxCommUtil.SerializeMultipleRecordsetParam.
    ''' </summary>
    Public Sub SerializeMultipleRecordsetParam(ByVal colRecordsets As ICollection(Of String))
        miPType = MPhxDefs.enumcommParamType.clsParam_PType_RecordSet
        Try
            mbytParam = CPhxCommUtil.SerializeMultipleRecordsetParam(colRecordsets)

        Catch ex As Exception
            Throw ex
        End Try


        miPLength = mbytParam.Length
        miParamBase = 0
    End Sub

    ''' <summary>
    ''' The collection items are cast to ADODB.Recordset by the helper, so other item types throw.
    ''' </summary>
    Public Sub SerializeMultipleRecordsetParam(ByVal colRecordsets As Collection)
        miPType = MPhxDefs.enumcommParamType.clsParam_PType_RecordSet
        Try
            mbytParam = CPhxCommUtil.SerializeMultipleRecordsetParam(colRecordsets)

        Catch ex As Exception
            Throw ex
        End Try


        miPLength = mbytParam.Length
        miParamBase = 0
    End Sub


	''' <summary>
	''' Uses the preallocating helper, which replaces any failure, a bad item included, with a
	''' generic "Recordset Collection Processing Error!".
	''' </summary>
	Public Sub SerializeRecordsetParam(ByVal ColRS As Collection)
		miPType = MPhxDefs.enumcommParamType.clsParam_PType_RecordSet
        Try
            mbytParam = CPhxCommUtil.SerializeRecordsetParam(ColRS)
        Catch ex As Exception
            Throw ex
        End Try


		miPLength = mbytParam.Length
		miParamBase = 0
	End Sub

	''' <summary>
	''' bytDataBag starts as Nothing and is passed to InternalData in serialization mode. Whatever
	''' it holds afterwards goes through the runtime-type dispatch in
	''' CPhxCommUtil.SerializeBinaryParam, so a Byte() becomes binary data and Nothing fails when
	''' its type is read.
	''' </summary>
	Public Sub SerializeRPCBag(ByVal clsBag As CRPCBag)
		Dim bytDataBag As Byte() = Nothing

		clsBag.InternalData(bytDataBag, CRPCBag.enumRPCBagModes.ForSerialization)

		miPType = MPhxDefs.enumcommParamType.clsParam_PType_BinaryData
        mbytParam = CPhxCommUtil.SerializeBinaryParam(bytDataBag)

		miPLength = mbytParam.Length
		miParamBase = 0
	End Sub

	''' <summary>
	''' miPType is BinaryData whatever the value, while the embedded header type follows the runtime
	''' type; an Int32, for example, gets the Int type. DeSerializeParamData goes by miPType, so it
	''' returns the data bytes after the header.
	''' </summary>
	Public Sub SerializeBinaryParam(ByVal objParamData As Object)
		miPType = MPhxDefs.enumcommParamType.clsParam_PType_BinaryData
		mbytParam = CPhxCommUtil.SerializeBinaryParam(objParamData)
		miPLength = mbytParam.Length
		miParamBase = 0
	End Sub


	''' <summary>
	''' Dispatches on miPType to the matching CPhxCommUtil reader, passing base and length so each
	''' reader can check that the length field at the base equals PLength. Strings come back as
	''' String unless bBinaryStrings is True, which returns their raw ASCII bytes. Any type not
	''' listed throws.
	''' </summary>
	Public Function DeSerializeParamData(Optional ByVal bBinaryStrings As Boolean = False) As Object

		Select Case miPType
        Case MPhxDefs.enumcommParamType.clsParam_PType_Int
            Return CPhxCommUtil.DeSerializeIntegerParam(mbytParam, miParamBase, miPLength)
        Case MPhxDefs.enumcommParamType.clsParam_PType_AsciiString
            If bBinaryStrings Then
                Return CPhxCommUtil.DeSerializeBinaryParam(mbytParam, miParamBase, miPLength)
            Else
                Return CPhxCommUtil.DeSerializeStringParam(mbytParam, miParamBase, miPLength)
            End If

        Case MPhxDefs.enumcommParamType.clsParam_PType_RecordSet
            Return CPhxCommUtil.DeSerializeRecordsetParam(mbytParam, miParamBase, miPLength)
        Case MPhxDefs.enumcommParamType.clsParam_PType_BinaryData
            Return CPhxCommUtil.DeSerializeBinaryParam(mbytParam, miParamBase, miPLength)
        Case MPhxDefs.enumcommParamType.clsParam_PType_Boolean
            Return CPhxCommUtil.DeSerializeBooleanParam(mbytParam, miParamBase, miPLength)
        Case Else
            Throw New Exception("Error in DeSerializeParamData: Unexpected PType:" & miPType & "!")
        End Select

    End Function

#End Region

End Class

''' <summary>
''' Shared helpers for the wire format. Multi-byte numbers are little-endian, and every parameter
''' starts with a 4-byte total length (header included) and a 2-byte type, followed by its data.
''' </summary>
Public Class CPhxCommUtil
    '==================================================================
    Public Shared Function BytesToNumber(ByVal bytes As Byte(), _
                                         ByVal iStart As Integer, _
                                         ByVal iLength As Integer) As Integer

        Dim iIndex As Integer
        Dim iNum As Integer
        Dim bNeg As Boolean

        ' Reads iLength bytes little-endian, starting from the highest byte and multiplying by 256
        ' for each lower one. Reads of 2 or 3 bytes are always unsigned, giving 0..65535 or
        ' 0..16777215.
        iNum = bytes(iStart + iLength - 1)
        ' Only 4-byte reads treat the top bit as a sign. It is masked off so the running sum fits
        ' an Integer, then put back with Or. For FF FF FF FF, 255 becomes 127, the loop gives
        ' &H7FFFFFFF, and Or &H80000000 yields -1.
        If iLength = 4 And iNum > 127 Then 'if sign bit on
            iNum = iNum And 127
            bNeg = True
        End If

        For iIndex = iStart + iLength - 2 To iStart Step -1
            iNum = iNum * 256 + bytes(iIndex)
        Next iIndex

        If bNeg Then
            iNum = iNum Or &H80000000
        End If
        Return iNum
    End Function

    '==================================================================
    Public Shared Function BytesToDate(ByRef baData() As Byte, _
                                       ByVal iStart As Integer) As Date

        Dim lDate As Long
        Dim lTime As Long

        ' The date is stored as the number MMddyyyy in 3 bytes and the time as HHmmss in 3 bytes.
        ' Leading zeros vanish from the numbers and the format patterns restore them: 3052021
        ' becomes "03/05/2021" and 140709 becomes "14:07:09". Date.Parse then reads these as
        ' month/day/year with the invariant culture.
        lDate = BytesToNumber(baData, iStart, 3)
        lTime = BytesToNumber(baData, iStart + 3, 3)

        Return Date.Parse(lDate.ToString("00/00/0000") & " " & lTime.ToString("00:00:00"), Globalization.CultureInfo.InvariantCulture)

    End Function

    '==================================================================
    Public Shared Function DateToBytes(ByVal dtValue As Date, _
                                        ByRef baData() As Byte, _
                                        ByVal iStart As Integer) As Boolean

        Dim iDate As Integer
        Dim iTime As Integer

        ' Produces the decimal numbers BytesToDate reads back; 5 March 2021 14:07:09 gives 3052021
        ' and 140709. Both always fit in 3 bytes, since 12319999 and 235959 are below 16777215.
        ' The function always returns True.
        iDate = CLng(dtValue.ToString("MMddyyyy"))
        iTime = CLng(dtValue.ToString("HHmmss"))
        NumberToBytes(iDate, 3, baData, iStart)
        NumberToBytes(iTime, 3, baData, iStart + 3)

        Return True


    End Function

    '==================================================================
    Public Shared Sub NumberToBytes(ByVal iValue As Integer, _
                                    ByVal iSize As Integer, _
                                    ByVal bytesDest As Byte(), _
                                    ByVal byteIndex As Integer)
        Dim iFor As Integer
        Dim iLim As Integer
        Dim bNeg As Boolean

        ' Writes iSize bytes little-endian. A negative value has its sign bit cleared first, and
        ' 128 is added back to the fourth byte, mirroring BytesToNumber. -1 becomes &H7FFFFFFF,
        ' written FF FF FF 7F, and the fourth byte then becomes FF. With iSize below 4 the sign
        ' bit is not written, and bytes past the fourth are 0.
        iLim = iSize - 1

        If iValue < 0 Then
            iValue = iValue And &H7FFFFFFF
            bNeg = True
        End If

        For iFor = 0 To iLim
            bytesDest(byteIndex + iFor) = iValue Mod 256
            iValue = iValue \ 256
            If iFor = 3 And bNeg Then
                bytesDest(byteIndex + iFor) = bytesDest(byteIndex + iFor) + 128
            End If
        Next iFor

    End Sub

    ''' <summary>
    ''' Same little-endian layout into a new array, but with no sign handling, so number must be 0
    ''' or more. A negative remainder cannot convert to Byte.
    ''' </summary>
    Public Shared Function NumberToBytes(ByVal number As Integer, ByVal iSize As Integer) As Byte()
        Dim bytesDest(iSize - 1) As Byte
        Dim iFor As Integer

        For iFor = 0 To iSize - 1
            bytesDest(iFor) = number Mod 256
            number = number \ 256
        Next

        Return bytesDest
    End Function


    '==================================================================
    Public Shared Function MakeErrParam(ByVal sError As String) As Byte()
        ' Same bytes as SerializeStringParam, with the 2-byte type field at offset 4 overwritten
        ' with 0.
        Dim baParam As Byte()

        baParam = SerializeStringParam(sError)
        NumberToBytes(0, 2, baParam, 4)

        Return baParam
    End Function
    Public Shared Function MakeParam(ByVal iParamType As Integer, ByVal bytesData As Byte()) As Byte()
        Dim baParam() As Byte
        Dim iDataLength As Integer

        ' Builds a parameter of 6 plus the data length in bytes. Nothing as data gives a 6-byte
        ' parameter whose length field is 6; 3 data bytes give a 9-byte array with length field 9.
        If Not bytesData Is Nothing Then
            iDataLength = bytesData.Length
        Else
            iDataLength = 0
        End If

        ' ReDim takes the upper bound, so 5 + n gives n + 6 bytes.
        ReDim baParam(5 + iDataLength)

        NumberToBytes(iDataLength + 6, 4, baParam, 0)
        NumberToBytes(iParamType, 2, baParam, 4)
        If iDataLength > 0 Then
            Array.Copy(bytesData, 0, baParam, 6, iDataLength)
        End If

        Return baParam

    End Function

    '==================================================================
    Public Shared Sub ModifyMethodHeader(ByVal iMethodLength As Integer, _
                                        ByVal iCompType As Integer, _
                                        ByVal iOpType As Integer, _
                                        ByVal iParamCount As Integer, _
                                        ByVal bytes As Byte(), _
                                        ByVal byteIndex As Integer)

        ' Writes the same 10-byte method header layout as CPhxMethod.SerializeMethod into an
        ' existing buffer at byteIndex.
        NumberToBytes(iMethodLength, 4, bytes, byteIndex + 0)
        NumberToBytes(iCompType, 2, bytes, byteIndex + 4)
        NumberToBytes(iOpType, 2, bytes, byteIndex + 6)
        NumberToBytes(iParamCount, 2, bytes, byteIndex + 8)

    End Sub

    '==================================================================
    Public Shared Function SerializeBooleanParam(ByVal [bool] As Boolean) As Byte()
        Dim baParam() As Byte
        Dim iDataLength As Integer

        ' A Boolean parameter is 7 bytes: length 7, the type, then ASCII "1" or "0".
        iDataLength = 1

        ReDim baParam(5 + iDataLength)
        NumberToBytes(iDataLength + 6, 4, baParam, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_Boolean, 2, baParam, 4)
        If [bool] Then
            Array.Copy(System.Text.ASCIIEncoding.ASCII.GetBytes("1"), 0, baParam, 6, iDataLength)
        Else
            Array.Copy(System.Text.ASCIIEncoding.ASCII.GetBytes("0"), 0, baParam, 6, iDataLength)
        End If

        Return baParam
    End Function

    Public Shared Function SerializeIntegerParam(ByVal [int] As Integer) As Byte()
		Dim baParam() As Byte
		Dim iDataLength As Integer

		' An Integer parameter is 10 bytes: length 10, the type, then the value as 4 signed bytes.
		iDataLength = 4

        ReDim baParam(5 + iDataLength)
        NumberToBytes(iDataLength + 6, 4, baParam, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_Int, 2, baParam, 4)
        NumberToBytes([int], 4, baParam, 6)

        Return baParam
    End Function

    '==================================================================
    Public Shared Function SerializeStringParam(ByVal str As String) As Byte()
        Dim baString() As Byte
        Dim baParam() As Byte
        Dim iDataLength As Integer

        ' The length field is 6 + Len(str), and Len(str) bytes are copied from the ASCII-encoded
        ' text. ASCIIEncoding replaces characters outside ASCII with '?'.
        iDataLength = Len(str)

        ReDim baParam(5 + iDataLength)

        NumberToBytes(iDataLength + 6, 4, baParam, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_AsciiString, 2, baParam, 4)
        baString = System.Text.ASCIIEncoding.ASCII.GetBytes(str)
        Array.Copy(baString, 0, baParam, 6, iDataLength)

        Return baParam

    End Function

    '==================================================================
    <CLSCompliant(False)> _
    Public Shared Function SerializeRecordsetParam(ByVal rs As ADODB.Recordset) As Byte()
        Dim bytData As Byte() = Nothing
        Dim mybytData As Byte()
        Dim cnn As ADODB.Connection
        Dim iDataLength As Integer = 0
        Dim iCurrentLength As Integer

        ' Needs an open recordset. The output is the 6-byte parameter header, then for each
        ' recordset in the chain a 4-byte ADTG length followed by the ADTG bytes. Two recordsets
        ' of 100 and 50 ADTG bytes give 6 + 104 + 54 = 164 bytes, and 164 is also the length
        ' field.
        If rs Is Nothing OrElse rs.State = ADODB.ObjectStateEnum.adStateClosed Then
            Throw New Exception("Recordset closed or error!")
        End If
        Dim trs As ADODB.Recordset = rs
        iDataLength = 6
        Do Until trs Is Nothing
            mybytData = CADOConverter.RecordsetToAdtgBytes(trs)
            iCurrentLength = mybytData.Length
            ' Grows the array to hold exactly the next 4-byte prefix and block; ReDim Preserve
            ' keeps the bytes already written.
            ReDim Preserve bytData(iDataLength + 4 + iCurrentLength - 1)

            NumberToBytes(iCurrentLength, 4, bytData, iDataLength)
            iDataLength += 4

            Array.Copy(mybytData, 0, bytData, iDataLength, iCurrentLength)
            iDataLength += iCurrentLength
            ' The next recordset comes from rs.NextRecordset, and the chain ends when it returns
            ' Nothing or throws.
            Try
                trs = rs.NextRecordset
            Catch
                Exit Do
            End Try
        Loop
        ' Once the data is captured, the recordset's connection is closed if its State has any bit
        ' set.
        cnn = rs.ActiveConnection
        If Not cnn Is Nothing Then
            If (cnn.State And -1) <> 0 Then
                cnn.Close()
            End If
        End If
        ' Clears only this method's copy of the reference, since rs is passed ByVal.
        rs = Nothing
        NumberToBytes(iDataLength, 4, bytData, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_RecordSet, 2, bytData, 4)
        Return bytData
    End Function

    Public Shared Function SerializeRecordsetParam(ByVal xml As String) As Byte()
        Dim baXML() As Byte
        Dim baParam() As Byte
        Dim iDataLength As Integer


        ' Same layout as SerializeStringParam but typed RecordSet: the XML text follows the header
        ' directly, with no inner length prefix.
        iDataLength = Len(xml)

        ReDim baParam(5 + iDataLength)

        NumberToBytes(iDataLength + 6, 4, baParam, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_RecordSet, 2, baParam, 4)
        baXML = System.Text.ASCIIEncoding.ASCII.GetBytes(xml)
        Array.Copy(baXML, 0, baParam, 6, iDataLength)

        Return baParam
    End Function

	Public Shared Function SerializeMultipleRecordsetParam(ByVal colRecordSets As ICollection(Of String)) As Byte()
		' Starts as the bare 6-byte header, so an empty collection gives a parameter of length 6.
		' DeSerializeRecordsetParam turns that into a new empty recordset.
		Dim bytData(5) As Byte
        Dim mybytData As Byte()
        Dim iDataLength As Integer = 0
        Dim iCurrentLength As Integer

        If colRecordSets Is Nothing Then
            Throw New Exception("Recordset closed or error!")
        End If
        iDataLength = 6
        For Each sRecordset As String In colRecordSets
            ' Each block holds a whole XML parameter, its own 6-byte header included. "abc"
            ' becomes 9 bytes, 13 with the prefix, and the total is 6 + 13 = 19.
            mybytData = SerializeRecordsetParam(sRecordset)
            iCurrentLength = mybytData.Length
            ReDim Preserve bytData(iDataLength + 4 + iCurrentLength - 1)

            NumberToBytes(iCurrentLength, 4, bytData, iDataLength)
            iDataLength += 4

            Array.Copy(mybytData, 0, bytData, iDataLength, iCurrentLength)
            iDataLength += iCurrentLength
        Next
        NumberToBytes(iDataLength, 4, bytData, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_RecordSet, 2, bytData, 4)
        Return bytData
    End Function
    Public Shared Function SerializeMultipleRecordsetParam(ByVal colRecordSets As Collection) As Byte()
        Dim bytData(5) As Byte
        Dim mybytData As Byte()
        Dim iDataLength As Integer = 0
        Dim iCurrentLength As Integer

        If colRecordSets Is Nothing Then
            Throw New Exception("Recordset closed or error!")
        End If
        iDataLength = 6
        Dim rs As ADODB.Recordset
        ' For Each converts each item to ADODB.Recordset, so an item of any other type throws
        ' InvalidCastException.
        For Each rs In colRecordSets
            mybytData = CADOConverter.RecordsetToAdtgBytes(rs)
            iCurrentLength = mybytData.Length
            ReDim Preserve bytData(iDataLength + 4 + iCurrentLength - 1)

            NumberToBytes(iCurrentLength, 4, bytData, iDataLength)
            iDataLength += 4

            Array.Copy(mybytData, 0, bytData, iDataLength, iCurrentLength)
            iDataLength += iCurrentLength
        Next
        NumberToBytes(iDataLength, 4, bytData, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_RecordSet, 2, bytData, 4)
        Return bytData
    End Function

    Public Shared Function SerializeRecordsetParam(ByVal colRS As Collection) As Byte()
        ' Starts with a 20001-byte buffer, grows it in large steps and trims it to the used length
        ' at the end, so it is not resized once per recordset. The output layout matches the other
        ' recordset writers.
        Dim bytData(20000) As Byte
        Dim mybytData() As Byte
        Dim iDataLength As Integer
        Dim iCurrentLength As Integer

        iDataLength = 6

        Dim rs As ADODB.Recordset

        Try
            For Each rs In colRS
                mybytData = CADOConverter.RecordsetToAdtgBytes(rs)
                iCurrentLength = mybytData.Length
                ' The new upper bound is the used length plus this block plus 20000, which always
                ' leaves room for the 4-byte prefix.
                If iDataLength + 4 + iCurrentLength > bytData.Length Then
                    ReDim Preserve bytData(iDataLength + iCurrentLength + 20000)
                End If

                NumberToBytes(iCurrentLength, 4, bytData, iDataLength)
                iDataLength += 4

                Array.Copy(mybytData, 0, bytData, iDataLength, iCurrentLength)
                iDataLength += iCurrentLength
            Next rs
            ' Trims to exactly iDataLength bytes; an empty collection leaves just the 6-byte
            ' header.
            ReDim Preserve bytData(iDataLength - 1)
        Catch ex As Exception
            ' Any failure, a non-recordset item included, is replaced by this generic message, and
            ' the original exception is not attached.
            Throw New Exception("Recordset Collection Processing Error!")
        End Try

        rs = Nothing

        NumberToBytes(iDataLength, 4, bytData, 0)
        NumberToBytes(MPhxDefs.enumcommParamType.clsParam_PType_RecordSet, 2, bytData, 4)
        Return bytData
    End Function

    ''' <summary>
    ''' Chooses the parameter type from the runtime type name, so objParamData must not be Nothing.
    ''' The accepted names are "RecordsetClass", String, Int32, Byte[] and Boolean; any other type
    ''' throws with its type name.
    ''' </summary>
    Public Shared Function SerializeBinaryParam(ByVal objParamData As Object) As Byte()
        Dim typename As String
        Dim baParam As Byte()

        typename = objParamData.GetType.Name
        If typename.Equals("RecordsetClass") Then
            baParam = MakeParam(MPhxDefs.enumcommParamType.clsParam_PType_RecordSet, Recordset2ADTGByteArray(objParamData))
        ElseIf typename.Equals("String") Then
            baParam = MakeParam(MPhxDefs.enumcommParamType.clsParam_PType_AsciiString, System.Text.ASCIIEncoding.ASCII.GetBytes(objParamData))
        ElseIf typename.Equals("Int32") Then
            ' Uses the array-returning NumberToBytes, which has no sign handling.
            baParam = MakeParam(MPhxDefs.enumcommParamType.clsParam_PType_Int, NumberToBytes(CInt(objParamData), 4))
        ElseIf typename = "Byte[]" Then
            baParam = MakeParam(MPhxDefs.enumcommParamType.clsParam_PType_BinaryData, CType(objParamData, Byte()))
        ElseIf typename = "Boolean" Then
            If CBool(objParamData) Then
                baParam = MakeParam(MPhxDefs.enumcommParamType.clsParam_PType_Boolean, System.Text.Encoding.ASCII.GetBytes("1"))
            Else
                baParam = MakeParam(MPhxDefs.enumcommParamType.clsParam_PType_Boolean, System.Text.Encoding.ASCII.GetBytes("0"))
            End If
        Else
            Throw New Exception("Not supported type: " & typename)
        End If

        Return baParam
    End Function

    Private Shared Function Recordset2ADTGByteArray(ByVal rsData As ADODB.Recordset) As Byte()

        ' A closed recordset is sent as the ASCII text "Closed Recordset" under the RecordSet type
        ' instead of ADTG data.
        If rsData.State = ADODB.ObjectStateEnum.adStateClosed Then
            Return System.Text.ASCIIEncoding.ASCII.GetBytes("Closed Recordset")
        End If

        Return CADOConverter.RecordsetToAdtgBytes(rsData)

    End Function

    '==================================================================
    Public Shared Function DeSerializeBooleanParam(ByVal bytes As Byte(), _
                                         ByVal iOffset As Integer, _
                                         ByVal iPLength As Integer) As Boolean

        Dim iLength As Integer
        Dim strBool As String

        ' The length field at iOffset must equal the caller's expected length and must fit in the
        ' buffer. Any text other than "1", "0" and empty data included, gives False.
        iLength = BytesToNumber(bytes, iOffset, 4)
        If iLength <> iPLength Or bytes.Length < iOffset + iLength Then
            Throw New Exception("Param PLength size error!")
        End If

        iLength = iLength - 6

        strBool = System.Text.Encoding.ASCII.GetString(bytes, iOffset + 6, iLength)
        If strBool = "0" Then
            Return False
        ElseIf strBool = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    '==================================================================
    Public Shared Function DeSerializeBooleanParam(ByVal bytes As Byte()) As Boolean
        Dim iLength As Integer

        ' Takes the expected length from the buffer itself, so only the fit check can fail.
        iLength = BytesToNumber(bytes, 0, 4)
        Return DeSerializeBooleanParam(bytes, 0, iLength)
    End Function

	Public Shared Function DeSerializeIntegerParam(ByVal bytes As Byte(), _
										 ByVal iOffset As Integer, ByVal iPLength As Integer) As Integer
		Dim iLength As Integer

		' The length field must match iPLength and fit in the buffer, as in the other readers.
		iLength = BytesToNumber(bytes, iOffset, 4)
		If iLength <> iPLength Or bytes.Length < iOffset + iLength Then
			Throw New Exception("Param PLength size error!")
		End If

		iLength = iLength - 6

        ' 4-byte data is read signed; data of another length is read as an unsigned number of that
        ' many bytes.
        Return BytesToNumber(bytes, iOffset + 6, iLength)

    End Function

    '==================================================================
    Public Shared Function DeSerializeIntegerParam(ByVal bytes As Byte()) As Integer
        Dim iLength As Integer

        iLength = BytesToNumber(bytes, 0, 4)
        Return DeSerializeIntegerParam(bytes, 0, iLength)
    End Function

    Public Shared Function DeSerializeStringParam(ByVal bytes As Byte(), _
                                      ByVal iOffset As Integer, _
                                      ByVal iPLength As Integer) As String
        Dim iLength As Integer

        iLength = BytesToNumber(bytes, iOffset, 4)
        If iLength <> iPLength Or bytes.Length < iOffset + iLength Then
            Throw New Exception("Param PLength size error!")
        End If

        iLength = iLength - 6

        ' ASCII decoding turns bytes above 127 into '?'.
        Return System.Text.ASCIIEncoding.ASCII.GetString(bytes, iOffset + 6, iLength)

    End Function

    '==================================================================
    Public Shared Function DeSerializeStringParam(ByVal bytes As Byte()) As String
        Dim iLength As Integer

        iLength = BytesToNumber(bytes, 0, 4)
        Return DeSerializeStringParam(bytes, 0, iLength)
    End Function
    '==================================================================
    <CLSCompliant(False)> _
    Public Shared Function DeSerializeRecordsetParam(ByVal bytes As Byte(), _
                                ByVal iOffset As Integer, _
                                ByVal iPLength As Integer) As ADODB.Recordset
        ' On Error GoTo L0 catches every failure below, the size checks' own Throw included. On
        ' any error the function returns Nothing rather than raising.
        On Error GoTo L0

        Dim iLength As Integer
        Dim bytAdtg As Byte()
        Dim rs As ADODB.Recordset
        Dim iAdtgLength As Integer

        iLength = BytesToNumber(bytes, iOffset, 4)
        If iLength <> iPLength Or bytes.Length < iOffset + iLength Then
            Throw New Exception("Param PLength size error!")
        End If

        ' A parameter of only its 6-byte header yields a new, unopened ADODB.Recordset.
        iLength = iLength - 6
        'Return an empty RS
        If iLength = 0 Then
            Return New ADODB.Recordset
        End If

        ' Only the first length-prefixed ADTG block becomes a recordset, so later blocks of a
        ' multi-recordset parameter are not read. The block length must fit in the data after its
        ' 4-byte prefix.
        iAdtgLength = BytesToNumber(bytes, iOffset + 6, 4)
        If iAdtgLength < 0 OrElse iAdtgLength > iLength - 4 Then
            Throw New Exception("Param PLength size error!")
        End If
        ReDim bytAdtg(iAdtgLength - 1)
        Array.Copy(bytes, iOffset + 6 + 4, bytAdtg, 0, iAdtgLength)

        rs = CADOConverter.AdtgBytesToRecordset(bytAdtg)
        Return rs

L0:
        Exit Function
    End Function

    '==================================================================
    <CLSCompliant(False)> _
    Public Shared Function DeSerializeRecordsetParam(ByVal bytes As Byte()) As ADODB.Recordset
        Dim iLength As Integer

        iLength = BytesToNumber(bytes, 0, 4)
        Return DeSerializeRecordsetParam(bytes, 0, iLength)
    End Function
    '==================================================================
    Public Shared Function DeSerializeBinaryParam(ByVal bytes As Byte(), _
                                     ByVal iOffset As Integer, _
                                     ByVal iPLength As Integer) As Byte()

        Dim bytBinary As Byte()
        Dim iLength As Integer

        iLength = BytesToNumber(bytes, iOffset, 4)
        If iLength <> iPLength Or bytes.Length < iOffset + iLength Then
            Throw New Exception("Param PLength size error!")
        End If

        ' A length field below 6 is rejected. Exactly 6 gives an empty array, since ReDim with
        ' upper bound -1 creates zero elements.
        iLength = iLength - 6
        If iLength < 0 Then
            Throw New Exception("Param PLength size error!")
        End If

        ReDim bytBinary(iLength - 1)
        Array.Copy(bytes, iOffset + 6, bytBinary, 0, iLength)

        Return bytBinary

    End Function

    Public Shared Function DeSerializeBinaryParam(ByVal bytes As Byte()) As Byte()
        Dim iLength As Integer

        iLength = BytesToNumber(bytes, 0, 4)
        Return DeSerializeBinaryParam(bytes, 0, iLength)

    End Function

End Class

''' <summary>
''' State of one client session: identity, station, licence key holder, agency, timestamps, call
''' count and an encoder keyed from the client ID.
''' </summary>
Public Class CSession

	Private mshtSessionID As Short
	Private miEmployeeID As Integer
	Private msUserName As String
	Private msStationName As String
	Private msStationCode As String
	Private mshtCommCode As Short
	Private mclsLicKey As CKeyCode
	Private mclsAgency As CAgency
	''' <summary>
	''' Combined client ID, with the session ID in the high 16 bits and the comm code in the low 16;
	''' see CreateClientID.
	''' </summary>
	Private miClientID As Long
	Private mdtAssigned As Date
	Private mdtLastUsed As Date
	Private mbIsAdminSession As Boolean
	Private miCallCount As Integer
	Private msSessionKey As String
	Private msSpecialRole As String
	Private mbUserWarning As Boolean
    Private moEncoder As CEncoding

    Friend Sub New(ByVal shtSessionId As Short, ByVal iEmployeeId As Integer, _
            ByVal sUserName As String, ByVal sStationName As String, ByVal sStationCode As String, _
            ByVal sLICKEYKeyCode As String, ByVal shtCommCode As Short, ByVal clsAgency As CAgency, _
            ByVal bIsAdminSession As Boolean, ByVal dtAssigned As Date, ByVal dtLastUsed As Date, _
            ByVal iCallCount As Integer, ByVal sSessionKey As String, ByVal sSpecialRole As String)

        mshtSessionID = shtSessionId
        miEmployeeID = iEmployeeId
        msUserName = sUserName
        msStationName = sStationName
        msStationCode = sStationCode
        mclsLicKey = New CKeyCode
        mclsLicKey.KeyCode = sLICKEYKeyCode
        mshtCommCode = shtCommCode
        ' The client ID must be built before the encoder, which is keyed from it.
        miClientID = CreateClientID(mshtSessionID, mshtCommCode)
        mclsAgency = clsAgency
        mbIsAdminSession = bIsAdminSession
        mdtAssigned = dtAssigned
        mdtLastUsed = dtLastUsed
        miCallCount = iCallCount
        msSessionKey = sSessionKey
        msSpecialRole = sSpecialRole
        moEncoder = New CEncoding
        ' Keys the encoder with the decimal text of the client ID, e.g. "196613" for session 3 and
        ' comm code 5, so the key depends only on those two values.
        moEncoder.InitKey(CStr(miClientID))

    End Sub


#Region " Properties "
    '==================================================================
    Public Property CallCount() As Integer
        Get
            CallCount = miCallCount
        End Get
        Set(ByVal Value As Integer)
            ' Negative counts are stored as 1, not 0: setting -5 leaves 1.
            If Value >= 0 Then
                miCallCount = Value
            Else
                miCallCount = 1
            End If
        End Set
    End Property

    Public ReadOnly Property Encoder() As CEncoding
        Get
            Encoder = moEncoder
        End Get
    End Property

    Public ReadOnly Property SessionID() As Short
        Get
            SessionID = mshtSessionID
        End Get
    End Property

    Public ReadOnly Property AdminSession() As Boolean
        Get
            AdminSession = mbIsAdminSession
        End Get
    End Property

    ''' <summary>
    ''' Narrows the Long field to Integer. CreateClientID already returns an Integer, so the value
    ''' fits.
    ''' </summary>
    Public ReadOnly Property ClientID() As Integer
        Get
            ClientID = CInt(miClientID)
        End Get
    End Property

    Public ReadOnly Property EmployeeID() As Integer
        Get
            EmployeeID = miEmployeeID
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            UserName = msUserName
        End Get
    End Property

    Public ReadOnly Property StationName() As String
        Get
            StationName = msStationName
        End Get
    End Property

    Public ReadOnly Property StationCode() As String
        Get
            StationCode = msStationCode
        End Get
    End Property

    Friend ReadOnly Property CommCode() As Short
        Get
            CommCode = mshtCommCode
        End Get
    End Property

    Friend ReadOnly Property LICKEY() As CKeyCode
        Get
            LICKEY = mclsLicKey
        End Get
    End Property

    Public ReadOnly Property Agency() As CAgency
        Get
            Agency = mclsAgency
        End Get
    End Property

    Public ReadOnly Property Assigned() As Date
        Get
            Assigned = mdtAssigned
        End Get
    End Property

    Public ReadOnly Property LastUsed() As Date
        Get
            LastUsed = mdtLastUsed
        End Get
    End Property

	Public ReadOnly Property SessionKey() As String
		Get
			SessionKey = msSessionKey
		End Get
	End Property

	Public ReadOnly Property SpecialRole() As String
		Get
			SpecialRole = msSpecialRole
		End Get
	End Property

	''' <summary>
	''' Backed by mbUserWarning, which nothing in this class sets apart from this setter.
	''' </summary>
	Public Property UserCountExceeded() As Boolean
		Get
			UserCountExceeded = mbUserWarning
		End Get
		Set(ByVal Value As Boolean)
			mbUserWarning = Value
		End Set
	End Property

#End Region

#Region " Other "

    '==================================================================
    Friend Shared Function SessionIDFromClientID(ByVal iClientId As Integer) As Short
        ' Masks the high 16 bits and shifts them down: 196613 And &HFFFF0000 is 196608, and 196608
        ' \ &H10000 is 3.
        SessionIDFromClientID = (iClientId And &HFFFF0000) \ &H10000
    End Function

    '==================================================================
    Friend Shared Function CommCodeFromClientID(ByVal iClientId As Integer) As Short
        ' Keeps the low 16 bits: 196613 And &HFFFF is 5.
        CommCodeFromClientID = (iClientId And &HFFFF)
    End Function

    '==================================================================
    Friend Shared Function CreateClientID(ByVal iSessionId As Integer, ByVal shtCommCode As Short) As Integer
        ' Session ID times 65536 plus comm code. Session 3 with comm code 5 gives 196613, which
        ' the two functions above split back into 3 and 5.
        CreateClientID = (iSessionId * 65536) + shtCommCode
    End Function
    '==================================================================
#End Region

End Class
