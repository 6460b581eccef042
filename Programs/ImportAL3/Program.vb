Imports PhxPolenv

''' <summary>
''' ImportAL3.exe, which 009 CPolicy.LaunchImportAL3PolicyFile runs from the server's folder: imports
''' the policies of an AL3 file (or a zip of AL3 files) through the policy engine's file import
''' (CPolicy.ImportAL3PolicyFile: each policy through the IImportLogic of its kind, CPolicyImportLogic,
''' CCommissionImportLogic or CCompanyMessageImportLogic, and the policy save), which archives the file
''' or moves it to the error folder.
'''   usage: ImportAL3.exe -file "F" -agencyid N ... (CImportRun)
''' </summary>
Module Program

    Function Main(ByVal saArgs() As String) As Integer
        Return CImportRun.Main(saArgs, AddressOf Import)
    End Function

    Private Function Import(ByVal clsRun As CImportRun) As enumImportAL3PolicyFileResults
        With clsRun
            Return New CPolicy(.Agency, .EmployeeID).ImportAL3PolicyFile(.File, .GroupProfileID, clsRun, Nothing, .ParentActivityID, _
                .ArchiveFolder, .ErrorFolder, .EntityID, .BranchID, .ActivityStatus, .IsDownload)
        End With
    End Function

End Module
