' Adapts the shared clsDB database layer to Firebird, for both a remote server and an embedded
' engine that runs from local files. Setting DatabaseType to the embedded kind checks the engine
' files in the assembly folder and copies them into the application folder. CreateConnection
' builds the FbConnection from the inherited DataSource, DatabaseName, UserName, Password and
' CommandTimeout. DataAdapter and Parameter return Nothing until that connection exists, and
' RepairDatabase reuses its connection string. RepairDatabase and the FirebirdBackupDone handler
' share FirebirdBackupFlag to wait for each service run to produce output.
Option Strict On
Imports System.Data.Common
Imports FirebirdSql.Data.FirebirdClient
Imports FirebirdSql.Data.Services
Imports System.Reflection
Imports System.IO

Public Class clsDBFirebird
    Inherits clsDB

    ''' <summary>
    ''' Cleared before each backup or restore runs and set by FirebirdBackupDone; RepairDatabase
    ''' polls it to know the service has started reporting.
    ''' </summary>
    Private FirebirdBackupFlag As Boolean

    Public Overrides Property DatabaseType() As clsDB.enumDBType
        Get
            Return MyBase.DatabaseType
        End Get
        Set(newVal As clsDB.enumDBType)
            MyBase.DatabaseType = newVal

            ' Runs after the base setter, so the check sees the new value; the server type skips
            ' all file handling.
            If DatabaseType = clsDB.enumDBType.Firebird_Embedded Then
                'Check whether embedded server prerequisites exist.
                Dim AssemblyDir As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
                Dim ProjectDir As String = My.Application.Info.DirectoryPath
                Dim RequiredFiles As String() = {"fbembed.dll", "icudt30.dll", "icuin30.dll", _
                                                 "icuuc30.dll", "firebird.conf", "firebird.msg"}
                'Check whether all required files are in the WRDB assembly directory.
                Dim AllFilesExist As Boolean = True

                ' Stops at the first missing file; the error below then lists all six names, not
                ' only the missing ones.
                For Each RequiredFile As String In RequiredFiles
                    If Not My.Computer.FileSystem.FileExists(AssemblyDir & "\" & RequiredFile) Then
                        AllFilesExist = False

                        Exit For
                    End If
                Next

                ' The check happens before any copying, so either all six files are available to
                ' copy or nothing is copied.
                If Not AllFilesExist Then
                    Throw New DbSqlException("One or more of the following files which are required for access to Firebird embedded databases were not found in the WRDB installation folder: " & ArrayToCSV(RequiredFiles, False).Replace(",", ", ") & ". Please manually install these files before attempting to access any tables.")
                End If

                'Copy any missing files from the assembly directory to the project directory.
                For Each RequiredFile As String In RequiredFiles
                    ' Files already in the application folder are left as they are, so a copy
                    ' there is never overwritten by the assembly folder's copy.
                    If Not My.Computer.FileSystem.FileExists(ProjectDir & "\" & RequiredFile) Then
                        FileCopy(AssemblyDir & "\" & RequiredFile, ProjectDir & "\" & RequiredFile)
                    End If
                Next
            End If
        End Set
    End Property

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBFirebird
        ' CloneSelf is given a new Firebird instance, so the clone keeps this subclass and its
        ' overrides.
        CloneSelf(newDBObj)

        Return newDBObj
    End Function

    Public Overrides Function CommandBuilder(ByVal da As DbDataAdapter) As DbCommandBuilder
        ' CType throws InvalidCastException if the adapter was not made by DataAdapter below.
        Return New FbCommandBuilder(CType(da, FbDataAdapter))
    End Function

    Public Overrides Function DataAdapter(ByVal SqlString As String) As DbDataAdapter
        ' No connection means CreateConnection has not run yet.
        If Connection Is Nothing Then Return Nothing

        Return New FbDataAdapter(SqlString, CType(Me.Connection, FbConnection))
    End Function

    Public Overrides Function Parameter(ByRef Command As DbCommand, ByVal ParameterName As String, ByVal DataType As Type, Optional ByVal Size As Short = 0) As DbParameter
        If Connection Is Nothing Then Return Nothing

        Dim dbtType As FbDbType

        ' Each supported .NET type maps to one FbDbType; for example GetType(Short) gives
        ' SmallInt, while a type such as Decimal reaches Case Else and throws.
        Select Case DataType
            Case GetType(String)
                dbtType = FbDbType.VarChar
            Case GetType(Date)
                dbtType = FbDbType.TimeStamp
            Case GetType(Double)
                dbtType = FbDbType.Double
            Case GetType(Integer)
                dbtType = FbDbType.Integer
            Case GetType(Boolean)
                dbtType = FbDbType.Boolean
            Case GetType(Short)
                dbtType = FbDbType.SmallInt
            Case GetType(Byte())
                dbtType = FbDbType.Binary

            Case Else
                Throw New System.ApplicationException("Invalid type passed to Parameter")
        End Select

        Dim newParameter As FbParameter
        newParameter = CType(Command, FbCommand).CreateParameter
        With newParameter
            .ParameterName = ParameterName
            .FbDbType = dbtType

            ' A Size of zero leaves the provider's default length in place.
            If Size > 0 Then .Size = Size
            ' The parameter starts as DBNull, so the caller must set Value before executing.
            .Value = System.DBNull.Value
        End With

        Return newParameter
    End Function

    Public Overrides Sub CreateConnection()
        Try
            Dim CSB As New FbConnectionStringBuilder

            ' Server mode uses DataSource as the host and DatabaseName as the file on that
            ' host. Embedded mode ignores DatabaseName; its credentials are not checked, but an
            ' empty user name asks for trusted authentication, which the embedded engine refuses,
            ' and the backup service of RepairDatabase wants a password. Embedded attachments are
            ' not pooled: the pool's cleanup thread can hang detaching them from the engine.
            If DatabaseType = clsDB.enumDBType.Firebird Then
                CSB.ServerType = FbServerType.Default
                CSB.DataSource = DataSource
                CSB.Database = DatabaseName
                CSB.UserID = UserName
                CSB.Password = Password
            Else
                CSB.ServerType = FbServerType.Embedded
                CSB.Database = DataSource
                CSB.UserID = UserName
                CSB.Password = Password
                CSB.Pooling = False
            End If

            CSB.Dialect = 3 'Ensure SQL dialect 3, which requires strict double quoting, is used.
            ' The connect timeout reuses the command timeout value rather than a separate setting.
            CSB.ConnectionTimeout = CommandTimeout

            Connection = New FbConnection(CSB.ConnectionString)
            CSB = Nothing
        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        End Try
    End Sub

    Public Overrides Function CreateDatabase(ByRef DatabaseName As String) As Boolean
        Try
            Dim CSB As New FbConnectionStringBuilder

            If DatabaseType = clsDB.enumDBType.Firebird Then
                ' This is thrown inside the Try, so the handler below turns it into a False
                ' return, with the reason kept in LastException.
                Throw New DbSqlException("Firebird does not include a means to perform database creation on a remote server. This function is provided by the database administrator using separate tools such as IBExpert.")
            Else
                ' Embedded creation treats DataSource as the path of the new database file, as
                ' CreateConnection does.
                CSB.ServerType = FbServerType.Embedded
                CSB.Database = DataSource
                CSB.UserID = UserName
                CSB.Password = Password
            End If

            CSB.Dialect = 3 'Ensure SQL dialect 3, which requires strict double quoting, is used.
            CSB.Charset = "NONE" 'Single-byte characters, as the server's own tool gives: with UTF8 an index on a VARCHAR(255) exceeds the key size limit.
            FbConnection.CreateDatabase(CSB.ConnectionString)

            Return True
        Catch ex As Exception
            ' Callers read LastException to learn why False came back.
            LastException = ex
            Return False
        End Try
    End Function

    Private Sub FirebirdBackupDone(ByVal sender As Object, ByVal e As ServiceOutputEventArgs)
        FirebirdBackupFlag = True
    End Sub

    Public Overrides Sub RepairDatabase(Optional ByVal Interactive As Boolean = False)
        If DatabaseType = enumDBType.Firebird_Embedded Then
            Dim DataFileName As String = DataSource
            ' The backup goes beside the data file with a .bak extension; for example, proj.fdb
            ' gives proj.bak.
            Dim BackupFileName As String = Path.ChangeExtension(DataSource, ".bak")

            ' A leftover backup from an earlier run is removed first so the new backup starts from
            ' an empty file.
            If My.Computer.FileSystem.FileExists(BackupFileName) Then
                My.Computer.FileSystem.DeleteFile(BackupFileName)
            End If

            Try
                'Initiate a backup to a temporary file
                Dim Backup As FbBackup = New FbBackup
                Backup.ConnectionString = Connection.ConnectionString
                Backup.Options = FbBackupFlags.IgnoreLimbo
                Backup.Verbose = True
                ' The length of the data file is the size given for the backup file; CInt throws
                ' OverflowException for a file longer than Integer.MaxValue bytes, which the Catch
                ' wraps.
                Backup.BackupFiles.Add(New FbBackupFile(BackupFileName, CInt(FileLen(DataSource))))
                FirebirdBackupFlag = False
                AddHandler Backup.ServiceOutput, AddressOf FirebirdBackupDone
                Backup.Execute()

                ' Polls every 100 ms until the handler has received at least one line of service
                ' output.
                Do
                    System.Threading.Thread.Sleep(100)
                Loop While FirebirdBackupFlag = False

                RemoveHandler Backup.ServiceOutput, AddressOf FirebirdBackupDone
                Backup = Nothing

                'Initiate a restore from the temporary file to the original file.
                Dim Restore As FbRestore = New FbRestore
                ' The restore keeps the current connection's settings and points Database at the
                ' original file, which Create and Replace then overwrite.
                Dim CSB As New FbConnectionStringBuilder(Connection.ConnectionString)

                CSB.Database = DataFileName
                Restore.ConnectionString = CSB.ConnectionString
                Restore.Options = FbRestoreFlags.Create Or FbRestoreFlags.Replace Or FbRestoreFlags.DeactivateIndexes
                Restore.Verbose = True
                Restore.PageSize = 4096
                ' Clears all connection pools before the restore replaces the database file.
                FbConnection.ClearAllPools()
                Restore.BackupFiles.Add(New FbBackupFile(BackupFileName, CInt(FileLen(DataSource))))
                FirebirdBackupFlag = False
                AddHandler Restore.ServiceOutput, AddressOf FirebirdBackupDone
                Restore.Execute()

                Do
                    System.Threading.Thread.Sleep(100)
                Loop While FirebirdBackupFlag = False

                RemoveHandler Restore.ServiceOutput, AddressOf FirebirdBackupDone
                Restore = Nothing

                ' The backup file is deleted only after both steps succeed; on failure it stays on
                ' disk.
                My.Computer.FileSystem.DeleteFile(BackupFileName)
            Catch ex As Exception
                ' The inner exception is kept, so TimeoutMsg can add its warning when any message
                ' in the chain mentions a timeout.
                Throw New DbSqlException("Unable to compact " & DataSource, ex)
            End Try

            Return
        End If

        ' Every database type other than embedded Firebird uses the base class repair.
        MyBase.RepairDatabase(Interactive)
    End Sub
End Class
