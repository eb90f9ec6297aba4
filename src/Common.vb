''' <summary>
''' Reads one product's SQL Server connection string from ESC_config.ini into a module-level field,
''' then derives per-database connection strings from it. Also appends timestamped lines to
''' logs/Excel_SQL_Converter_log.txt beside the program, sets single keys in INI files, and
''' registers code-page encodings. InitializeConnectionObject must run before getConnectionString,
''' because getConnectionString only reads the field that InitializeConnectionObject sets.
''' </summary>
Module Common
    Private connectionString As String

    ''' <summary>
    ''' Append a timestamped line to the log beside the program
    ''' </summary>
    Public Sub WriteErrorLog(ByVal message As String, ByVal flag1 As Boolean, ByVal text1 As String, ByVal text2 As String, ByVal flag2 As Boolean)
        Dim logFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
        ' CreateDirectory does nothing when the folder already exists, so every call can run it.
        ' AppendAllText then creates the log file on first use.
        Directory.CreateDirectory(logFolder)
        File.AppendAllText(Path.Combine(logFolder, "Excel_SQL_Converter_log.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " : " & message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Set one key of one section in an INI file
    ''' </summary>
    Public Sub writeIniValue(ByVal iniFile As String, ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lines As New List(Of String)
        If File.Exists(iniFile) Then lines.AddRange(File.ReadAllLines(iniFile))
        ' The section header match trims the line and ignores case. When the section is missing, a
        ' header is appended and i points at it, so the key lands right after it.
        Dim i As Integer = lines.FindIndex(Function(l) l.Trim.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase))
        If i < 0 Then
            lines.Add("[" & section & "]")
            i = lines.Count - 1
        End If
        i += 1
        ' The scan stops at the next header or at the end of the file. A matching line is removed,
        ' so the insert below reuses its index. Otherwise the key goes at the end of the section.
        ' Example: lines [A], x=1, [B] and key y: the scan stops at [B] (index 2), giving [A],
        ' x=1, y=2, [B].
        Do While i < lines.Count AndAlso Not lines(i).Trim.StartsWith("[")
            ' The key is the trimmed text before the first "=". A line with no "=" compares its
            ' whole trimmed text.
            If lines(i).Split("="c)(0).Trim.Equals(key, StringComparison.OrdinalIgnoreCase) Then
                lines.RemoveAt(i)
                Exit Do
            End If
            i += 1
        Loop
        lines.Insert(i, key & "=" & value)
        File.WriteAllLines(iniFile, lines)
    End Sub

    ''' <summary>
    ''' Register the code-page encodings that ExcelDataReader needs
    ''' </summary>
    Public Sub InitApplicationPrep(ByVal productName As String)
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Read the product's connection from ESC_config.ini
    ''' </summary>
    Public Sub InitializeConnectionObject(ByVal productName As String)
        Dim inSection As Boolean = False
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ESC_config.ini"))
            If line.Trim.StartsWith("[") Then
                ' Every header line resets inSection, so only keys under the product's own header
                ' count, and the first ConnectionString found wins.
                inSection = line.Trim.Equals("[" & productName & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Split("="c)(0).Trim.Equals("ConnectionString", StringComparison.OrdinalIgnoreCase) Then
                ' Everything after the first "=" is kept, so "ConnectionString=Server=a;User
                ' Id=sa" yields "Server=a;User Id=sa".
                connectionString = line.Substring(line.IndexOf("="c) + 1).Trim
                Exit Sub
            End If
        Next
        ' Reached when the section or its ConnectionString key is absent. A missing file already
        ' throws from ReadAllLines.
        Throw New Exception("No ConnectionString for " & productName & " in ESC_config.ini")
    End Sub

    ''' <summary>
    ''' The product's connection string for one database
    ''' </summary>
    Public Function getConnectionString(ByVal dbname As String, ByVal appName As String) As String
        Dim builder As New SqlConnectionStringBuilder(connectionString)
        ' These two assignments override any catalog or application name given in the configured
        ' string.
        builder.InitialCatalog = dbname
        builder.ApplicationName = appName
        Return builder.ConnectionString
    End Function
End Module
