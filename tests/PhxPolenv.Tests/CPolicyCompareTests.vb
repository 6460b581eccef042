Imports PhxPolenv

''' <summary>
''' The compare job as CPolicyCompare drives it once both versions are AL3 text: its ini, the
''' CompareShell program and the formatting of the program's text report.
''' </summary>
Public Class CPolicyCompareTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own server folder, record
    ''' definitions and CPolicyCompare.
    ''' </summary>
    Private ReadOnly msServer As String
    Private ReadOnly mclsCompare As CPolicyCompare

    Public Sub New()
        msServer = CTestEnvironment.NewFolder()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CompareShell.exe"), Path.Combine(msServer, "CompareShell.exe"))
        Dim clsAgency As PhxLibS.CAgency = CTestEnvironment.AgencyWithServerDirectory(msServer)
        Directory.CreateDirectory(Path.Combine(msServer, "Global", "Config"))
        ' RECDEF.DAT describes the groups the compare reports on: 5VEH with key field VEHICLE ID
        ' and field VEHICLE YEAR, and 5DRV with field NAME; each group's 00000 line gives its
        ' display name.
        File.WriteAllLines(clsAgency.ResolvePath("\Global\Config\RECDEF.DAT"), {
            RecDef("5VEH", "00000", False, 0, 0, "VEHICLE"),
            RecDef("5VEH", "01000", True, 8, 5, "VEHICLE ID"),
            RecDef("5VEH", "02000", False, 14, 4, "VEHICLE YEAR"),
            RecDef("5DRV", "00000", False, 0, 0, "DRIVER"),
            RecDef("5DRV", "01000", False, 14, 10, "NAME")})
        mclsCompare = New CPolicyCompare(clsAgency)
    End Sub

    Private Shared Function RecDef(ByVal sGroup As String, ByVal sSeq As String, ByVal bKey As Boolean, ByVal iStart As Integer, ByVal iLength As Integer, ByVal sName As String) As String
        ' Builds one fixed-width definition line; RecDef("5VEH", "01000", True, 8, 5, "VEHICLE
        ' ID") gives "000015VEH01000     K   008005 VEHICLE ID", with start and length zero-padded
        ' to three digits.
        Return "00001" & sGroup & sSeq & Space(5) & If(bKey, "K", " ") & Space(3) & iStart.ToString("000") & iLength.ToString("000") & " " & sName
    End Function

    Private Shared Function Group(ByVal sName As String, ByVal sBody As String) As String
        ' The three-digit length counts the 4-character name and the 3 length digits along with
        ' the body, so a 16-character body gives "5VEH023" followed by the body.
        Return sName & (7 + sBody.Length).ToString("000") & sBody
    End Function

    Private Function WriteAL3(ByVal ParamArray sGroups() As String) As String
        Dim sFile As String = Path.Combine(CTestEnvironment.NewFolder(), "policy.al3")
        File.WriteAllText(sFile, String.Concat(sGroups))
        Return sFile
    End Function

    Private Function RunCompare(ByVal sOld As String, ByVal sNew As String, ByRef sPartial As String) As String
        Dim sFolder As String = CTestEnvironment.NewFolder()
        sPartial = Path.Combine(sFolder, "part")
        Dim sText As String = Path.Combine(sFolder, "text")
        ' The private steps run in order: CreateCompareIni writes the job's ini and returns its
        ' path, ShellToPartner6Compare runs the program on that ini, and ParseCompareFile turns
        ' the text output into the HTML report.
        Dim sIni As String = CStr(CTestEnvironment.CallPrivate(mclsCompare, "CreateCompareIni", sOld, sNew, sPartial, Path.Combine(sFolder, "full"), sText, False))
        CTestEnvironment.CallPrivate(mclsCompare, "ShellToPartner6Compare", sIni)
        Return CStr(CTestEnvironment.CallPrivate(mclsCompare, "ParseCompareFile", sText))
    End Function

    <Fact>
    Public Sub ComparesTwoPolicyVersionsGroupByGroup()
        Dim sPolicy As String = Group("5BPI", "1POL1234   HOME  ")
        Dim sOld As String = WriteAL3(sPolicy, Group("5VEH", "1V001 2019TOYOTA"), Group("5VEH", "1V002 2015HONDA "))
        Dim sNew As String = WriteAL3(sPolicy, Group("5VEH", "1V001 2020TOYOTA"), Group("5DRV", "1D001 SMITH JOHN"))
        Dim sPartial As String = Nothing

        Dim sReport As String = RunCompare(sOld, sNew, sPartial)

        ' Field starts are 1-based and count the group header: in "5VEH0231V001 2020TOYOTA", start
        ' 8 with length 5 is 1V001, and start 14 with length 4 is 2020.
        Assert.Contains("<FONT COLOR=blue>CHANGED</FONT> VEHICLE:  VEHICLE ID FOR: 1V001<BR>", sReport)
        Assert.Contains("<B>   VEHICLE YEAR </B><FONT COLOR=red>TO:</FONT> 2020 <FONT COLOR=red>FROM:</FONT> 2019<BR>", sReport)
        Assert.Contains("<B>   NAME:</B> SMITH JOHN<BR>", sReport)
        ' ConvertToPlainText drops the markup, turns each <BR> into a line break and leaves one
        ' trailing break.
        Assert.Equal(String.Join(Environment.NewLine, {
            "CHANGED VEHICLE:  VEHICLE ID FOR: 1V001",
            "   VEHICLE YEAR TO: 2020 FROM: 2019",
            "ADDED DRIVER:",
            "   NAME: SMITH JOHN",
            "DELETED VEHICLE: FOR: 1V002", ""}), CPolicyCompare.ConvertToPlainText(sReport))
        ' The partial image keeps the policy record and the added or changed groups.
        Assert.Equal(sPolicy & Group("5VEH", "1V001 2020TOYOTA") & Group("5DRV", "1D001 SMITH JOHN"), File.ReadAllText(sPartial))
    End Sub

    <Fact>
    Public Sub FailedCompareReportsTheProgramsMessage()
        Dim sMissing As String = Path.Combine(CTestEnvironment.NewFolder(), "missing.al3")
        Dim sNew As String = WriteAL3(Group("5BPI", "1POL1234   HOME  "))

        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() RunCompare(sMissing, sNew, Nothing))

        ' The program's own message is quoted inside the ApplicationException text.
        Assert.Equal("Policy comparison failed with the following error: 'The AL3 file '" & sMissing & "' does not exist.'.", ex.Message)
    End Sub
End Class
