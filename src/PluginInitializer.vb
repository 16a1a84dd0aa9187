' Drives plugin startup. Initialize reads gateway credentials through the host COM objects on the
' calling thread, then starts a worker thread. The worker, guarded by a named system-wide mutex,
' moves the dashboard to the site, updates the schema, registers a plugin user if none is stored,
' checks for a restored database and synchronizes transactions. The dashboard is the only channel
' for results: progress, early exits, completion and error text all go to it.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports ReconciliationPluginBase
Imports ReconciliationPluginUI.Initialization.WebContracts
Public Class PluginInitializer

    Private Const Re7ReconciliationPluginSync As String = "re7_reconciliation_plugin_sync"
    Private ReadOnly _dashboard As Dashboard
    Private ReadOnly _sc As Blackbaud.PIA.RE7.BBInterfaces.IBBSessionContext
    Private ReadOnly _regRoot As String
    Private ReadOnly _databaseRestoreVerifier As DatabaseRestoreVerifier
    Private ReadOnly _gatewayInformation As New BlackbaudGatewayInformation
    Private _mutex As Mutex

    Public Sub New(ByVal dashboard As Dashboard, ByVal sc As Blackbaud.PIA.RE7.BBInterfaces.IBBSessionContext, ByVal databaseRestoreVerifier As DatabaseRestoreVerifier)
        _dashboard = dashboard
        _sc = sc
        _databaseRestoreVerifier = databaseRestoreVerifier
        _regRoot = _sc.RegRoot
        Try
            ' Opens the mutex if another process already created it, otherwise creates it unowned;
            ' ownership is only taken later, in WorkerThread.
            _mutex = Mutex.OpenExisting(Re7ReconciliationPluginSync, System.Security.AccessControl.MutexRights.FullControl)
        Catch ex As WaitHandleCannotBeOpenedException
            _mutex = New Mutex(False, Re7ReconciliationPluginSync)
        End Try
    End Sub

    Public Sub Initialize()
        _dashboard.Busy("Initializing", 0)
        ' Credentials are filled in before the worker starts, so the worker reads
        ' _gatewayInformation only after it is set.
        GetBbmsCredentialsFromCom()

        Dim dbThread As Thread = New Thread(AddressOf WorkerThread)
        dbThread.Start()
    End Sub

    Private Sub GetBbmsCredentialsFromCom()
        Dim commonCode = New Blackbaud.PIA.RE7.RELibB.CCommonCodeClass
        commonCode.Init(_sc)
        Dim genInfo = New Blackbaud.PIA.RE7.RELibB.CGenInfoClass
        ' Passes a bypass context built with the encrypt flag; Init, the IBBBBPS Init and Load run
        ' in this order before Fields is read.
        genInfo.Init(commonCode.GetBypassContext(Blackbaud.PIA.RE7.BBInterfaces.BYPASS_FLAG.BF_ENCRYPT, "DateSerial"))
        CType(genInfo, Blackbaud.PIA.RE7.BBInterfaces.IBBBBPS).Init()
        genInfo.Load()

        _gatewayInformation.Password = genInfo.Fields(Blackbaud.PIA.RE7.RELibB.EGENINFOFields.EGENINFO_BB_MERCH_SERVICE_PWD)
        _gatewayInformation.UserName = genInfo.Fields(Blackbaud.PIA.RE7.RELibB.EGENINFOFields.EGENINFO_BB_MERCH_SERVICE_USERNAME)
        _gatewayInformation.ReDatabaseSerialNumber = genInfo.Fields(Blackbaud.PIA.RE7.RELibB.EGENINFOFields.EGENINFO_SERIAL_NUMBER)
    End Sub

    Private Sub WorkerThread()
        ' WaitOne(0) does not block: if another thread or process holds the mutex, this run ends
        ' at once without touching the dashboard, and nothing is released. Once it is acquired,
        ' every Return below still passes through Finally, so the mutex is always released.
        If _mutex.WaitOne(0) Then
            Try
                Thread.Sleep(500)

                If (Not _dashboard.GoToReconciliationSite()) Then
                    Return
                End If

                Dim updateProgress = New ProgressUpdater(_dashboard)

                Dim databaseAccess = New ReDataBaseAccess(_regRoot)
                Dim context = New PluginContext(databaseAccess)

                ' An empty gateway user name sends the dashboard to the marketing page before any
                ' schema change is made.
                If String.IsNullOrEmpty(_gatewayInformation.UserName) Then
                    _dashboard.GoToMarketing()
                    Return
                End If

                ' BeginJob sizes add up to 100, so the schema update covers 0 to 10 percent and
                ' synchronization covers 10 to 100.
                updateProgress.BeginJob("Updating schema.", 10)
                Dim schemaRevisions = New Revisions(databaseAccess, updateProgress)
                schemaRevisions.RunLatestRevisions()

                CreateSitePluginUser(context.DatabaseInformation, databaseAccess)

                ' Runs after the plugin user exists; a restored database stops the run with a
                ' disconnected state instead of synchronizing.
                If (_databaseRestoreVerifier.VerifyDatabaseRestored()) Then
                    _dashboard.DatabaseDisconnected()
                    Return
                End If

                updateProgress.BeginJob("Synchronizing transactions.", 90)

                Dim synchronizer = New TransactionSynchronizer(context.DatabaseInformation, databaseAccess, updateProgress, _gatewayInformation)
                synchronizer.Update()
                _dashboard.SetAuthorizeForPage(synchronizer.GetAuthorizationToken())
                _dashboard.Completed()
            Catch ex As Exception
                LogToEventLog(ex)
                _dashboard.Error(ex.Message)
            Finally
                _mutex.ReleaseMutex()
            End Try
        End If
    End Sub

    Private Shared Sub LogToEventLog(ByVal failure As Exception)
        Try
            ' Creating a source can itself fail, for example without administrator rights; the
            ' outer Catch swallows that, so logging never replaces the original error.
            If Not EventLog.SourceExists("Reconciliation Plugin") Then
                EventLog.CreateEventSource("Reconciliation Plugin", "Application")
            End If

            Dim currentException = failure
            Dim builder = New StringBuilder

            ' Walks the InnerException chain from outermost to innermost, appending each level, and
            ' writes the whole chain as one entry.
            While (Not currentException Is Nothing)
                builder.AppendLine(currentException.ToString())
                currentException = currentException.InnerException
            End While

            EventLog.WriteEntry("Reconciliation Plugin", builder.ToString(), EventLogEntryType.Error)
        Catch ex As Exception
            ' Ignore logging exceptions.
        End Try
    End Sub

    Private Shared Sub CreateSitePluginUser(ByVal dbInformation As DatabaseInformation, ByVal databaseAccess As ReDataBaseAccess)
        ' Only runs when no plugin user is stored. The name is a GUID with its dashes removed (32
        ' hex characters), and the password is the full 36-character GUID text.
        If String.IsNullOrEmpty(dbInformation.PluginUserName) Then
            Dim userName = Guid.NewGuid.ToString.Replace("-", "")
            Dim password = Guid.NewGuid.ToString

            Dim service = New ReconciliationServicePlugin()
            Try
                ' Remote registration happens first, and dbInformation is updated only after the
                ' database write succeeds. A failure in either step leaves it empty, so the next
                ' run generates a fresh pair.
                service.Register(userName, password, dbInformation.TenantId, dbInformation.DatabaseId)
                UpdateDatabaseUserNameAndPassword(userName, password, databaseAccess)

                dbInformation.PluginUserName = userName
                dbInformation.PluginPassword = password
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    Private Shared Sub UpdateDatabaseUserNameAndPassword(ByVal userName As String, ByVal password As String, ByVal databaseAccess As ReDataBaseAccess)
        ' No WHERE clause: the table holds the single row inserted by schema revision 0. The
        ' password is stored encrypted here, while dbInformation keeps the plain text in memory.
        Dim command = databaseAccess.CreateSqlCommand("UPDATE dbo.Recon_GiftEventsVersion set PluginUserName = @user, PluginPassword= @password")
        command.Parameters.AddWithValue("@user", userName)
        command.Parameters.AddWithValue("@password", StringCipher.Encrypt(password, StringCipher.Password()))
        command.ExecuteNonQuery()
    End Sub
End Class
