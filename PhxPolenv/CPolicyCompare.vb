' Compares two policy XSETs by converting each to AL3, writing both to temporary files and running
' an external compare program that is driven by a temporary ini file. Compare runs the steps in
' order: StoreTempAL3 for each set, reserving the output file names, CreateCompareIni, then
' ShellToPartner6Compare, which waits for the program and raises on timeout or failure. Afterwards
' the full change file is parsed into XML, or the text file is turned into HTML-like markup by
' ParseCompareFile, and the partial AL3 is read back whole. The same record definition choice
' feeds both the ini and the XML parser.
Imports System.IO
Imports System.Text
Imports TalleVo
Imports GalbeNia
Imports ZENNEZO
Imports JaltaVo

<System.CLSCompliant(False)> _
Public Class CPolicyCompare

   ''' <summary>
   ''' Agency context supplying the temp path, server directory, config path resolution, policy
   ''' configuration and database proxy used throughout the compare.
   ''' </summary>
   Private mclsAgency As PhxLibS.CAgency

   Public Sub New(ByVal clsAgency As PhxLibS.CAgency)
      mclsAgency = clsAgency
   End Sub

   ''' <summary>
   ''' Fills sCompareText with XML when bWantXML is True, otherwise with the marked-up text from
   ''' ParseCompareFile, and fills sPartialAL3 with the raw partial AL3 the program produced. Any
   ''' exception is caught: with bWantXML it becomes an ErrorCompare element, otherwise it is
   ''' swallowed and the outputs keep whatever they held, unless one was assigned before the
   ''' failure.
   ''' </summary>
   Public Sub Compare(ByVal clsOriginalXSet As CXSet, _
                           ByVal clsNewXSet As CXSet, _
                           ByRef sCompareText As String, _
                           ByRef sPartialAL3 As String, _
                           Optional ByVal bWantXML As Boolean = False)

      Const clsFnName As String = "CPolicyCompare.Compare"
      Dim clsConversion As CConversion
      Dim clsXSETToAL3 As IXSetToAL3Converter
      Dim iniFilename As String = Nothing  ' Requires initialization because it may be used in a Finally block.
      Dim origFilename As String = Nothing
      Dim updatedFilename As String = Nothing
      Dim partialFilename As String = Nothing
      Dim fullFilename As String = Nothing
      Dim textFilename As String = Nothing
      Dim clsCP As CChangeParser = Nothing
      Dim infoLOB As CLOBInfo
      Dim sLOB As String

      clsConversion = New CConversion
      clsXSETToAL3 = New CMain

      Try
         origFilename = StoreTempAL3(clsConversion, clsXSETToAL3, clsOriginalXSet)
         updatedFilename = StoreTempAL3(clsConversion, clsXSETToAL3, clsNewXSet)
         ' Output names are reserved before the ini is written because the ini must point the
         ' program at the partial, full and text files it will fill.
         partialFilename = GetTempFileName()
         fullFilename = GetTempFileName()
         textFilename = GetTempFileName()
         iniFilename = CreateCompareIni(origFilename, updatedFilename, partialFilename, fullFilename, textFilename, bWantXML)
         ShellToPartner6Compare(iniFilename)
         If bWantXML Then
            sLOB = clsOriginalXSet.LOB
            ' The lookup may return Nothing; the LOB is swapped for its base code only when one is
            ' present and non-empty.
            infoLOB = CLOBInfo.GetLOBInfo(mclsAgency.DatabaseProxy, sLOB)
            If Not infoLOB Is Nothing Then
               If infoLOB.BaseLOBCd.Length > 0 Then sLOB = infoLOB.BaseLOBCd
            End If
            ' GetRecDefFileName(True) picks ALTRECDEF.DAT, the same file CreateCompareIni wrote
            ' for this run, so the parser and the program use matching record definitions.
            clsCP = New CChangeParser(mclsAgency.PolicyConfig.getPolConfig(), GetRecDefFileName(bWantXML))
            clsCP.ParseChangeFile(fullFilename, sLOB)
            sCompareText = clsCP.XML
         Else
            sCompareText = ParseCompareFile(textFilename)
         End If
         sPartialAL3 = ReadEntireFile(partialFilename)
         ' The ini is deleted only on success; on failure it stays, so the message thrown by
         ' ShellToPartner6Compare can name it.
         TryDeleteFile(iniFilename)
      Catch e As Exception
         If bWantXML Then
            ' Escape keeps characters such as < and & in the message from breaking the XML.
            sCompareText = "<ErrorCompare>" & System.Security.SecurityElement.Escape(e.Message) & "</ErrorCompare>"
         End If
      Finally
         ' Cleanup of temporary files happens in Partner6 when the above ShellToPartner6Compare call is made.
      End Try
   End Sub

   ''' <summary>
   ''' Remove the formatting tags from the compare results, leaving plain text.
   ''' </summary>
   Public Shared Function ConvertToPlainText(ByVal sCompareText As String) As String

      Dim sText As String = sCompareText

      sText = sText.Replace("<FONT COLOR=blue>", "")
      sText = sText.Replace("<FONT COLOR=red>", "")
      sText = sText.Replace("</FONT>", "")
      sText = sText.Replace("<B>", "")
      sText = sText.Replace("</B>", "")
      ' Raw line breaks, including those AppendLine adds after each <BR>, are stripped first so
      ' that only the <BR> tags become newlines; otherwise each line would end in two breaks.
      sText = sText.Replace(vbLf, "")
      sText = sText.Replace(vbCr, "")
      sText = sText.Replace("<BR>", Environment.NewLine)
      Return sText

   End Function

   ''' <summary>
   ''' Create a temporary AL3 file given an XSET object.
   ''' </summary>
   Private Function StoreTempAL3(ByVal clsConversion As CConversion, _
                                 ByVal clsXSETToAL3 As IXSetToAL3Converter, _
                                 ByVal clsXSet As CXSet) As String

      Dim fs As Stream
      Dim sw As TextWriter
      Dim sAL3 As String
      Dim sTempFilename As String
      Dim configuration As PHXPolicyCfg.CPolConfig

      configuration = mclsAgency.PolicyConfig.getPolConfig()
      sAL3 = clsConversion.ConvertXSetToAL3(clsXSETToAL3, clsXSet, configuration, mclsAgency, "")
      ' CR-LF pairs are removed so the AL3 is written as one continuous record stream.
      sAL3 = sAL3.Replace(ControlChars.CrLf, "")
      sTempFilename = GetTempFileName()

      fs = New FileStream(sTempFilename, FileMode.Create, FileAccess.Write)
      sw = New StreamWriter(fs)
      Try
         sw.Write(sAL3)
      Finally
         ' Closing the writer flushes its buffer, so the file is complete before its path is
         ' returned and the compare program reads it.
         sw.Close()
         fs.Close()
      End Try
      Return sTempFilename
   End Function

   ''' <summary>
   ''' Create a temporary ini file needed by the Partner6 Compare program.
   ''' </summary>
   Private Function CreateCompareIni(ByVal sOriginalFile As String, _
                                     ByVal sNewFile As String, _
                                     ByVal sPartialFile As String, _
                                     ByVal sFullFile As String, _
                                     ByVal sCompareFile As String, _
                                     ByVal bAltRecDef As Boolean) As String

      Dim sIniFilename As String
      Dim CIn As CIniFile

      sIniFilename = GetTempFileName()
      Dim sRecDef As String = GetRecDefFileName(bAltRecDef)
      Dim sValDef As String = GetValDefFileName()

      CIn = New CIniFile(sIniFilename)

      With CIn
         .WriteValue("compareal3", "old", sOriginalFile)
         .WriteValue("compareal3", "new", sNewFile)
         .WriteValue("compareal3", "part", sPartialFile)
         .WriteValue("compareal3", "full", sFullFile)
         .WriteValue("compareal3", "text", sCompareFile)
         .WriteValue("compareal3", "fullappend", 0)
         .WriteValue("compareal3", "partappend", 0)
         .WriteValue("compareal3", "textappend", 0)
         .WriteValue("compareal3", "transtype", "")
         .WriteValue("compareal3", "recdef", sRecDef)
         .WriteValue("compareal3", "valdef", sValDef)
         .WriteValue("compareal3", "slimpartial", 0)
         .WriteValue("compareal3", "temp", mclsAgency.TempPath)
      End With

      Return sIniFilename
   End Function

   ''' <summary>
   ''' True selects ALTRECDEF.DAT, used for the XML path; False selects RECDEF.DAT; both are
   ''' resolved through the agency under Global\Config.
   ''' </summary>
   Private Function GetRecDefFileName(ByVal bUseAltRecDef As Boolean) As String
      Dim sRecDef As String
      If bUseAltRecDef Then
         sRecDef = mclsAgency.ResolvePath("\Global\Config\ALTRECDEF.DAT")
      Else
         sRecDef = mclsAgency.ResolvePath("\Global\Config\RECDEF.DAT")
      End If
      Return sRecDef
   End Function

   Private Function GetTempFileName() As String
      ' Every temp file is created under the agency TempPath, the same folder written as 'temp' in
      ' the ini.
      Return CPolicyUtility.GetTempFileName(mclsAgency.TempPath)
   End Function

   Private Function GetValDefFileName() As String
      Dim sValDef As String

      sValDef = mclsAgency.ResolvePath("\Global\Config\VALDEF.DAT")
      Return sValDef
   End Function

   ''' <summary>
   ''' Convert the Partner6 compare results into something visually pleasing.
   ''' </summary>
   Private Function ParseCompareFile(ByVal sCompareFile As String) As String

      Const sS_Blue As String = "<FONT COLOR=blue>"
      Const sS_Red As String = "<FONT COLOR=red>"
      Const sS_Bold As String = "<B>"
      Const sE_Font As String = "</FONT>"
      Const sE_Bold As String = "</B>"
      Const sS_BR As String = "<BR>"
      Const sSpace As Char = " "c
      Const sTo As String = "TO:"
      Const sFrom As String = "FROM:"
      Const sFor As String = "FOR:"
      Const sColon As Char = ":"c
      ' iToFromMargin and iMaxLength are passed to GetField for each record; iForMargin is the
      ' buffer length, markup included, above which a FROM: phrase is wrapped onto a second line.
      Const iToFromMargin As Integer = 48
      Const iMaxLength As Integer = 160
      Const iForMargin As Integer = 110

      Dim clsReader As CAL3Reader = New CAL3Reader
      Dim clsSB As StringBuilder = New StringBuilder
      Dim sBuffer As String
      Dim iIndex As Integer
      Dim sSecondLine As String

      clsReader.OpenFile(sCompareFile)

      If clsReader.MoveFirst Then
         Do
            ' Each record is right-trimmed and then falls into one case: empty lines pass
            ' unchanged; lines not starting with a space get their first word in blue; indented
            ' lines with TO: get a bold label and a red TO: and FROM:; indented FOR: lines pass
            ' unchanged; other indented lines get their text through the first colon in bold.
            sBuffer = clsReader.GetField(iToFromMargin, iMaxLength).TrimEnd
            sSecondLine = ""
            If sBuffer.Length = 0 Then
            ElseIf sBuffer.Chars(0) <> sSpace Then
               iIndex = sBuffer.IndexOf(sSpace)
               ' Char 0 is not a space here, so the index is either -1 or above 0; with no space
               ' the whole line is blue.
               If iIndex > 0 Then
                  sBuffer = sS_Blue & sBuffer.Substring(0, iIndex) & sE_Font & sBuffer.Substring(iIndex)
               Else
                  sBuffer = sS_Blue & sBuffer & sE_Font
               End If
            Else
               iIndex = sBuffer.IndexOf(sTo, StringComparison.CurrentCultureIgnoreCase)
               ' Example: ' Limit TO: 500   FROM: 300' finds TO: at 7 and becomes '<B> Limit
               ' </B><FONT COLOR=red>TO:</FONT> 500   FROM: 300'; the FROM: step then yields '...
               ' 500 <FONT COLOR=red>FROM:</FONT> 300'.
               If iIndex > 0 Then
                  ' iMargin is the TO: column in the unmarked line, used to indent a wrapped FROM:
                  ' line under TO:.
                  Dim iMargin As Integer = iIndex
                  sBuffer = sS_Bold & sBuffer.Substring(0, iIndex) & sE_Bold & sS_Red & sBuffer.Substring(iIndex, sTo.Length) & sE_Font & sBuffer.Substring(iIndex + sTo.Length)
                  iIndex = sBuffer.IndexOf(sFrom, StringComparison.CurrentCultureIgnoreCase)
                  If iIndex >= 0 Then
                     Dim iBack As Integer = iIndex - 1
                     ' Walks back over the spaces before FROM: and collapses them into one, so
                     ' padding from the fixed-width line does not push the text past the wrap
                     ' margin.
                     Do While iBack >= 0
                        If sBuffer.Chars(iBack) <> sSpace Then
                           sBuffer = sBuffer.Substring(0, iBack + 1) & sSpace & sS_Red & sBuffer.Substring(iIndex, sFrom.Length) & sE_Font & sBuffer.Substring(iIndex + sFrom.Length)
                           Exit Do
                        End If
                        iBack -= 1
                     Loop
                     If sBuffer.Length > iForMargin Then
                        ' Try to wrap--move the FROM: phrase to its own line.
                        iIndex = sBuffer.IndexOf(sS_Red & sFrom, StringComparison.CurrentCultureIgnoreCase)
                        If iIndex >= 0 Then
                           ' The second line is padded with iMargin spaces inside bold tags, so
                           ' FROM: lines up under TO: once the markup is removed; the first line
                           ' is cut at iIndex - 1 to drop the single space before the red tag.
                           sSecondLine = sS_Bold & New String(sSpace, iMargin) & sE_Bold & sBuffer.Substring(iIndex)
                           sBuffer = sBuffer.Substring(0, iIndex - 1)
                        End If
                     End If
                  End If
               Else
                  iIndex = sBuffer.IndexOf(sFor, StringComparison.CurrentCultureIgnoreCase)
                  If iIndex >= 0 Then
                     ' Do not process this line. We let conversion 15 re-sort the data.
                  Else
                     iIndex = sBuffer.IndexOf(sColon)
                     If iIndex >= 0 Then
                        ' Bolds the label through its colon, e.g. ' Premium: 100' becomes '<B>
                        ' Premium:</B> 100'.
                        sBuffer = sS_Bold & sBuffer.Substring(0, iIndex + 1) & sE_Bold & sBuffer.Substring(iIndex + 1)
                     End If
                  End If
               End If
            End If
            clsSB.Append(sBuffer)
            clsSB.AppendLine(sS_BR)

            ' A wrapped FROM: line is emitted right after its first line, with its own <BR>.
            If Not String.IsNullOrEmpty(sSecondLine) Then
               clsSB.Append(sSecondLine)
               clsSB.AppendLine(sS_BR)
            End If
         Loop While clsReader.MoveNext
      End If

      Return clsSB.ToString

   End Function

   ''' <summary>
   ''' Small function to read an entire file into memory in one shot.
   ''' </summary>
   Private Function ReadEntireFile(ByVal sFile As String) As String

      ' Both streams are closed in Finally, so the file handle is released even if reading throws;
      ' the text is returned as read, with no trimming.
      Dim fsFile As New FileStream(sFile, FileMode.Open, FileAccess.Read)
      Dim srFile As New StreamReader(fsFile)
      Try
         Return srFile.ReadToEnd()
      Finally
         srFile.Close()
         fsFile.Close()
      End Try

   End Function

   ''' <summary>
   ''' Execute the Partner6 compare program via a shell call. After compare runs, it creates xml file(s) for
   ''' conversion 15 to parse and format the compare information.
   ''' </summary>
   Private Sub ShellToPartner6Compare(ByVal sIniFile As String)

      Dim siCompare As ProcessStartInfo = New ProcessStartInfo
      Dim processCompare As Process

      ' Starts the CompareShell.exe
      siCompare.FileName = Path.Combine(mclsAgency.ServerDirectory, "CompareShell.exe")
      ' The quotes let an ini path containing spaces reach the program as one argument.
      siCompare.Arguments = """" & sIniFile & """"
      If Not File.Exists(siCompare.FileName) Then
         Throw New FileNotFoundException(String.Format("The program '{0}' does not exist.", siCompare.FileName))
      End If
      processCompare = Process.Start(siCompare)

      ' Waits at most 10 seconds; on timeout the process is killed before raising, so it does not
      ' keep running against the temp files.
      If Not processCompare.WaitForExit(10000) Then
         processCompare.Kill()
         Throw New ApplicationException("Policy comparison did not complete because the compare program timed out.")
      End If
      If processCompare.ExitCode <> 0 Then
         Dim ix As Integer
         Dim iLast As Integer
         Dim sError As String

         ' On a non-zero exit the ini is read back for an ErrMes= line; Substring(7) drops that
         ' seven-character key, and the first such line wins.
         Dim contents() As String = File.ReadAllLines(sIniFile)
         ix = 0
         iLast = contents.Length - 1
         sError = ""
         For ix = 0 To iLast
            If contents(ix).StartsWith("ErrMes=") Then
               sError = contents(ix).Substring(7)
               Exit For
            End If
         Next ix

         If sError = "" Then
            Throw New ApplicationException(String.Format("Policy comparison failed. Error details may be contained in the file '{0}'.", sIniFile))
         Else
            Throw New ApplicationException(String.Format("Policy comparison failed with the following error: '{0}'.", sError))
         End If
      End If
   End Sub

   Private Function TryDeleteFile(ByVal sFile As String) As Boolean
      ' Nothing and any delete failure both yield False, so callers never see an exception from
      ' this method.
      If sFile Is Nothing Then Return False
      Try
         File.Delete(sFile)
      Catch
         Return False
      End Try
      Return True
   End Function
End Class
