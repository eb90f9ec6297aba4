' Runs the built program as a separate process, one test at a time (Main ends in Environment.Exit).
Public Class ConverterTests
    ''' <summary>
    ''' The built program, sample.xlsx and the files the program writes (config, status, log) all
    ''' share the test output folder.
    ''' </summary>
    Private ReadOnly programFolder As String = AppContext.BaseDirectory
    Private ReadOnly sample As String = Path.Combine(AppContext.BaseDirectory, "sample.xlsx")

    ''' <summary>
    ''' ArgumentList passes each argument whole, so values with spaces, such as "my tbl.v2", need no
    ''' quoting. The call blocks until the program exits.
    ''' </summary>
    Private Function RunProgram(ParamArray args() As String) As Integer
        Dim info As New ProcessStartInfo("dotnet")
        info.ArgumentList.Add(Path.Combine(programFolder, "ExcelSQLConverter.dll"))
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        Using program As Process = Process.Start(info)
            program.WaitForExit()
            Return program.ExitCode
        End Using
    End Function

    Private Function Status() As String
        Return File.ReadAllText(Path.Combine(programFolder, "ESC_status.ini"))
    End Function

    Private Function LastLogLine() As String
        Return File.ReadAllLines(Path.Combine(programFolder, "logs", "Excel_SQL_Converter_log.txt")).Last
    End Function

    ' Unix keeps only the low 8 bits of an exit code.
    Private Shared Function ExitCode(ByVal code As Integer) As Integer
        ' On Unix 1639 becomes 1639 And 255 = 103, and 1056 becomes 32.
        Return If(OperatingSystem.IsWindows, code, code And 255)
    End Function

    <Fact>
    Public Sub FailuresAreReported()
        ' Two arguments are too few, so the program exits with 1639 and writes the failure status
        ' followed by the message line.
        Assert.Equal(ExitCode(1639), RunProgram("MyProduct", "t"))
        Assert.Contains("status=failure" & Environment.NewLine & "message=Invalid Command line ARGS", Status)
        ' Each run overwrites the status file, so every assertion checks only the run just before
        ' it. These validation failures exit with 1 on every platform.
        Assert.Equal(1, RunProgram("", "t", sample, "Data", "db"))
        Assert.Contains("message=Product Name is empty", Status)
        Assert.Equal(1, RunProgram("MyProduct", "t", sample & ".missing", "Data", "db"))
        Assert.Contains("message=Excel File Not Found", Status)
        Assert.Equal(1, RunProgram("MyProduct", "t", sample, "", "db"))
        Assert.Contains("message=Sheet Name is empty", Status)
    End Sub

    <Fact>
    Public Sub SecondCopyExits()
        ' Owning the named mutex makes the launched copy see another instance and exit with 1056.
        ' The mutex is released before disposal.
        Using running As New Mutex(True, "Excel_SQL_Converter")
            Assert.Equal(ExitCode(1056), RunProgram("MyProduct", "t", sample, "Data", "db"))
            running.ReleaseMutex()
        End Using
        Assert.Contains("status=failure" & Environment.NewLine & "message=Appliation already running", Status)
        Assert.EndsWith("Appliation already running", LastLogLine)
    End Sub

    <Fact>
    Public Sub ImportsSheetIntoTable()
        ' Port 0 lets the system pick a free port. The listener is stopped so the Python server
        ' can bind that same port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim server As String = "Server=127.0.0.1," & port & ";User Id=sa;Password=x"
        listener.Stop()
        Dim info As New ProcessStartInfo("python3")
        info.ArgumentList.Add(Path.Combine(programFolder, "sqlserver.py"))
        info.ArgumentList.Add(port.ToString)
        info.ArgumentList.Add(Directory.CreateTempSubdirectory().FullName)
        info.RedirectStandardOutput = True
        Using stub As Process = Process.Start(info)
            Try
                ' The config holds no catalog, so getConnectionString adds TestDb for the program.
                File.WriteAllText(Path.Combine(programFolder, "ESC_config.ini"), "[MyProduct]" & vbLf & "ConnectionString=" & server)
                ' Blocks until the server prints its first line, which the test treats as
                ' readiness before starting the program.
                stub.StandardOutput.ReadLine()
                Assert.Equal(0, RunProgram("MyProduct", "my tbl.v2", sample, "DATA", "TestDb"))
                Assert.Contains("status=success", Status)
                Assert.Contains("Time Taken to Import (in ms): ", LastLogLine)
                Dim table As New DataTable
                Using adapter As New SqlDataAdapter("SELECT * FROM [my tbl.v2] ORDER BY tmp_rowid", server & ";Initial Catalog=TestDb")
                    adapter.Fill(table)
                End Using
                ' A blank header is expected as Empty_col_1, a header containing "]" keeps it, and
                ' two row-id columns follow the sheet's columns.
                Assert.Equal({"Name", "Empty_col_1", "a]b", "Qty", "tmp_rowid", "tmp_rowid_2"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
                ' DBNull joins as an empty string, so "pear||y" marks an empty cell. ORDER BY
                ' tmp_rowid keeps the sheet's row order.
                Assert.Equal({"apple|red|x|10|1|1", "pear||y|20|2|2", "plum|blue|z||3|3"}, table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))

                Assert.Equal(1, RunProgram("MyProduct", "my tbl.v2", sample, "NoSuchSheet", "TestDb"))
                Assert.Contains("status=failure", Status)
            Finally
                ' The server is killed even when an assertion fails.
                stub.Kill()
            End Try
        End Using
    End Sub
End Class
