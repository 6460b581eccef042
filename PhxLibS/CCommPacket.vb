Option Strict On
Option Explicit On

Imports System.Text

Friend Class CCommPacket
	''' <summary>
	''' Bit 0 of the flags field marks an encrypted payload; Encrypted tests it and SerializePayload
	''' clears it when the encoder cannot encrypt.
	''' </summary>
	Private Const FLAG_ENCRYPTED As Integer = &H1
	''' <summary>
	''' Outgoing payloads of 1024 bytes or fewer are never compressed, so 1025 bytes is the smallest
	''' payload passed to CompressData.
	''' </summary>
	Private Const COMPRESSION_THRESHOLD As Integer = 1024
    Private miMsgType As Integer
    Private miClientID As Integer
	Private miFlags As Integer
	''' <summary>
	''' Uncompressed payload length; a value larger than mlPayloadSize makes Compressed true, and
	''' SerializePayload sets it to 0 when the payload goes out uncompressed.
	''' </summary>
	Private miOriginalSize As Integer
	Private miChecksum As Integer
	''' <summary>
	''' Number of methods the header announces; AddMethod increments it, while ExtractMethods reads
	''' it without changing it.
	''' </summary>
	Private miMethodCount As Integer
	Private msGUID As String
	''' <summary>
	''' Length of the payload bytes alone, excluding the header.
	''' </summary>
	Private mlPayloadSize As Long
	Private mabPayload() As Byte
	Private mColPhxMethods As New CPhxMethods
	''' <summary>
	''' Stays PacketBad until ExtractMethods finishes, or becomes PacketEncrypted when
	''' DecryptPayload meets an encrypted payload its encoder cannot decrypt.
	''' </summary>
	Private meStatus As enumPacketStatus = enumPacketStatus.PacketBad
	
	Enum enumPacketStatus
		PacketGood = 0
		PacketBad = 1
		PacketEncrypted = 2
	End Enum
	
	''' <summary>
	''' Passing a byte array parses its header and payload at once; methods are not extracted until
	''' ExtractMethods is called.
	''' </summary>
	Public Sub New(Optional ByVal abPacket() As Byte = Nothing)
		MyBase.New()
		If Not abPacket Is Nothing Then
			Parse(abPacket)
		End If
	End Sub
	
	''' <summary>
	''' Copies only the identifying header fields; sizes, checksum and methods are left alone, since
	''' Serialize recomputes sizes and checksum from the methods added to this packet.
	''' </summary>
	Public Sub CloneHeader(ByVal clsIn As CCommPacket)
		miMsgType = clsIn.MessageType
		miClientID = clsIn.ClientID
		miFlags = clsIn.Flags
		msGUID = clsIn.GUID
	End Sub
	
	
	''' <summary>
	''' Keeps the header method count in step with the collection so Serialize writes the right
	''' count.
	''' </summary>
	Public Sub AddMethod(ByVal clsM As CPhxMethod)
		Call mColPhxMethods.Add(clsM)
		miMethodCount = miMethodCount + 1
	End Sub
	
	
	Public Function AsString() As String
		AsString = "  MessageType: " & miMsgType & vbCrLf & "     ClientID: " & miClientID & vbCrLf & "Original Size: " & miOriginalSize & vbCrLf & "        Flags: " & miFlags & vbCrLf & " Method Count: " & miMethodCount & vbCrLf & "         GUID: " & msGUID & vbCrLf
	End Function
	
	''' <summary>
	''' Parses mabPayload from offset 0 with no decryption or decompression of its own.
	''' </summary>
	Public Sub ExtractMethods()
		Dim lIndex As Integer
		Dim lOffset As Integer
		Dim clsM As CPhxMethod
        Dim ex As Exception

		'Extract every method from the payload of the packet
		lOffset = 0
        For lIndex = 1 To miMethodCount
            Try
                'Create this method object from the payload
                clsM = New CPhxMethod(mabPayload, lOffset)
                Call mColPhxMethods.Add(clsM)
                'Add the length of this method to the offset
                lOffset += clsM.MethodLength
            Catch ex
                ' The first failure stops extraction and leaves Status unchanged, naming which
                ' method failed, such as method 2 of 3.
                Throw New Exception("Failed to extract method " & lIndex & " of " & miMethodCount & " - " & ex.Message)
            End Try
        Next lIndex
		
		' Reached only when every announced method was extracted.
		meStatus = enumPacketStatus.PacketGood
    End Sub

#Region " Parse comm packet into discrete properties "

    ''' <summary>
    ''' Decodes the fixed header fields, checks them, then copies the bytes between the header and
    ''' the end marker into mabPayload.
    ''' </summary>
    Public Sub Parse(ByVal abPacket() As Byte)
        Dim lEndOfPacketMarker As Long
        Dim lIndex, lUnused As Integer
        Dim lReaderIndex As Long
        Dim sLastElementDecoded As String = ""
        Dim ex As Exception

        lEndOfPacketMarker = 0
        lUnused = 0

        Try
            ' sLastElementDecoded names the field being read so a failure reports which one, for
            ' instance a packet too short to hold the GUID.
            sLastElementDecoded = "Message Type"
            miMsgType = CPhxCommUtil.BytesToNumber(abPacket, COMM_MSG_TYPE_OFFSET, COMM_MSG_TYPE_SIZE)
            sLastElementDecoded = "Client ID"
            miClientID = CPhxCommUtil.BytesToNumber(abPacket, COMM_CLIENT_ID_OFFSET, COMM_CLIENT_ID_SIZE)
            sLastElementDecoded = "Reserved"
            lUnused = CPhxCommUtil.BytesToNumber(abPacket, COMM_RESERVED_OFFSET, COMM_RESERVED_SIZE)
            sLastElementDecoded = "Flags"
            miFlags = CPhxCommUtil.BytesToNumber(abPacket, COMM_FLAGS_OFFSET, COMM_FLAGS_SIZE)
            sLastElementDecoded = "Original Size"
            miOriginalSize = CPhxCommUtil.BytesToNumber(abPacket, COMM_ORIGSIZE_OFFSET, COMM_ORIGSIZE_SIZE)
            sLastElementDecoded = "Checksum"
            miChecksum = CPhxCommUtil.BytesToNumber(abPacket, COMM_CHECKSUM_OFFSET, COMM_CHECKSUM_SIZE)
            sLastElementDecoded = "GUID"
            ' The GUID is taken as fixed-length ASCII text.
            msGUID = System.Text.Encoding.ASCII.GetString(abPacket, COMM_GUID_OFFSET, COMM_GUID_SIZE)
            sLastElementDecoded = "Method Count"
            miMethodCount = CPhxCommUtil.BytesToNumber(abPacket, COMM_COMMAND_COUNT_OFFSET, COMM_METHOD_COUNT_SIZE)
        Catch ex
            Throw New Exception("Exception thrown while parsing " & sLastElementDecoded & " - " & ex.Message)
        End Try


        'Validate the header values
        If miMsgType <> MPhxDefs.enumcommMsgType.msgReq Then
            ' Only request messages are accepted here.
            Throw New Exception("Invalid message type: " & miMsgType)
        End If

        ' A zero or negative method count is rejected before the payload is touched.
        If miMethodCount < 1 Then
            Throw New Exception("There must be at least one method in a message.")
        End If

        'Find the end of the packet
        Try
            lIndex = abPacket.Length - 1
            ' Scans backward from the last byte down to index 40 for the last 0xFF byte; with no
            ' 0xFF in that range, or a packet of 40 bytes or fewer, the marker stays 0.
            For lReaderIndex = lIndex To 40 Step -1
                If abPacket(CInt(lReaderIndex)) = &HFFS Then
                    lEndOfPacketMarker = lReaderIndex
                    Exit For
                End If
            Next lReaderIndex
        Catch ex
            'Couldn't find the end of packet marker
            lEndOfPacketMarker = 0
        End Try

        If lEndOfPacketMarker = 0 Then
            Throw New Exception("Could not find end of packet marker.")
        End If

        'Extract the payload
        mlPayloadSize = lEndOfPacketMarker - COMM_MSG_HEADER_SIZE
        Try
            ' The payload runs from the first command offset up to the marker, excluding it: a
            ' marker at index 100 gives 100 - COMM_MSG_HEADER_SIZE bytes.
            ReDim mabPayload(CInt(mlPayloadSize - 1))
            Array.Copy(abPacket, COMM_FIRST_COMMAND_OFFSET, mabPayload, 0, mlPayloadSize)
        Catch ex
            Throw New Exception("Failed to extract the raw payload... " & ex.Message)
        End Try
    End Sub
#End Region

    Public ReadOnly Property Encrypted() As Boolean
        Get
            ' Tests only bit 0, so a flags value of 3 also counts as encrypted.
            Return CBool(miFlags And FLAG_ENCRYPTED)
        End Get
    End Property

	''' <summary>
	''' Returns True when there is nothing to decrypt or decryption succeeded; a failed decryption
	''' returns False without changing Status.
	''' </summary>
	Public Function DecryptPayload(ByVal clsEncoder As CEncoding) As Boolean
	    'If the packet payload is encrypted then we want to decrypt it.
        'If we are configured not to encrypt then we want to change
        '   the packet's status to reflect that condition.
        If Encrypted Then
            If clsEncoder.CanEncrypt Then
                Try
                    clsEncoder.DecryptData(mabPayload, 0)
                    Return True
                Catch ex As Exception
                    'Decryption failed
                    Return False
                End Try
            Else
                ' Lets callers tell a packet they cannot decrypt apart from other failures.
                meStatus = enumPacketStatus.PacketEncrypted
                Return False
            End If
        Else
            Return True
        End If
	End Function
	
	''' <summary>
	''' Without an encoder a new default CEncoding is used; uncompression runs only when Compressed
	''' holds, with miOriginalSize as the expected length.
	''' </summary>
	Public Function DecompressPayload(Optional ByVal clsEncoder As CEncoding = Nothing) As Boolean
        Dim lStoredLength As Long
        Dim ex As Exception

		If clsEncoder Is Nothing Then
			clsEncoder = New CEncoding
		End If

		If Compressed Then
			Try
                lStoredLength = clsEncoder.UncompressData(mabPayload, miOriginalSize, 0)

                ' A stored length of 0 is treated as failure.
                If lStoredLength = 0 Then
                    'Something went wrong!
                    Return False
                End If
            Catch ex
				Return False
			End Try
        End If

        Return True
    End Function

#Region " Serialize "
    ''' <summary>
    ''' Sums each method's CalMethodLength; any exception gives 0, which SerializePayload takes as
    ''' an empty payload.
    ''' </summary>
    Private Function CalculatePacketSize() As Integer
        Dim lSize As Integer
        Dim clsMethod As CPhxMethod
        Dim ex As Exception

        lSize = 0
        'First figure out the size of the payload
        Try
            For Each clsMethod In mColPhxMethods
                lSize += clsMethod.CalMethodLength()
            Next
            Return lSize
        Catch ex
            Return 0
        End Try
	End Function
	
	
	
	
	''' <summary>
	''' The payload is built first because SerializePayload sets the original size, the checksum and
	''' possibly the encryption flag that the header then carries.
	''' </summary>
	Public Function Serialize(ByVal clsEncoder As CEncoding) As Byte()
        'Turns this comm packet and its methods into a serialzed message in a byte array.
        Dim lPacketSize As Integer = COMM_MSG_HEADER_SIZE
        Dim abTemp() As Byte
        Dim abResult() As Byte

        abTemp = SerializePayload(clsEncoder)

        If abTemp Is Nothing Then
            mlPayloadSize = 0
        Else
            ' Recording the serialized length lets Compressed and PayloadSize describe the
            ' outgoing message.
            mlPayloadSize = abTemp.Length
        End If

        lPacketSize = CInt(lPacketSize + mlPayloadSize)

        ReDim abResult(lPacketSize)

        'Copy the header fields into the final message buffer

        'Original Size
        Call CPhxCommUtil.NumberToBytes(miOriginalSize, COMM_ORIGSIZE_SIZE, abResult, COMM_ORIGSIZE_OFFSET)

        'Message Type
        Call CPhxCommUtil.NumberToBytes(miMsgType, COMM_MSG_TYPE_SIZE, abResult, COMM_MSG_TYPE_OFFSET)

        'Checksum
        Call CPhxCommUtil.NumberToBytes(miChecksum, COMM_CHECKSUM_SIZE, abResult, COMM_CHECKSUM_OFFSET)

        'Flags
        Call CPhxCommUtil.NumberToBytes(miFlags, COMM_FLAGS_SIZE, abResult, COMM_FLAGS_OFFSET)

        'ClientID
        Call CPhxCommUtil.NumberToBytes(miClientID, COMM_CLIENT_ID_SIZE, abResult, COMM_CLIENT_ID_OFFSET)

        'Method Count
        Call CPhxCommUtil.NumberToBytes(miMethodCount, COMM_METHOD_COUNT_SIZE, abResult, COMM_COMMAND_COUNT_OFFSET)


        ' With an empty payload only the header fields are written.
        If mlPayloadSize > 0 Then
            Array.Copy(abTemp, 0, abResult, COMM_FIRST_COMMAND_OFFSET, mlPayloadSize)
        End If

        Return abResult
    End Function

    ''' <summary>
    ''' Concatenates each method's serialized bytes, then compresses, then encrypts, and finally
    ''' computes a CRC32 over the result.
    ''' </summary>
    Private Function SerializePayload(ByVal clsEncoder As CEncoding) As Byte()
        'Serializes all mcolPhxMethods into a single byte array
        Dim abResult() As Byte = Nothing
        Dim clsMethod As CPhxMethod
        Dim lDestOffset As Integer = 0
        Dim lPayloadSize As Long
        Dim ex2 As Exception
        Dim ex As Exception
        'First figure out the size of the byte array we need to store the serialized payload

        miOriginalSize = CalculatePacketSize()
        If miOriginalSize = 0 Then
            Return Nothing
        End If

        ReDim abResult(miOriginalSize)

        'We now have the correctly sized array to put the payload into
        '   Use Array.Copy here.
        For Each clsMethod In mColPhxMethods
            ' Methods are placed back to back, each taking MethodLength bytes.
            Array.Copy(clsMethod.SerializeMethod(), 0, abResult, lDestOffset, clsMethod.MethodLength)
            lDestOffset = lDestOffset + clsMethod.MethodLength
        Next

        'Compress the payload, if appropriate
        Try
            ' A 3000-byte payload is compressed, and if lPayloadSize still equals 3000 afterwards
            ' the original size becomes 0 so the header shows no compression; a 500-byte payload
            ' gets 0 directly.
            If miOriginalSize > COMPRESSION_THRESHOLD Then
                clsEncoder.CompressData(abResult, lPayloadSize)
                If lPayloadSize = miOriginalSize Then
                    miOriginalSize = 0
                End If
            Else
                miOriginalSize = 0
            End If

            If Encrypted Then
                If clsEncoder.CanEncrypt Then
                    clsEncoder.EncryptData(abResult, 0)
                Else
                    ' The flag is known to be set here, so Xor clears it and the header no longer
                    ' claims encryption.
                    Flags = Flags Xor FLAG_ENCRYPTED
                End If
            End If

        Catch ex2
            ' Compression or encryption errors are only logged; the buffer is still checksummed
            ' and returned.
            Debug.Print("Exception in SerializePayload - " & ex2.Message)
        End Try

        Try
            ' The checksum covers the final compressed and encrypted bytes; a CRC failure leaves
            ' it 0.
            miChecksum = clsEncoder.CRC32(abResult, 0, 0)
        Catch ex
            miChecksum = 0
        End Try

        Return abResult
    End Function

#End Region
	
#Region " Packet as an object properties "
	Public ReadOnly Property IsInitialLoginPacket() As Boolean
		Get
			' Client ID 0 marks a login packet.
			If miClientID = 0 Then
				Return True
			End If
			Return False
		End Get
	End Property
	
    Public ReadOnly Property Compressed() As Boolean
        Get
            ' True when the header's original size exceeds the received or serialized payload
            ' length, such as original 2000 with a payload of 800.
            Return CBool((mlPayloadSize < miOriginalSize))
        End Get
    End Property

    Public ReadOnly Property IsLowID() As Boolean
        Get
            ' CInt(&HFFFFS) is -1, so the mask covers the upper 16 bits: &H1234 is low, &H12345 is
            ' not, and no negative ID is.
            Return CBool(((miClientID And (CInt(&HFFFFS) << 16)) = 0))
        End Get
    End Property

    Public ReadOnly Property IsCommandID() As Boolean
        Get
            ' Excludes ID 0, the login value.
            Return IsLowID And (miClientID > 0)
        End Get
    End Property

#End Region
	
#Region " Packet property assignments "
	Public ReadOnly Property Status() As enumPacketStatus
		Get
			Status = meStatus
		End Get
	End Property
	
	Public Property GUID() As String
		Get
			GUID = msGUID
		End Get
		Set(ByVal Value As String)
			msGUID = Value
		End Set
	End Property
	
	Public Property MethodCount() As Integer
		Get
			MethodCount = miMethodCount
		End Get
		Set(ByVal Value As Integer)
			miMethodCount = Value
		End Set
	End Property
	
	Public Property MessageType() As Integer
		Get
			MessageType = miMsgType
		End Get
		Set(ByVal Value As Integer)
			miMsgType = Value
		End Set
	End Property
	
	Public Property ClientID() As Integer
		Get
			ClientID = miClientID
		End Get
		Set(ByVal Value As Integer)
			miClientID = Value
		End Set
	End Property
	
	Public Property Flags() As Integer
		Get
			Flags = miFlags
		End Get
		Set(ByVal Value As Integer)
			miFlags = Value
		End Set
	End Property
	
	Public Property OriginalSize() As Integer
		Get
			OriginalSize = miOriginalSize
		End Get
		Set(ByVal Value As Integer)
			miOriginalSize = Value
		End Set
	End Property
	
	Public Property Checksum() As Integer
		Get
			Checksum = miChecksum
		End Get
		Set(ByVal Value As Integer)
			miChecksum = Value
		End Set
	End Property
	
	Public Property PayloadSize() As Long
		Get
			PayloadSize = mlPayloadSize
		End Get
		Set(ByVal Value As Long)
			mlPayloadSize = Value
		End Set
	End Property
	
	
	Public ReadOnly Property Methods() As CPhxMethods
		Get
			' Returns the live collection; adding through it bypasses AddMethod and leaves
			' MethodCount unchanged.
			Methods = mColPhxMethods
		End Get
	End Property
#End Region
End Class
