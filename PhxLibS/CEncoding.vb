Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography

''' <summary>
''' The packet protocol's encoding: the session cipher (keyed by InitKey, usually with the Client ID),
''' deflate compression of the payload, the CRC-32 checksum and MD5 hashes of passwords and keys.
''' Without a key the encoder cannot encrypt, and encrypted packets are refused.
''' </summary>
Public Class CEncoding

    Private mbytaKey() As Byte

    Public Sub InitKey(ByVal sKey As String)
        mbytaKey = MD5.Create().ComputeHash(System.Text.Encoding.ASCII.GetBytes(sKey))
    End Sub

    Public ReadOnly Property CanEncrypt() As Boolean
        Get
            Return mbytaKey IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Encrypts the bytes from iOffset on in place (AES in 8-bit CFB mode, so the length stays; key
    ''' and IV from the session key).
    ''' </summary>
    Public Sub EncryptData(ByRef bytaData() As Byte, ByVal iOffset As Integer)
        Transform(bytaData, iOffset, True)
    End Sub

    Public Sub DecryptData(ByRef bytaData() As Byte, ByVal iOffset As Integer)
        Transform(bytaData, iOffset, False)
    End Sub

    Private Sub Transform(ByVal bytaData() As Byte, ByVal iOffset As Integer, ByVal bEncrypt As Boolean)
        Using clsAes As New RijndaelManaged
            clsAes.Mode = CipherMode.CFB
            clsAes.FeedbackSize = 8
            clsAes.Padding = PaddingMode.None
            clsAes.Key = mbytaKey
            clsAes.IV = MD5.Create().ComputeHash(mbytaKey)
            Dim clsTransform As ICryptoTransform = If(bEncrypt, clsAes.CreateEncryptor(), clsAes.CreateDecryptor())
            Dim bytaResult() As Byte = clsTransform.TransformFinalBlock(bytaData, iOffset, bytaData.Length - iOffset)
            Array.Copy(bytaResult, 0, bytaData, iOffset, bytaResult.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Deflates the whole array in place. lNewSize is the compressed length, or the unchanged
    ''' length when compression would not make the data smaller (the data is then left as it was).
    ''' </summary>
    Public Sub CompressData(ByRef bytaData() As Byte, ByRef lNewSize As Long)
        Using msOut As New MemoryStream
            Using dsDeflate As New DeflateStream(msOut, CompressionMode.Compress, True)
                dsDeflate.Write(bytaData, 0, bytaData.Length)
            End Using
            If msOut.Length < bytaData.Length Then bytaData = msOut.ToArray()
        End Using
        lNewSize = bytaData.Length
    End Sub

    ''' <summary>
    ''' Inflates the bytes from iOffset on (iOriginalSize is the size before compression) and
    ''' returns the inflated length; the bytes before iOffset stay in front.
    ''' </summary>
    Public Function UncompressData(ByRef bytaData() As Byte, ByVal iOriginalSize As Integer, ByVal iOffset As Integer) As Long
        Using msOut As New MemoryStream(iOffset + iOriginalSize)
            msOut.Write(bytaData, 0, iOffset)
            Using dsInflate As New DeflateStream(New MemoryStream(bytaData, iOffset, bytaData.Length - iOffset), CompressionMode.Decompress)
                dsInflate.CopyTo(msOut)
            End Using
            bytaData = msOut.ToArray()
        End Using
        Return bytaData.Length - iOffset
    End Function

    ''' <summary>
    ''' CRC-32 (polynomial EDB88320) of iLength bytes from iOffset; an iLength of 0 runs to the end.
    ''' </summary>
    Public Function CRC32(ByVal bytaData() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim uiCrc As UInteger = &HFFFFFFFFUI
        If iLength = 0 Then iLength = bytaData.Length - iOffset
        For i As Integer = iOffset To iOffset + iLength - 1
            uiCrc = uiCrc Xor bytaData(i)
            For iBit As Integer = 1 To 8
                uiCrc = If((uiCrc And 1UI) <> 0, (uiCrc >> 1) Xor &HEDB88320UI, uiCrc >> 1)
            Next
        Next
        Return BitConverter.ToInt32(BitConverter.GetBytes(Not uiCrc), 0)
    End Function

    ''' <summary>
    ''' MD5 of the ASCII text as 32 lower-case hex digits.
    ''' </summary>
    Public Function MD5HashString(ByVal sData As String) As String
        Return BitConverter.ToString(MD5.Create().ComputeHash(System.Text.Encoding.ASCII.GetBytes(sData))).Replace("-", "").ToLower()
    End Function

End Class
