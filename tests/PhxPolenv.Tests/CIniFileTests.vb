Imports PhxPolenv

Public Class CIniFileTests
    <Fact>
    Public Sub IniFileKeepsOneValuePerSectionAndKey()
        ' Each run writes to a fresh temp folder, so the file starts out empty.
        Dim clsIni As New CIniFile(Path.Combine(CTestEnvironment.NewFolder(), "compare.ini"))
        clsIni.WriteValue("compareal3", "old", "a.al3")
        ' The value is stored inside double quotes; reading it back, as asserted below, drops
        ' them.
        clsIni.WriteValue("compareal3", "new", """b c.al3""")
        clsIni.WriteValue("other", "old", "x")
        ' Names ignore case, so this replaces the first value.
        clsIni.WriteValue("COMPAREAL3", "Old", "c.al3")

        Assert.Equal("c.al3", clsIni.ReadStringValue("compareal3", "old"))
        Assert.Equal("b c.al3", clsIni.ReadStringValue("compareal3", "NEW"))
        Assert.Equal("x", clsIni.ReadStringValue("other", "old"))
        ' A missing key reads back as an empty string.
        Assert.Equal("", clsIni.ReadStringValue("compareal3", "missing"))

        ' A Nothing key removes the whole section.
        clsIni.WriteValue("compareal3", Nothing, Nothing)
        Assert.Equal("", clsIni.ReadStringValue("compareal3", "new"))
        ' Removing one section leaves the other section's value in place.
        Assert.Equal("x", clsIni.ReadStringValue("other", "old"))
    End Sub
End Class
