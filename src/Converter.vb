' Loads one worksheet of an Excel workbook into a newly created SQL Server table, driven by
' command-line arguments. Main allows a single running instance through a named mutex, checks the
' arguments and hands the work to ExportExceltoSQL. That function reads the workbook into a
' DataSet, picks the sheet, drops and recreates the target table with columns named from the
' sheet's first row, and then bulk-copies the remaining rows. The outcome is reported through
' process exit codes and through an INI status file in the application directory, which writeINI
' fills in.
Imports System.Threading
Imports System.IO
Imports System.Reflection
Imports ExcelDataReader
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient

Module Converter
    Private mutex As Mutex
    Private ReadOnly appname As String = "Excel_SQL_Converter"
    Private ReadOnly IniName As String = "ESC_status.ini"
    ''' <summary>
    ''' Messages are picked by index, so reordering this array changes which text each check
    ''' reports.
    ''' </summary>
    Private ReadOnly log_msg() As String = {"Appliation already running",
                            "Product Name is empty",
                            "Database Name is empty",
                            "Migration Table Name is empty",
                            "Excel Path is empty",
                            "Sheet Name is empty",
                            "Invalid Command line ARGS",
                            "Excel DataSet is empty",
                            "Excel File Not Found"}
    ''' <summary>
    ''' Main entry point
    ''' </summary>
    Sub Main()
        Dim IsOnlyInstance As Boolean
        ' The mutex is created already owned, and IsOnlyInstance comes back False when another
        ' process holds the same name. The module field keeps the reference for the life of the
        ' process.
        mutex = New Mutex(True, appname, IsOnlyInstance)
        If (Not IsOnlyInstance) Then
            WriteErrorLog(log_msg(0), False, "", "", False)    'Appliation already running
            writeINI(False, log_msg(0))
            Environment.Exit(1056)
        End If

        Dim args() As String = Environment.GetCommandLineArgs
        ' GetCommandLineArgs puts the executable path at index 0, so six entries means five user
        ' arguments: product name, table name, Excel path, sheet name and database name.
        If args.Length <> 6 Then
            WriteErrorLog(log_msg(6) & " : " & String.Join(",", args), False, "", "", False)    'Invalid Command line ARGS
            writeINI(False, log_msg(6))
            Environment.Exit(1639)
        End If

        Dim importWatch As System.Diagnostics.Stopwatch
        Try

            ' The status file is removed before any work starts, so a file left by an earlier run
            ' is not read as this run's result.
            If File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, IniName)) Then
                File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, IniName))
            End If

            If String.IsNullOrEmpty(args(1)) Then
                Throw New Exception(log_msg(1))
            End If
            ' This runs before the empty-path check below, so an empty Excel path fails
            ' File.Exists and reports "Excel File Not Found" instead of "Excel Path is empty".
            If Not File.Exists(args(3)) Then
                Throw New Exception(log_msg(8))
            End If

            InitApplicationPrep(args(1))
            InitializeConnectionObject(args(1))

            If String.IsNullOrEmpty(args(2)) Then
                Throw New Exception(log_msg(3))
            End If
            If String.IsNullOrEmpty(args(3)) Then
                Throw New Exception(log_msg(4))
            End If
            If String.IsNullOrEmpty(args(4)) Then
                Throw New Exception(log_msg(5))
            End If

            importWatch = New Stopwatch
            importWatch.Start()
            ' Exit code 0 means success and 1 means failure. The two rejections above exit with
            ' their own codes.
            If ExportExceltoSQL(args(2), args(3), args(4), args(5)) Then
                importWatch.Stop()
                WriteErrorLog("Time Taken to Import (in ms): " & importWatch.ElapsedMilliseconds, False, "", "", False)
                writeINI(True, String.Empty)
                Environment.Exit(0)
            Else
                writeINI(False, "failed")
                Environment.Exit(1)
            End If
        Catch ex As Exception
            ' Exceptions rethrown by ExportExceltoSQL land here, so their message is what the
            ' status file reports.
            WriteErrorLog(ex.ToString, False, "", "", False)
            writeINI(False, ex.Message)
            Environment.Exit(1)
        Finally
            importWatch = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Export Excel to SQL server table creation
    ''' </summary>
    Public Function ExportExceltoSQL(TempTableName As String, ExcelName As String, SheetName As String, dbname As String) As Boolean
        Try
            ' An empty database name throws an Exception with its default message, which the outer
            ' Catch logs and rethrows.
            If String.IsNullOrEmpty(dbname) Then
                Throw New Exception
            End If
            Dim ds As DataSet
            Dim dt As DataTable
            Dim cn As classConnection
            Try
                cn = New classConnection(dbname)
                Using stream = File.Open(ExcelName, FileMode.Open, FileAccess.Read)
                    Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                        '' Create DataSet() From the DataReader To utilize the IntelliSense of an Object
                        ds = reader.AsDataSet
                    End Using
                End Using
                dt = New DataTable

                If ds IsNot Nothing Then
                    ' The comparison ignores case, and if several sheets match, the last one wins.
                    ' If none match, or the sheet has no rows, the run fails before the old table is dropped.
                    For i As Short = 0 To ds.Tables.Count - 1
                        '' select Datatable for the particular Sheet
                        '' Case-insensitive
                        If ds.Tables(i).TableName.ToLower.Equals(SheetName.ToLower) Then
                            dt = ds.Tables(i)
                        End If
                    Next
                Else
                    Throw New Exception(log_msg(7))
                End If
                If dt.Rows.Count = 0 Then
                    Throw New Exception(log_msg(7))
                End If

                ' The bracketed name is embedded inside an N'...' literal, so single quotes are
                ' doubled there. For example, a'b becomes N'[dbo].[a''b]', while the DROP uses
                ' [a'b] as is.
                cn.ExecuteQry(" IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo]." & QuoteName(TempTableName).Replace("'", "''") & "') AND type in (N'U')) DROP TABLE [dbo]." & QuoteName(TempTableName), True, Nothing, 30000)

                '' Creating SQL Table for the Sheet
                cn.ExecuteQry(CreateTABLE(TempTableName, dt), True, Nothing, 30000)

                '' Validating SQL Table Creation
                If cn.GetValueFromTbl("SELECT count(*) FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo]." & QuoteName(TempTableName).Replace("'", "''") & "') AND type in (N'U')", True, Nothing, 30) = 0 Then
                    writeINI(False, "The table creation failed, please verify the reason in " & AppDomain.CurrentDomain.BaseDirectory & "logs\" & appname & "_log.txt")
                    Environment.Exit(1)
                End If
                '' To remove the first row that has column names
                dt.Rows(0).Delete()
                ' Row 0 held the headers that CreateTABLE used for column names. Delete only marks
                ' the row, and AcceptChanges commits the removal before the copy.
                dt.AcceptChanges()

                '' Inserting Data to SQL Table
                Using sqlBC As New SqlBulkCopy(getConnectionString(dbname, "VB.NET"))
                    sqlBC.BulkCopyTimeout = 10000
                    sqlBC.DestinationTableName = QuoteName(TempTableName)
                    sqlBC.WriteToServer(dt)
                End Using
                ' Copies the identity numbering into tmp_rowid, giving the rows their load order
                ' 1, 2, 3 and so on.
                cn.ExecuteQry("update " & QuoteName(TempTableName) & " set tmp_rowid = tmp_rowid_2", True, Nothing, 30000)
                Return True
            Catch ex As Exception
                WriteErrorLog(ex.ToString, False, "", "", False)
                ' Only the message is carried forward, so the full stack trace is kept only in the
                ' log entries.
                Throw New Exception(ex.Message)
            Finally
                ds = Nothing
                dt = Nothing
                cn = Nothing
            End Try
        Catch e As Exception
            WriteErrorLog(e.ToString, False, "", "", False)
            Throw New Exception(e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Frame Create Table Query
    ''' </summary>
    Public Function CreateTABLE(tableName As String, table As DataTable) As String
        Dim sqlsc As String
        ' Column names come from the first row, and every column is nvarchar(4000).
        sqlsc = "CREATE TABLE " & QuoteName(tableName) & "("
        Dim rowData As DataRow
        rowData = table.Rows(0)

        For i As Integer = 0 To table.Columns.Count - 1
            ' A blank header cell gets a positional name, so a blank third column becomes
            ' [Empty_col_2].
            If String.IsNullOrEmpty(rowData(i).ToString) Then
                sqlsc &= vbLf & " [Empty_col_" & i & "] nvarchar(4000),"
            Else
                sqlsc &= vbLf & " " & QuoteName(rowData(i).ToString) & " nvarchar(4000),"
            End If
        Next
        ' Drops the trailing comma left by the last column.
        sqlsc = sqlsc.Substring(0, sqlsc.Length - 1)
        ' For headers "Name" and a blank, the result is CREATE TABLE [T]( [Name] nvarchar(4000),
        ' [Empty_col_1] nvarchar(4000),tmp_rowid int ,tmp_rowid_2 int identity(1,1) not null).
        Return sqlsc & ",tmp_rowid int ,tmp_rowid_2 int identity(1,1) not null)"
    End Function

    Private Function QuoteName(ByVal name As String) As String
        ' Closing brackets are doubled so that the name stays one identifier, and a]b becomes
        ' [a]]b].
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    Private Sub writeINI(ByVal sts As Boolean, ByVal msg As String)
        ' The status key is written on every call, and the message key is written only on failure.
        writeIniValue(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, IniName), appname, "status", If(sts, "success", "failure"))
        If Not sts Then
            writeIniValue(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, IniName), appname, "message", msg)
        End If
    End Sub
End Module
