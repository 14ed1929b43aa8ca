Imports Generic.LogD.Server

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Run by the tests as w3wp.exe: Mono names a process after its program, so the library takes
''' it for a web worker, whose logs are in the folder one level above the assembly
''' </summary>
Public Module WebWorker
    ''' <summary>
    ''' Running as w3wp.exe, this writes an event, runs the cleanup and prints the client log to
    ''' standard output, where RunAsWebWorker reads it.
    ''' </summary>
    Public Sub Main()
        LogServer.SaveEventInLogFile("en la web")
        LogServer.DeleteOldFilesLog(Date.Now.AddDays(-1))
        Console.Write(LogServer.ReadClientLogOnError())
    End Sub
End Module

''' <summary>
''' Tests run one at a time, as set by the assembly attribute, because they all share one log folder
''' that the constructor wipes.
''' </summary>
Public Class LogServerTests

    ''' <summary>
    ''' Five tab-ended fields in the same positions as COLUMNS, so remote records can be checked
    ''' starting with HEAD.
    ''' </summary>
    Private Const HEAD As String = "d" & vbTab & "u" & vbTab & "m" & vbTab & "o" & vbTab & "c" & vbTab
    ''' <summary>
    ''' Header fields 0 to 4, shared by every log file. Fields 5 onward depend on the file, so index
    ''' 5 is always DESCRIPTION or QUERY.
    ''' </summary>
    Private Const COLUMNS As String = "DATE" & vbTab & "USER" & vbTab & "MACHINE NAME" & vbTab & "OSVERSION" & vbTab & "CLR VERSION" & vbTab

    Private ReadOnly m_sLogDir As String = Path.Combine(Path.GetDirectoryName(GetType(LogServerTests).Assembly.Location), "log")
    ''' <summary>
    ''' The library builds file names from the domain's friendly name, so expected paths use it too.
    ''' </summary>
    Private ReadOnly m_sName As String = AppDomain.CurrentDomain.FriendlyName

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with no log folder.
        If Directory.Exists(m_sLogDir) Then Directory.Delete(m_sLogDir, True)
    End Sub

    ''' <summary>
    ''' For example, LogFile("Events_") gives log\Events_&lt;name&gt;.TSV, and LogFile("", "2")
    ''' gives the numbered fallback &lt;name&gt;2.TSV.
    ''' </summary>
    Private Function LogFile(ByVal sPrefix As String, Optional ByVal sSuffix As String = "") As String
        Return Path.Combine(m_sLogDir, sPrefix & m_sName & sSuffix & ".TSV")
    End Function

    Private Function Fields(ByVal sLine As String) As String()
        Return sLine.Split(vbTab)
    End Function

    Private Function MachineLogEntries(ByVal sSource As String) As EventLogEntry()
        ' If there is no Application log, this returns an empty array, so the before-and-after
        ' counts still compare.
        If Not EventLog.Exists("Application") Then Return {}
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Where(Function(oEntry) oEntry.Source = sSource).ToArray()
    End Function

    Private Function RunAsWebWorker() As String
        Dim sBin As String = Path.GetDirectoryName(m_sLogDir)
        File.Copy(GetType(WebWorker).Assembly.Location, Path.Combine(sBin, "w3wp.exe"), True)
        ' The config is copied alongside the program so the worker reads the same settings, such
        ' as NumLineasLeerLog.
        File.Copy(GetType(WebWorker).Assembly.Location & ".config", Path.Combine(sBin, "w3wp.exe.config"), True)

        Dim oWorker As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(sBin, "w3wp.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read to the end before WaitForExit, so a full output pipe cannot
        ' block the child while the parent waits.
        Dim sOutput As String = oWorker.StandardOutput.ReadToEnd()
        oWorker.WaitForExit()
        Return sOutput
    End Function

    <Fact>
    Public Sub ErrorFromException_WritesRecordUnderErrorHeader()
        Try
            Throw New InvalidOperationException("fallo de prueba")
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex, "a", "b")
        End Try

        Dim sLines() As String = File.ReadAllLines(LogFile(""))
        ' Two lines are expected: the header written with a new file, then one record.
        Assert.Equal(2, sLines.Length)
        Assert.Equal(COLUMNS & "DESCRIPTION" & vbTab & "ASSEMBLY" & vbTab & "CLASS/MODULE" & vbTab & "METHOD" & vbTab & "LINE" & vbTab & "STATEMENT", sLines(0))
        Assert.Equal("fallo de prueba", Fields(sLines(1))(5))
        ' Field 6 (ASSEMBLY) names the assembly that threw, here the test assembly. Field 8
        ' (METHOD) ends with the extra arguments joined by commas.
        Assert.Equal("Tests", Fields(sLines(1))(6))
        Assert.EndsWith("(a,b)", Fields(sLines(1))(8))
    End Sub

    <Fact>
    Public Sub ErrorFromMessage_NamesGenericLogDAsAssembly()
        LogServer.SaveErrorInLogFile("mensaje", "x")

        Dim sRecord() As String = Fields(File.ReadAllLines(LogFile(""))(1))
        Assert.Equal("mensaje", sRecord(5))
        ' A message has no exception stack to read, so the assembly field names the library
        ' itself, and the method field holds only "(x)".
        Assert.Equal("Generic.LogD", sRecord(6))
        Assert.Equal("(x)", sRecord(8))
    End Sub

    <Fact>
    Public Sub RemoteErrors_TakeTheCallersHead()
        Try
            Throw New InvalidOperationException("remoto")
        Catch ex As Exception
            LogServer.SaveRemoteErrorInLogFile(ex, HEAD, "1")
        End Try
        LogServer.SaveRemoteErrorInLogFile("mensaje remoto", HEAD)

        Dim sLines() As String = File.ReadAllLines(LogFile(""))
        ' In a remote record, HEAD takes the place of the five local fields, so the description
        ' and assembly follow it directly.
        Assert.StartsWith(HEAD & "remoto" & vbTab & "Tests" & vbTab, sLines(1))
        Assert.StartsWith(HEAD & "mensaje remoto" & vbTab & "Generic.LogD" & vbTab, sLines(2))
    End Sub

    <Fact>
    Public Sub Events_GoToEventsFileUnderOneHeader()
        LogServer.SaveEventInLogFile("evento", "c1", "c2")
        LogServer.SaveRemoteEventInLogFile("remoto", HEAD, "c3")

        Dim sLines() As String = File.ReadAllLines(LogFile("Events_"))
        ' The events file gets one header, then the local event, then the remote one with its
        ' comment.
        Assert.Equal({COLUMNS & "DESCRIPTION" & vbTab & "COMMENTS", HEAD & "remoto" & vbTab & "c3"}, {sLines(0), sLines(2)})
        Assert.EndsWith(vbTab & "evento" & vbTab & "c1,c2", sLines(1))
        Assert.Equal(3, sLines.Length)
    End Sub

    <Fact>
    Public Sub Queries_AreTracedWhenTraceQueryIsTrue()
        ' This depends on TraceQuery being True in this test assembly's App.config.
        LogServer.SaveQueryInTraceFile("SELECT 1")
        LogServer.SaveRemoteQueryInTraceFile("SELECT 2", HEAD)

        Dim sLines() As String = File.ReadAllLines(LogFile("SqlQueries_"))
        Assert.Equal(COLUMNS & "QUERY", sLines(0))
        Assert.EndsWith(vbTab & "SELECT 1", sLines(1))
        Assert.Equal(HEAD & "SELECT 2", sLines(2))
    End Sub

    ''' <summary>
    ''' Runs SaveQueryInTraceFile in an application domain of its own, whose configuration
    ''' file holds the given TraceQuery value (none when Nothing)
    ''' </summary>
    Public Class TraceInDomain
        Inherits MarshalByRefObject

        ''' <summary>
        ''' TraceInDomain derives from MarshalByRefObject, so this call runs inside the new domain
        ''' and reads that domain's configuration file.
        ''' </summary>
        Public Sub Trace()
            LogServer.SaveQueryInTraceFile("SELECT 1")
        End Sub
    End Class

    Private Function TracedWith(ByVal sDomain As String, ByVal sTraceQuery As String) As Boolean
        Dim sDir As String = Path.GetDirectoryName(m_sLogDir)
        Dim sConfig As String = Path.Combine(sDir, sDomain & ".config")
        File.WriteAllText(sConfig, "<configuration><appSettings>" & If(sTraceQuery Is Nothing, "", "<add key=""TraceQuery"" value=""" & sTraceQuery & """ />") & "</appSettings></configuration>")

        ' The domain's friendly name becomes the file name, so each case checks its own
        ' SqlQueries_<domain>.TSV.
        Dim oDomain As AppDomain = AppDomain.CreateDomain(sDomain, Nothing, New AppDomainSetup With {.ApplicationBase = sDir, .ConfigurationFile = sConfig})
        CType(oDomain.CreateInstanceAndUnwrap(GetType(TraceInDomain).Assembly.FullName, GetType(TraceInDomain).FullName), TraceInDomain).Trace()
        ' The domain is unloaded before its config is deleted. The result depends only on whether
        ' the trace file was created.
        AppDomain.Unload(oDomain)
        File.Delete(sConfig)
        Return File.Exists(Path.Combine(m_sLogDir, "SqlQueries_" & sDomain & ".TSV"))
    End Function

    <Fact>
    Public Sub Queries_AreNotTracedUnlessTraceQueryIsTrue()
        ' Only "True" turns tracing on. A missing key, an empty value, "false" and a non-boolean
        ' value all leave it off.
        Assert.True(TracedWith("TraceTrue", "True"))
        Assert.False(TracedWith("TraceMissing", Nothing))
        Assert.False(TracedWith("TraceEmpty", ""))
        Assert.False(TracedWith("TraceFalse", "false"))
        Assert.False(TracedWith("TraceNotBoolean", "si"))
    End Sub

    <Fact>
    Public Sub MachineApplicationLog_TakesSourceMessageTypeAndCode()
        ' A fresh source name keeps entries from earlier runs out of the comparison.
        Dim sSource As String = "LogDTest" & Guid.NewGuid().ToString("N")
        LogServer.SaveInMachineApplicationLog(sSource, "uno")
        LogServer.SaveInMachineApplicationLog(sSource, "dos", EventLogEntryType.Warning, 7)
        LogServer.SaveInMachineApplicationLog(sSource, "tres", EventLogEntryType.Error)
        LogServer.SaveInMachineApplicationLog(sSource, "cuatro", 9)

        Dim oEntries() As EventLogEntry = MachineLogEntries(sSource)
        ' Defaults seen here are Information for the type and 0 for the code, which shows as
        ' InstanceId.
        Assert.Equal({"uno Information 0", "dos Warning 7", "tres Error 0", "cuatro Information 9"},
                     oEntries.Select(Function(oEntry) oEntry.Message & " " & oEntry.EntryType.ToString() & " " & oEntry.InstanceId))
    End Sub

    <Fact>
    Public Sub FileOverMaxLength_IsArchivedAndStartsAgainWithHeader()
        Directory.CreateDirectory(m_sLogDir)
        ' 600 KB of filler puts the file over the size at which the library archives it before
        ' writing.
        File.WriteAllText(LogFile(""), "old header" & vbCrLf & New String("x"c, 600 * 1024) & vbCrLf)

        LogServer.SaveErrorInLogFile("tras rotar")

        Dim sLines() As String = File.ReadAllLines(LogFile(""))
        Assert.Equal(2, sLines.Length)
        Assert.StartsWith(COLUMNS, sLines(0))
        Assert.Equal("tras rotar", Fields(sLines(1))(5))
        ' The archived copy keeps the old content and is named <name>_<something>.TSV.
        Dim sArchives() As String = Directory.GetFiles(m_sLogDir, m_sName & "_*.TSV")
        Assert.Single(sArchives)
        Assert.StartsWith("old header", File.ReadAllText(sArchives(0)))
    End Sub

    <Fact>
    Public Sub FileHeldOpen_GoesToNumberedFile_AndWhenNoneCanBeWritten_ToMachineLog()
        Directory.CreateDirectory(m_sLogDir)
        ' FileShare.None keeps the library from opening the base file, so the record goes to the
        ' file numbered 2.
        Using oHeld1 As New FileStream(LogFile(""), FileMode.Create, FileAccess.Write, FileShare.None)
            LogServer.SaveErrorInLogFile("al segundo")
            Assert.Equal("al segundo", Fields(File.ReadAllLines(LogFile("", "2"))(1))(5))

            Using oHeld2 As New FileStream(LogFile("", "2"), FileMode.Open, FileAccess.Write, FileShare.None),
                  oHeld3 As New FileStream(LogFile("", "3"), FileMode.Create, FileAccess.Write, FileShare.None)
                ' With the base, 2 and 3 files all held, the record is expected to go to the
                ' machine log under the domain name, as exactly one new Error entry.
                Dim iBefore As Integer = MachineLogEntries(m_sName).Length
                LogServer.SaveErrorInLogFile("perdido")
                Dim oEntries() As EventLogEntry = MachineLogEntries(m_sName)
                Assert.Equal(iBefore + 1, oEntries.Length)
                Assert.StartsWith("Unable to save log file in folder ", oEntries.Last().Message)
                Assert.Equal(EventLogEntryType.Error, oEntries.Last().EntryType)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeleteOldFilesLog_DeletesOnlyTsvFilesWrittenBeforeTheDate()
        Directory.CreateDirectory(m_sLogDir)
        ' The old .txt file checks that only .TSV files are deleted, even when they are older than
        ' the cutoff date.
        For Each sFile As String In {"viejo.TSV", "nuevo.TSV", "viejo.txt"}
            File.WriteAllText(Path.Combine(m_sLogDir, sFile), "x")
        Next
        File.SetLastWriteTime(Path.Combine(m_sLogDir, "viejo.TSV"), Date.Now.AddDays(-10))
        File.SetLastWriteTime(Path.Combine(m_sLogDir, "viejo.txt"), Date.Now.AddDays(-10))

        LogServer.DeleteOldFilesLog(Date.Now.AddDays(-1))

        Assert.Equal({"nuevo.TSV", "viejo.txt"}, Directory.GetFiles(m_sLogDir).Select(Function(sFile) Path.GetFileName(sFile)).OrderBy(Function(sFile) sFile))

        ' bin\..\log is the folder one level above the assembly, which the library uses when it
        ' runs as a web worker.
        Dim sWebLog As String = Path.Combine(Path.GetDirectoryName(m_sLogDir), "..", "log")
        Directory.CreateDirectory(sWebLog)
        File.WriteAllText(Path.Combine(sWebLog, "viejo.TSV"), "x")
        File.SetLastWriteTime(Path.Combine(sWebLog, "viejo.TSV"), Date.Now.AddDays(-10))
        RunAsWebWorker()
        Assert.False(File.Exists(Path.Combine(sWebLog, "viejo.TSV")))
    End Sub

    <Fact>
    Public Sub ReadClientLogOnError_GivesLastLinesOfEachFile()
        ' With the folder just wiped there are no log files, so the result is Nothing.
        Assert.Null(LogServer.ReadClientLogOnError())

        LogServer.SaveErrorInLogFile("primero")
        LogServer.SaveErrorInLogFile("segundo")
        LogServer.SaveErrorInLogFile("tercero")
        LogServer.SaveEventInLogFile("evento")

        ' NumLineasLeerLog is 3 in App.config: the text after the last line break counts as one
        Dim sRead As String = LogServer.ReadClientLogOnError()
        Assert.Contains("Log Archivo (" & m_sName & ".TSV):", sRead)
        Assert.Contains("Log Archivo (Events_" & m_sName & ".TSV):", sRead)
        Assert.DoesNotContain("SqlQueries_", sRead)
        ' The errors file holds a header, three records and an empty piece after the final break;
        ' the last three of these are segundo, tercero and the empty piece, so primero is left
        ' out.
        Assert.DoesNotContain("primero", sRead)
        Assert.Contains("segundo", sRead)
        Assert.Contains("tercero", sRead)
        Assert.Contains("evento", sRead)

        ' The worker reads the web log folder, so its output holds its own event, "en la web".
        Assert.Contains("en la web", RunAsWebWorker())
    End Sub

End Class
