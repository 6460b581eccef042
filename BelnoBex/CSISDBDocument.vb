' Adds raw byte contents to the metadata it inherits. Contents come from a file through ImportFile
' or from the setter, and ExportFile writes them into a folder.
Imports System.IO

Public Class CSISDBDocument : Inherits CSISDBDocumentInfo

  Private mbytaContents As Byte()

  Public Sub New()
    MyBase.New()
  End Sub

  Public Property Contents() As Byte()
    Get
      Return mbytaContents
    End Get
    Set(ByVal byta As Byte())
      mbytaContents = byta
    End Set
  End Property

  Public Sub ImportFile(ByVal sPath As String)
    mbytaContents = File.ReadAllBytes(sPath)
  End Sub

  Public Sub ExportFile(ByVal sPath As String, Optional ByVal sFileName As String = Nothing)
    If mbytaContents Is Nothing Then Throw New InvalidOperationException( _
        "CSISDBDocument cannot export the document because the document is not loaded.")

    Dim sActualFileName As String

    ' Only the stored FileName is confined to the folder; an explicit sFileName is combined
    ' without that check.
    If sFileName Is Nothing Then
      sActualFileName = CombineWithinFolder(sPath, MyBase.FileName)
    Else
      sActualFileName = Path.Combine(sPath, sFileName)
    End If

    File.WriteAllBytes(sActualFileName, mbytaContents)
  End Sub

  ''' <summary>
  ''' Folder "C:\out" with name "..\x.txt" resolves to "C:\x.txt", which does not start with
  ''' "C:\out\", so it throws. Appending the separator keeps "C:\outside\x" from passing as inside
  ''' "C:\out". A rooted name replaces the folder in Path.Combine, so the check rejects it as well.
  ''' An empty folder means the current directory.
  ''' </summary>
  Private Shared Function CombineWithinFolder(ByVal sFolder As String, ByVal sName As String) As String
    Dim sCombined As String = Path.Combine(sFolder, sName)
    Dim sBase As String = Path.GetFullPath(If(sFolder.Length = 0, ".", sFolder))
    If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
    If Not Path.GetFullPath(sCombined).StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
      Throw New InvalidOperationException( _
          "CSISDBDocument cannot export the document because its file name does not resolve to a location inside the export folder.")
    End If
    Return sCombined
  End Function

End Class
