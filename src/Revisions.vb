' Versioned schema setup for the reconciliation tables. Each entry in _updates runs once, in
' order, and its index is stored as DatabaseSchema in the single version row. _statics run on
' every call to redefine the gift trigger. RunLatestRevisions creates the version table on a new
' database, applies the revisions after the stored index while reporting progress, then runs the
' statics.
Imports System.Data.SqlClient
Friend Class Revisions
    Private ReadOnly _updates() As String
    Private ReadOnly _statics() As String
    Private ReadOnly _databaseAccess As ReDataBaseAccess
    Private ReadOnly _progressUpdater As ProgressUpdater

    Public Sub New(ByVal databaseAccess As ReDataBaseAccess, ByVal progressUpdater As ProgressUpdater)
        ' Entries may only be appended, because the stored index refers to positions here;
        ' reordering would skip or repeat revisions on existing databases. Revision 0 creates the
        ' version table with one row whose DatabaseSchema is 0, marking itself done. Revision 4
        ' drops the primary key by looking up its generated name. That drop comes before the
        ' clustered index in revision 7 and the Id column drop in revision 8.
        _updates = {"CREATE TABLE dbo.Recon_GiftEventsVersion (CurrentVersion int, VersionToUpload int, DatabaseDate datetime NULL, LastUpdate datetime NULL, UpdaterVersion int, DatabaseSchema int, TenantId UniqueIdentifier, PluginUserName nvarchar(128), PluginPassword nvarchar(128), DatabaseId nvarchar(128) );DECLARE @SN nvarchar(max);select @SN = SERIAL_NUMBER from dbo.GENERAL_INFORMATION;INSERT INTO dbo.Recon_GiftEventsVersion (CurrentVersion, VersionToUpload, LastUpdate, UpdaterVersion, DatabaseSchema, TenantId, DatabaseId) VALUES (0,0,null, 0, 0, NEWID(), @SN);",
             "CREATE TABLE dbo.Recon_GiftEvents (Id int NOT NULL IDENTITY PRIMARY KEY,GiftId int NOT NULL,Operation int,[Date] datetime,GiftEventVersion int,GiftData nvarchar(max));", _
             "CREATE TABLE dbo.Recon_GiftProcessing (Id int,TransactionId nvarchar(128),[Status] int,ProcessDate datetime);", _
             "CREATE TRIGGER dbo.Gift_Recon_GiftEvents_IUD ON dbo.GIFT FOR INSERT, UPDATE, DELETE AS BEGIN set nocount on; END", _
             "declare @name nvarchar(max); SELECT @name = name FROM sysobjects WHERE xtype = 'PK'AND parent_obj = OBJECT_ID('dbo.recon_giftevents'); declare @SQL nvarchar(max) set @SQL= 'ALTER TABLE dbo.recon_giftevents drop constraint [' + @name + ']'; exec (@sql);",
             "alter table dbo.Recon_GiftEvents alter column [Date] datetime not null;", _
             "alter table dbo.Recon_GiftEvents alter column [GiftEventVersion] int not null;", _
             "create clustered index CI_EVENTVERSION_DATE ON dbo.Recon_GiftEvents (GiftEventVersion,[Date])", _
             "alter table dbo.Recon_GiftEvents drop column [Id]"}
        ' Revision 3 creates the trigger with an empty body, and all revisions run before statics,
        ' so this ALTER always has a trigger to alter. Each GIFT change with TYPE 1, 2, 3 or 31
        ' writes event rows stamped with CurrentVersion, one shared time and a fresh NEWID as
        ' GiftData. The operation codes are 0 for an insert with PAYMENT_TYPE 4 or 6, and 1 for an
        ' update to 4 from 4 or 6. Code 2 is a delete from 4 or 6, 3 an update from 4 or 6 to
        ' anything but 4, and 4 an update to 4 from any other type.
        _statics = {"ALTER TRIGGER dbo.Gift_Recon_GiftEvents_IUD ON dbo.GIFT FOR INSERT ,UPDATE ,DELETE AS BEGIN " + _
                    vbTab + "set nocount on; " + _
                    vbTab + "DECLARE @GiftEventVersion AS Integer; " + _
                    vbTab + "SELECT @GiftEventVersion = CurrentVersion FROM dbo.Recon_GiftEventsVersion; " + _
                    vbTab + "DECLARE @Date AS DateTime; " + _
                    vbTab + "SET @Date = GETDATE(); " + _
                    vbTab + "INSERT INTO dbo.Recon_GiftEvents ( GiftId, Operation, GiftEventVersion, GiftData, [Date] ) " + _
                    vbTab + "SELECT Id, Operation, @GiftEventVersion, NEWID(), @Date FROM ( " + _
                    vbTab + vbTab + "SELECT inserted.ID Id, 0  Operation " + _
                    vbTab + vbTab + vbTab + "FROM inserted left outer join deleted on inserted.Id = deleted.ID " + _
                    vbTab + vbTab + vbTab + "WHERE deleted.ID is NULL AND inserted.PAYMENT_TYPE in (4,6) AND inserted.[TYPE] IN (1,2,3,31) " + _
                    vbTab + vbTab + "UNION ALL " + _
                    vbTab + vbTab + "SELECT inserted.ID Id, 1 Operation " + _
                    vbTab + vbTab + vbTab + "FROM inserted inner join deleted on inserted.ID = deleted.ID " + _
                    vbTab + vbTab + vbTab + "WHERE inserted.PAYMENT_TYPE = 4 AND deleted.PAYMENT_TYPE IN (4,6) " + _
                    vbTab + vbTab + vbTab + "AND inserted.[TYPE] IN (1,2,3,31) " + _
                    vbTab + vbTab + "UNION ALL " + _
                    vbTab + vbTab + "SELECT deleted.ID Id, 2 Operation " + _
                    vbTab + vbTab + vbTab + "FROM deleted left outer join inserted on inserted.ID = deleted.ID " + _
                    vbTab + vbTab + vbTab + "WHERE inserted.ID is NULL AND deleted.PAYMENT_TYPE in (4,6) AND deleted.[TYPE] IN (1,2,3,31) " + _
                    vbTab + vbTab + "UNION ALL " + _
                    vbTab + vbTab + "SELECT inserted.ID Id, 3 Operation  " + _
                    vbTab + vbTab + vbTab + "FROM inserted inner join deleted on inserted.ID = deleted.ID " + _
                    vbTab + vbTab + vbTab + "WHERE inserted.PAYMENT_TYPE <> 4 AND deleted.PAYMENT_TYPE in (4,6) " + _
                    vbTab + vbTab + vbTab + "AND inserted.[TYPE] IN (1,2,3,31) " + _
                    vbTab + vbTab + "UNION ALL " + _
                    vbTab + vbTab + "SELECT inserted.ID Id, 4 Operation  " + _
                    vbTab + vbTab + vbTab + "FROM inserted inner join deleted on inserted.ID = deleted.ID " + _
                    vbTab + vbTab + vbTab + "WHERE inserted.PAYMENT_TYPE = 4 AND deleted.PAYMENT_TYPE <> 4 AND deleted.PAYMENT_TYPE <> 6" + _
                    vbTab + vbTab + vbTab + "AND inserted.[TYPE] IN (1,2,3,31) " + _
                    vbTab + ") as EVENTS; " + _
                    "END "}

        _databaseAccess = databaseAccess
        _progressUpdater = progressUpdater
    End Sub

    Public Sub RunLatestRevisions()
        If IsNewDatabase() Then
            FirstInitialization()
        End If

        UpdateDatabase()
    End Sub

    Private Sub UpdateDatabase()
        Dim current = GetCurrentVersion()
        ' With 9 revisions and current 0, updates is 8 and the loop reports 12.5, 25 and so on up
        ' to 100 percent. When current is already 8, the loop body never runs, so the zero divisor
        ' is never used.
        Dim updates = _updates.Length - current - 1
        For index = current + 1 To _updates.Length - 1
            ExecuteRevision(index)

            ' The version is stored after each revision, so a failing revision throws before its
            ' index is recorded and is retried on the next run.
            UpdateVersion(index)

            _progressUpdater.ProgressJob((index - current) * 100 / updates)
        Next

        ' Statics run even when no revision was pending.
        UpdateStatics()
    End Sub

    Private Sub UpdateStatics()
        For Each revision In _statics
            _databaseAccess.ExecuteNonQuery(revision, 60)
        Next
    End Sub

    Private Sub UpdateVersion(ByVal index As Integer)
        Dim command = _databaseAccess.CreateSqlCommand("UPDATE dbo.Recon_GiftEventsVersion SET DatabaseSchema = @Id")
        command.Parameters.AddWithValue("@Id", index)
        command.ExecuteNonQuery()
    End Sub

    Private Function GetCurrentVersion() As Integer
        Return CInt(_databaseAccess.ExecuteScalar("SELECT DatabaseSchema FROM dbo.Recon_GiftEventsVersion"))
    End Function

    Private Sub FirstInitialization()
        ' Only revision 0 runs here; UpdateDatabase then reads DatabaseSchema 0 from the row it
        ' inserted and continues from revision 1.
        ExecuteRevision(0)
    End Sub

    Private Sub ExecuteRevision(ByVal index As Integer)
        _databaseAccess.ExecuteNonQuery(_updates(index), 60)
    End Sub

    Public Function IsNewDatabase() As Boolean
        Return DoesEventsVersionTableExist() = 0
    End Function

    Private Function DoesEventsVersionTableExist() As Integer
        ' OBJECT_ID yields NULL when no user table of that name exists, so the query returns 0 for
        ' a new database and 1 otherwise.
        Return CInt(_databaseAccess.ExecuteScalar("IF OBJECT_ID (N'Recon_GiftEventsVersion', N'U') IS NOT NULL SELECT 1 AS res ELSE SELECT 0 AS res;"))
    End Function
End Class
