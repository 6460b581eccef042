Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports PhxLibS
Imports Xunit

''' <summary>
''' One agency mounted without a database: the server settings in a private Mono registry, the
''' environment key pair (made by CDBSecure and removed at the end when the machine has none) and a
''' credential file written with its public key.
''' </summary>
Public Class AgencyFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "PhxLibS.Tests." & Process.GetCurrentProcess().Id)
    Public ReadOnly Agency As CAgency

    Public Sub New()
        Dim sCredentials As String = Path.Combine(Root, "cred")
        Directory.CreateDirectory(sCredentials)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Using clsKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\VELTEVIK\PartnerXEServer\Install")
            clsKey.SetValue("DatabaseCredentialsFolder", sCredentials)
            clsKey.SetValue("ServerCheckDBVersion", "0")
        End Using

        ' A key pair the machine already holds is used as it is, never replaced; one made here stays,
        ' as the server's start leaves it, since other test runs on the machine may share it.
        If Not CDBSecure.CheckEnvironmentKeyPair("") Then CDBSecure.GenerateEnvironmentKeyPair()
        CDBSecure.ExportEnvironmentKeyPairToFile(Path.Combine(Root, "key.blob"))
        Using clsRSA As New RSACryptoServiceProvider
            clsRSA.ImportCspBlob(File.ReadAllBytes(Path.Combine(Root, "key.blob")))
            File.WriteAllBytes(Path.Combine(sCredentials, "127.0.0.1.AGY.cred"), _
                clsRSA.Encrypt(Text.Encoding.ASCII.GetBytes("ZZZuser|Secret#1"), False))
        End Using

        Agency = New CAgency(1, "Test", "", "", "127.0.0.1", "AGY", 1, 1, Root, Nothing, Nothing, "UTC")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class

<CollectionDefinition("Agency")>
Public Class AgencyCollection
    Implements ICollectionFixture(Of AgencyFixture)
End Class

Friend Module TestRequests

    ''' <summary>A request method: the state string, then one typed param per value.</summary>
    Friend Function Request(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As CPhxMethod
        Dim clsMethod As New CPhxMethod(iObjType, iMethod)
        Dim clsParam As New CPhxParam
        clsParam.SerializeStringParam("")
        clsMethod.AddParam(clsParam)
        For Each oValue As Object In oaValues
            clsParam = New CPhxParam
            If TypeOf oValue Is String Then
                clsParam.SerializeStringParam(CStr(oValue))
            ElseIf TypeOf oValue Is Integer Then
                clsParam.SerializeIntegerParam(CInt(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsParam.SerializeBooleanParam(CBool(oValue))
            Else
                clsParam.SerializeBinaryParam(oValue)
            End If
            clsMethod.AddParam(clsParam)
        Next
        Return clsMethod
    End Function

End Module
