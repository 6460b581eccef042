Imports PhxPolenv

''' <summary>
''' The composed print file (.xepdf) that CPrintAcord builds from the print engine's manifest.
''' </summary>
Public Class CPrintAcordTests
    <Fact>
    Public Sub EachComposedFileStartsWhereTheOneBeforeItEnds()
        Dim sFolder As String = CTestEnvironment.NewFolder()
        Dim sPrint As String = Path.Combine(sFolder, "print.tmp")
        Dim Form As Func(Of String, Integer, String) = Function(sName, iSize)
                                                           File.WriteAllBytes(Path.Combine(sFolder, sName), New Byte(iSize - 1) {})
                                                           Return "FORM|" & Path.Combine(sFolder, sName) & "|" & iSize & "|" & sName
                                                       End Function
        File.WriteAllLines(sPrint & ".manifest", {"LOB|AUTOP", Form("A1", 10), "LOB|CPKGE", Form("P1", 20), Form("P2", 30), Form("P3", 40)})

        Dim sComposed As String = CStr(CTestEnvironment.CallPrivate(New CPrintAcord(Nothing, 0), "GenerateCompositePDF", sPrint))

        ' "XEPDF1", the header's length, then per class a 10-byte name and a file count, and per
        ' file a 100-byte name, its offset and its size.
        Dim saEntries As New List(Of String)
        Using clsReader As New BinaryReader(File.OpenRead(sComposed))
            clsReader.ReadBytes(6)
            Dim iEnd As Integer = clsReader.ReadInt32() + 10
            While clsReader.BaseStream.Position < iEnd
                clsReader.ReadBytes(10)
                For i As Integer = 1 To clsReader.ReadInt32()
                    saEntries.Add(Text.Encoding.ASCII.GetString(clsReader.ReadBytes(100)).Trim() & "@" & clsReader.ReadInt32() & "+" & clsReader.ReadInt32())
                Next
            End While
        End Using
        ' The package's files come first, then the rest.
        Assert.Equal({"P1@0+20", "P2@20+32", "P3@52+42", "A1@94+12"}, saEntries)
    End Sub
End Class
