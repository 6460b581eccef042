' Packs typed values into a byte stream and reads them back in the same order. In write mode each
' Add method appends one or more big-endian chunks to a collection and grows the running length;
' strings, byte arrays, nested bags and recordsets go as a 4-byte length followed by their bytes.
' CreateInternalBuffer joins the chunks once into one flat array, reached through MakeReadable or
' InternalData. The Get methods then walk that array with a cursor, so values must be read in
' exactly the order and types they were written. A bag built from received bytes starts in read
' mode at position zero.
Option Strict Off
Option Explicit On 

Imports System.Text

<CLSCompliant(True)> Public Class CRPCBag
    ''' <summary>
    ''' Byte-array chunks in the order they were added; CreateInternalBuffer concatenates them in
    ''' this order.
    ''' </summary>
    Private mcolBuffer As Collection
    ''' <summary>
    ''' Total bytes across all chunks while writing, or the size of mbaBuffer when reading;
    ''' CreateInternalBuffer sizes the flat array from it, so every Add must keep it equal to the
    ''' chunk total.
    ''' </summary>
    Private mlLength As Long
    ''' <summary>
    ''' Read cursor into mbaBuffer; each Get advances it by the bytes it consumes.
    ''' </summary>
    Private mlCurrentPosition As Long
    ''' <summary>
    ''' Add methods do nothing and return False unless this is rpbModeWrite, which is also the
    ''' default of a new bag.
    ''' </summary>
    Private meMode As enumRPCBagModes
    Private mlCurrentPos As Long
    Private mbaBuffer() As Byte
    ''' <summary>
    ''' Get methods throw while this is False, and CreateInternalBuffer is not run again while it is
    ''' True.
    ''' </summary>
    Private mbBufferInitialized As Boolean
    Public Enum enumRPCBagModes
        rpbModeWrite
        rpbModeRead
        ''' <summary>
        ''' These aliases share rpbModeRead's value, so they behave exactly like it, including in
        ''' InternalData.
        ''' </summary>
        BagModeXMLSpecification = rpbModeRead
        ForSerialization = rpbModeRead
    End Enum

    ''' <summary>
    ''' Starts empty in write mode, because meMode defaults to rpbModeWrite.
    ''' </summary>
    Public Sub New()
        'initialization in constructor
        MyBase.New()
        mcolBuffer = New Collection

    End Sub

    ''' <summary>
    ''' The caller's array is referenced, not copied, so changing it afterwards changes what is
    ''' read.
    ''' </summary>
    Public Sub New(ByRef baData() As Byte)
        'initialization in constructor
        MyBase.New()
        mcolBuffer = New Collection
        'init internal data ready to be read
        mbaBuffer = baData
        mlLength = mbaBuffer.GetLength(0)
        mlCurrentPosition = 0
        meMode = enumRPCBagModes.rpbModeRead
        mbBufferInitialized = True
    End Sub

    ''' <summary>
    ''' Returns True or throws; it never returns False, so the If CanRead blocks in the Get methods
    ''' either run their body or raise. Example: at position 6 of a 10-byte buffer, CanRead(4)
    ''' passes and CanRead(5) throws.
    ''' </summary>
    Public Function CanRead(ByVal lBytesToRead As Long) As Boolean
        'throw an exception if we run off the end of the buffer 
        If mlCurrentPosition + lBytesToRead <= mlLength Then
            Return True
        Else
            Throw New Exception("Property Bag does not contain enough data to read from - logic fault!")
        End If
    End Function

    ''' <summary>
    ''' Returns the bag to an empty write-mode state so it can be filled again.
    ''' </summary>
    Public Sub Clear()
        'clear all data from the collection (we might be reusing this thing)
        mcolBuffer.Clear()
        mbaBuffer = Nothing
        mlLength = 0
        mlCurrentPosition = 0
        meMode = enumRPCBagModes.rpbModeWrite
        mbBufferInitialized = False
    End Sub

    Public Function AddString(ByVal sData As String) As Boolean
        Dim lLength As Long

        If meMode = enumRPCBagModes.rpbModeWrite Then
            ' Len counts characters and ASCII encoding yields one byte per character, so the
            ' prefix matches the bytes written. An empty or Nothing string writes only a zero
            ' prefix, which GetString reads back as an empty string.
            lLength = Len(sData)
            'write string length first 
            AddLong(CInt(lLength))
            'write the actual string
            If lLength > 0 Then
                mcolBuffer.Add(Encoding.ASCII.GetBytes(sData))
                mlLength += lLength
            End If
            Return True
        End If
    End Function

    Public Function AddByte(ByVal bData As Byte) As Boolean
        ' A fresh one-byte array per call, since the collection keeps a reference to each chunk.
        Dim baBuffer(0) As Byte

        If meMode = enumRPCBagModes.rpbModeWrite Then
            baBuffer(0) = bData
            mcolBuffer.Add(baBuffer)
            mlLength += 1
            Return True
        End If
    End Function

    ''' <summary>
    ''' Bytes written so far in write mode, or the size of the loaded buffer in read mode.
    ''' </summary>
    Public ReadOnly Property DataLength() As Long
        Get
            Return mlLength
        End Get
    End Property

    Public ReadOnly Property CurrentPos() As Long
        Get
            Return mlCurrentPosition
        End Get
    End Property

    Public Function AddBoolean(ByVal bData As Boolean) As Boolean
        If meMode = enumRPCBagModes.rpbModeWrite Then
            ' CByte(True) is 255 in VB; GetBoolean takes any nonzero byte as True.
            AddByte(CByte(bData))
        End If
    End Function

    Public Function GetBoolean() As Boolean
        If mbBufferInitialized Then
            Return (GetByte() <> 0)
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    Public Function GetByte() As Byte
        If mbBufferInitialized Then
            If CanRead(1) Then
                ' The cursor moves first, so the byte is taken from the position just passed.
                mlCurrentPosition += 1
                Return mbaBuffer(CInt(mlCurrentPosition - 1))
            End If
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    ''' <summary>
    ''' Layout is a 4-byte big-endian length, then the bytes. The caller's array itself is stored as
    ''' the chunk, so changing it before the buffer is flattened changes the output.
    ''' </summary>
    Public Function AddByteArray(ByVal baBuffer() As Byte) As Boolean
        Dim lLength As Long

        If meMode = enumRPCBagModes.rpbModeWrite Then
            'write array length first 
            AddLong(baBuffer.Length)
            'write the array
            mcolBuffer.Add(baBuffer)
            lLength = baBuffer.GetLength(0)
            mlLength += lLength
            Return True
        End If
    End Function

    Public Function GetByteArray() As Byte()
        Dim baBuffer() As Byte
        Dim lLength As Long

        If mbBufferInitialized Then
            ' Example: a prefix of 00 00 00 03 at position 0 returns bytes 4 to 6 and leaves the
            ' cursor at 7. A zero prefix gives an empty array.
            lLength = GetLong()
            If CanRead(lLength) Then
                ReDim baBuffer(lLength - 1)
                'copy from the current buffer to the temporary array 
                Array.Copy(mbaBuffer, mlCurrentPosition, baBuffer, 0, lLength)
                mlCurrentPosition += lLength
                Return baBuffer
            End If
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    Public Function AddDate(ByVal dtValue As Date) As Boolean
        Dim baBuffer(7) As Byte
        Dim lTime As Long
        Dim lDate As Long

        If meMode = enumRPCBagModes.rpbModeWrite Then

            ' The default Date value is sent as two zero Longs, which GetDate turns back into the
            ' default.
            If dtValue = Nothing Then
                lTime = 0
                lDate = 0
            Else
                ' Time and date go as decimal digits held in integers: 13:05:09 becomes 130509,
                ' and the date is month, day, four-digit year, so a single-digit month loses its
                ' leading zero, which GetDate's padded format restores.
                lTime = CLng(dtValue.ToString("HHmmss"))
                lDate = CLng(dtValue.ToString("MMddyyyy"))
            End If
            'write bytes
            AddLong(CInt(lTime))
            AddLong(CInt(lDate))

            Return True
        End If

    End Function

    Public Function GetDate() As Date
        Dim lTime As Long
        Dim lDate As Long

        If mbBufferInitialized Then
            lTime = GetLong()
            lDate = GetLong()

            ' Only both parts zero mean the default value; midnight on a real date still has a
            ' nonzero date part and is parsed.
            If lTime = 0 And lDate = 0 Then
                Return Nothing
            Else
                ' The numeric format pads and inserts separators, e.g. 90509 becomes "09:05:09".
                ' The month-first text is parsed with the invariant culture, whatever the machine's.
                Return Date.ParseExact(lDate.ToString("00/00/0000") & " " & lTime.ToString("00:00:00"), "MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End If
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    Public Function AddInteger(ByVal iValue As Short) As Boolean
        Dim baBuffer(1) As Byte
        If meMode = enumRPCBagModes.rpbModeWrite Then
            ' High byte first. For -2, the masked high part 65280 divided by 256 gives 255 and the
            ' low byte is 254, so FF FE is written.
            baBuffer(0) = CByte((iValue And &HFF00&) / 256 And &HFF&)
            baBuffer(1) = CByte(iValue And &HFFS)
            mcolBuffer.Add(baBuffer)
            mlLength += 2
            Return True
        End If
    End Function

    Public Function GetInteger() As Short
        Dim iData As Short

        If mbBufferInitialized Then
            If CanRead(2) Then
                ' A first byte above 127 marks a negative value: its sign bit is dropped, the 15
                ' remaining bits are combined, and 32768 is subtracted. Example: FF FE gives 32766
                ' - 32768 = -2.
                If mbaBuffer(CInt(mlCurrentPosition)) > 127 Then
                    iData = CShort(((mbaBuffer(CInt(mlCurrentPosition)) And &H7FS) * 256 Or _
                         mbaBuffer(CInt(mlCurrentPosition + 1))) - 32768)
                Else
                    iData = CShort(mbaBuffer(CInt(mlCurrentPosition)) * 256 Or _
                        mbaBuffer(CInt(mlCurrentPosition + 1)))
                End If

                mlCurrentPosition += 2
                Return iData
            End If
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    ''' <summary>
    ''' Writes a 32-bit Integer as four bytes, most significant first.
    ''' </summary>
    Public Function AddLong(ByVal lValue As Integer) As Boolean
        Dim baBuffer(3) As Byte
        If meMode = enumRPCBagModes.rpbModeWrite Then
            ' For negative values the mask keeps a negative top part: -1 gives -16777216, which
            ' divides to -1, and the final And &HFF& turns that into 255, so -1 is written FF FF
            ' FF FF.
            baBuffer(0) = CByte((lValue And &HFF000000) / 16777216 And &HFF&)
            baBuffer(1) = CByte((lValue And &HFF0000) / 65536)
            baBuffer(2) = CByte((lValue And &HFF00&) / 256)
            baBuffer(3) = CByte(lValue And &HFF&)
            mcolBuffer.Add(baBuffer)
            mlLength += 4
            Return True
        End If
    End Function

    Public Function GetLong() As Integer
        Dim lData As Integer

        If mbBufferInitialized Then
            If CanRead(4) Then
                ' With the top bit set, the lower 31 bits are built from the masked first byte and
                ' the other three, then Or &H80000000 puts the sign bit back. Example: FF FF FF FE
                ' gives 7FFFFFFE, then -2.
                If mbaBuffer(CInt(mlCurrentPosition)) > 127 Then
                    lData = CInt(((mbaBuffer(CInt(mlCurrentPosition)) And &H7FS) * 16777216 Or _
                         (mbaBuffer(CInt(mlCurrentPosition + 1)) * 65536) Or _
                         (mbaBuffer(CInt(mlCurrentPosition + 2)) * 256) Or _
                         mbaBuffer(CInt(mlCurrentPosition + 3))) Or &H80000000)
                Else
                    lData = CInt(mbaBuffer(CInt(mlCurrentPosition)) * 16777216 Or _
                            (mbaBuffer(CInt(mlCurrentPosition + 1)) * 65536) Or _
                            (mbaBuffer(CInt(mlCurrentPosition + 2)) * 256) Or _
                            mbaBuffer(CInt(mlCurrentPosition + 3)))
                End If
                mlCurrentPosition += 4
                Return lData
            End If
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    ''' <summary>
    ''' InternalData in read mode flattens the nested bag if that hasn't happened yet. It happens
    ''' only once, so the nested bag should be complete before this call. An empty nested bag is
    ''' embedded as a zero length.
    ''' </summary>
    Public Function AddPropertyBag(ByVal clsBag As CRPCBag) As Boolean
        Dim lLength As Long
        Dim baBuffer() As Byte = Nothing

        If meMode = enumRPCBagModes.rpbModeWrite Then
            'store the data in the bag byte array
            lLength = clsBag.InternalData(baBuffer, enumRPCBagModes.rpbModeRead)

            'write array length first (AddByteArray counts the array's length)
            AddByteArray(baBuffer)

            Return True
        End If
    End Function

    Public Function GetPropertyBag() As CRPCBag
        Dim baData() As Byte

        If mbBufferInitialized Then
            baData = GetByteArray()
            ' The embedded bytes become a new bag in read mode with its own cursor at zero; this
            ' bag's cursor has already moved past them.
            Dim oRPCData As New CRPCBag(baData)
            Return oRPCData
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    Public Function AddRecordSet(ByVal rsData As Object) As Boolean
        If meMode = enumRPCBagModes.rpbModeWrite Then
            ' Nothing or a closed recordset goes out as a zero length, which GetRecordSet reads
            ' back as Nothing.
            If rsData Is Nothing Then
                AddLong(0)
                Return True
            ElseIf rsData.State = ADODB.ObjectStateEnum.adStateClosed Then
                AddLong(0)
                Exit Function
            End If

            ' Any other object must convert to ADODB.Recordset here, or CType throws.
            Dim baData() As Byte = CADOConverter.RecordsetToAdtgBytes(CType(rsData, ADODB.Recordset))
            AddByteArray(baData)
            Return True
        End If
    End Function

    Public Function GetRecordSet() As Object
        If mbBufferInitialized Then
            Dim baData() As Byte = GetByteArray()

            ' A zero length, written for Nothing or a closed recordset, comes back as Nothing.
            If baData.Length = 0 Then _
                Return Nothing

            Dim rsData As ADODB.Recordset = CADOConverter.AdtgBytesToRecordset(baData)

            Return rsData
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    Public Function AddRsCollection(ByVal colRecordsets As Collection) As Boolean
        If meMode = enumRPCBagModes.rpbModeWrite Then
            If Not colRecordsets Is Nothing Then
                ' Layout: the item count, then each recordset as AddRecordSet writes it. A Nothing
                ' collection is written as a count of -1.
                Dim lCount As Long = colRecordsets.Count

                'write the count of items
                AddLong(lCount)

                ' Each item must be an ADODB.Recordset, or the loop's cast throws.
                For Each rsItem As ADODB.Recordset In colRecordsets
                    AddRecordSet(rsItem)
                Next
            Else
                AddLong(-1)
            End If

            Return True
        End If
    End Function

    Public Function GetRSCollection() As Collection
        Dim lIndex As Long
        Dim lCount As Long
        Dim colItems As New Collection

        'get the count
        lCount = GetLong()

        ' The count is read before this check, but GetLong throws the same exception on an
        ' uninitialized bag.
        If mbBufferInitialized Then
            ' Counts 0 and -1 both give an empty collection, so a Nothing collection comes back
            ' empty rather than Nothing. Items are keyed RS1, RS2 and so on, in written order.
            If lCount > 0 Then
                For lIndex = 1 To lCount
                    colItems.Add(GetRecordSet(), "RS" & lIndex.ToString)
                Next
            End If
            Return colItems
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    Public Function GetString() As String
        If mbBufferInitialized Then
            Dim baData() As Byte = GetByteArray()
            Return Encoding.ASCII.GetString(baData)
        Else
            Throw New Exception("RPC Data is not set - illegal operation")
        End If
    End Function

    ''' <summary>
    ''' bMode picks the direction: rpbModeRead or its aliases hand out the flattened bytes, and any
    ''' other value loads baData as this bag's readable data and rewinds. Either way the byte length
    ''' is returned.
    ''' </summary>
    Public Function InternalData(ByRef baData() As Byte, ByVal bMode As enumRPCBagModes) As Long
        If bMode = enumRPCBagModes.rpbModeRead Then
            'create the internal buffer if it's not already present 
            If Not mbBufferInitialized Then
                CreateInternalBuffer()
            End If

            If mlLength > 0 Then
                ' The internal array itself is handed out, not a copy.
                baData = mbaBuffer
            Else
                ' An empty array rather than Nothing, so callers such as AddByteArray can take its
                ' Length.
                baData = New Byte() {}
            End If
        Else
            'set up the read state 
            mbaBuffer = baData
            mlLength = mbaBuffer.Length
            mlCurrentPosition = 0
            mbBufferInitialized = True
            meMode = enumRPCBagModes.rpbModeRead
        End If

        Return mlLength
    End Function

    ''' <summary>
    ''' Example: chunks of 4 and 3 bytes land at offsets 0 and 4. With nothing written, mbaBuffer is
    ''' left as it was, and any Get then fails in CanRead.
    ''' </summary>
    Private Sub CreateInternalBuffer()
        Dim baData() As Byte
        Dim lLength As Long
        Dim lStartPosition As Long

        If mlLength > 0 Then
            ReDim mbaBuffer(mlLength - 1)
            lStartPosition = 0
            For Each vItem As Object In mcolBuffer
                baData = CType(vItem, Byte())
                lLength = baData.Length
                Array.Copy(baData, 0, mbaBuffer, lStartPosition, lLength)
                lStartPosition += lLength
            Next
        End If
        mbBufferInitialized = True
    End Sub

    ''' <summary>
    ''' Flattens once, rewinds the cursor and reports whether there is anything to read. The mode
    ''' stays write, so Add calls still append chunks and grow DataLength, but the flat buffer is
    ''' not rebuilt, so writing should be finished first.
    ''' </summary>
    Public Function MakeReadable() As Boolean
        If Not mbBufferInitialized Then CreateInternalBuffer()
        mlCurrentPosition = 0
        Return mlLength > 0
    End Function
End Class
