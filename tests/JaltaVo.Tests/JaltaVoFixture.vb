Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports PhxLibS

''' <summary>
''' The SQL Server stand-in on a free port with a fresh agency database (db/*.sql), the shipped data
''' files made in a temp folder (the server's PolicyDataFiles) and an agency object that knows only
''' its database and its policy configuration over them.
''' </summary>
Public Class JaltaVoFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "JaltaVo.Tests." & Process.GetCurrentProcess().Id)
    Public ReadOnly Agency As CAgency
    Private ReadOnly mclsSqlServer As Process

    Public Sub New()
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Root)
        Dim clsInfo As New ProcessStartInfo("mono", String.Format("""{0}"" 0 ""{1}"" ""{2}""",
            Path.Combine(sBin, "SqlServer.exe"), Path.Combine(Root, "sql"), Path.Combine(sBin, "db")))
        clsInfo.UseShellExecute = False
        clsInfo.RedirectStandardOutput = True
        mclsSqlServer = Process.Start(clsInfo)
        Dim sPort As String = Regex.Match(mclsSqlServer.StandardOutput.ReadLine(), "listening on 127\.0\.0\.1:(\d+)").Groups(1).Value

        PhxServer.PolicyDataFiles.Make(Root)
        Dim clsDatabase As New MelviVan.CDatabase("Data Source=127.0.0.1," & sPort & ";Initial Catalog=Agency;User ID=tests;Password=tests")
        Dim clsConfig As New PHXPolicyCfg.CPolConfig(Path.Combine(Root, "Global", "Config", "CONVERSION.SDB"), "", clsDatabase)
        Agency = CType(FormatterServices.GetUninitializedObject(GetType(CAgency)), CAgency)
        SetField("mclsDBProxy", clsDatabase)
        SetField("mclsAgencyPolicyConfig", New PHXAgyPolCfg.PhxAgencyPolicyConfig(clsConfig, ""))
    End Sub

    Private Sub SetField(ByVal sName As String, ByVal oValue As Object)
        GetType(CAgency).GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Agency, oValue)
    End Sub

    ''' <summary>The first column of the first row of a query.</summary>
    Public Function Scalar(ByVal sSQL As String) As Object
        Return Agency.DatabaseProxy.ExecuteScalar(sSQL)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mclsSqlServer.HasExited Then mclsSqlServer.Kill()
        Directory.Delete(Root, True)
    End Sub

End Class

<CollectionDefinition("JaltaVo")>
Public Class JaltaVoCollection
    Implements ICollectionFixture(Of JaltaVoFixture)
End Class
