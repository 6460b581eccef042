''' <summary>
''' The task of CRequestBuilder.CreateDBBackupRequest (no parameters): the database server backs the
''' agency's database up into CBackupRestoreHelper's backup folder, under the name that
''' ConstructName gives it. Answers the backup file's path.
''' </summary>
Public Class CDBBackupTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim clsHelper As New CBackupRestoreHelper
        ' The database server writes the file, so it is given the full path.
        Dim sFile As String = Path.GetFullPath(Path.Combine(clsHelper.DBBackupDirectoryPath(), clsHelper.ConstructName(clsAgency.Database)))

        clsNotify.UpdateStatus("Backing up database " & clsAgency.Database)
        clsAgency.DatabaseProxy.ExecuteNonQuery("BACKUP DATABASE @Database TO DISK = @File", _
            New String() {"@Database", "@File"}, New Object() {clsAgency.Database, sFile})
        clsRequest.Results.AddString(sFile)
        clsNotify.UpdateStatus("Database " & clsAgency.Database & " backed up")
    End Sub

End Class
