' Appends tab-separated log records for errors, events and SQL queries to .TSV files named after
' the current application domain, and can read back the newest lines or delete old files. Each
' public Save method builds one record line, with a head either passed in (the Remote variants) or
' made by Utilities.GetLogLineHeader, and hands it to SaveDataInFile. SaveDataInFile picks the
' folder and file name; GetStreamWriter opens the file with numbered fallback names and size-based
' archiving through GetEmptyStreamWriter; WriteHeaders adds the column row to a new file. Every
' public Save method discards its own errors with On Error Resume Next, and a failed write is
' reported to the machine event log instead. DeleteOldFilesLog and ReadClientLogOnError recompute
' the same folder rule as SaveDataInFile and pass their errors on to the caller.
Imports System.Diagnostics.EventLog
Imports System.IO


Namespace Server
    ''' <summary>
    ''' LogServer class. Class that manages files and log information.
    ''' </summary>

    Public Class LogServer

#Region "Private enums"

        ''' <summary>
        ''' Chooses both the file-name prefix in SaveDataInFile and the column row written by
        ''' WriteHeaders.
        ''' </summary>
        Private Enum FileType
            ErrorFile
            EventFile
            SqlTraceFile
        End Enum

#End Region

#Region "Private constants"

        Private Const EXT_FILE As String = ".TSV"
        Private Const EVENT_FILE_PREFIX As String = "Events_"
        ''' <summary>
        ''' Prefix used only when opening fails outside the numbered retry loop in GetStreamWriter.
        ''' </summary>
        Private Const FAIL_PROOF_PREFIX As String = "Fail_Proof_Log_"
        Private Const SQL_QUERIES_TRACE_FILE_PREFIX As String = "SqlQueries_"
        ''' <summary>
        ''' Appended directly to the assembly directory, so the leading backslash is required.
        ''' </summary>
        Private Const LOG_FOLDER As String = "\log"
        ''' <summary>
        ''' Size limit in bytes (512 × 1024). It is checked against the existing file when it is
        ''' opened, so a file may grow past it by one record before it is archived.
        ''' </summary>
        Private Const MAX_LENGTH As Long = 524288
        ''' <summary>
        ''' The appSettings value is converted to Boolean, for example "True" or "False"; tracing is
        ''' on only when it converts to True.
        ''' </summary>
        Private Const ACTIVATE_TRACE_QUERY_KEY As String = "TraceQuery"
        Private Const UNABLE_TO_SAVE_DATA As String = "Unable to save log file in folder "

#End Region

#Region "Log Functions Error"

        ''' <summary>
        ''' Function that stores information about a server-side error in the logfile
        ''' </summary>
        ''' <param name="exc">Exception</param>
        ''' <param name="sHead">Head of the line</param>
        ''' <param name="sArgsValues">Variable parameters</param>
        Public Overloads Shared Sub SaveRemoteErrorInLogFile(ByRef exc As Exception, ByVal sHead As String, ByVal ParamArray sArgsValues() As String)
            ' A failing statement is skipped and the next one runs. If TargetSite is Nothing, for
            ' example, the class and method stay empty but the record is still written.
            On Error Resume Next

            Dim sClassSource As String, sFunctionSource As String, sLineCode As String
            Dim sErrorLine As String
            Dim sErrorDesc As String = exc.Message
            Dim sAsmSource As String = exc.Source
            Dim sClassDeclared As String = exc.TargetSite.DeclaringType.Name
            Dim sMethodSource As String = exc.TargetSite.Name

            ' Fills the three ByRef locals from the last frame of the stack trace; if parsing
            ' fails they stay Nothing and concatenate as empty text.
            GetErrorOriginFromException(exc.StackTrace, sLineCode, sClassSource, sFunctionSource)

            ' sHead must supply the five leading columns (date, user, machine, OS, CLR), each
            ' ending in a tab, so the record lines up under the DESCRIPTION, ASSEMBLY,
            ' CLASS/MODULE, METHOD, LINE and STATEMENT headers from WriteHeaders.
            sErrorLine = sHead & sErrorDesc & vbTab & _
                                     sAsmSource & vbTab & _
                                     sClassSource & vbTab & sFunctionSource & "("

            ' Arguments are comma-joined inside the parentheses: {"7","abc"} gives "Load(7,abc)",
            ' and an empty ParamArray gives "Load()".
            sErrorLine = sErrorLine & String.Join(",", sArgsValues)

            ' STATEMENT comes from TargetSite, the method that threw. CLASS/MODULE and METHOD come
            ' from the last stack-trace frame, so the two can differ when the exception was raised
            ' in a deeper call.
            sErrorLine = sErrorLine & ")" & vbTab & _
                         sLineCode & vbTab & _
                         sClassDeclared & "." & sMethodSource


            SaveDataInFile(sAsmSource, sErrorLine, FileType.ErrorFile)

            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Function that stores information about a server-side error provided
        ''' within parameters in the logfile
        ''' </summary>
        ''' <param name="sMessage">Message error</param>
        ''' <param name="sHead">Head of the line</param>
        ''' <param name="sArgsValues">Variable parameters</param>
        Public Overloads Shared Sub SaveRemoteErrorInLogFile(ByVal sMessage As String, ByVal sHead As String, ByVal ParamArray sArgsValues() As String)
            On Error Resume Next

            ' Names the assembly that contains LogServer, not the caller's assembly.
            Dim sAsmSource As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim sClassSource As String = ""
            Dim sFunctionSource As String = ""
            Dim sLineCode As String = ""

            ' With the empty locals, the record reads message, assembly, an empty class column,
            ' "(args)" as the method, then an empty line column and an empty statement column.
            Dim sErrorLine As String = sHead & sMessage & vbTab & _
                         sAsmSource & vbTab & _
                         sClassSource & vbTab & _
                         sFunctionSource & "("

            sErrorLine = sErrorLine & String.Join(",", sArgsValues)

            sErrorLine = sErrorLine & ")" & vbTab & _
                         sLineCode & vbTab

            SaveDataInFile(sAsmSource, sErrorLine, FileType.ErrorFile)

            On Error GoTo 0
        End Sub

#End Region

#Region "Log Events Error"

        ''' <summary>
        ''' Function that stores information about any event in the logfile
        ''' </summary>
        ''' <param name="sEventDescription">Event description</param>
        ''' <param name="sHead">Head of the line</param>
        ''' <param name="sExtraData">Data extra</param>
        Public Shared Sub SaveRemoteEventInLogFile(ByVal sEventDescription As String, ByVal sHead As String, ByVal ParamArray sExtraData() As String)
            On Error Resume Next

            Dim sDomainName As String = System.AppDomain.CurrentDomain.FriendlyName

            ' Event records have one DESCRIPTION and one COMMENTS column. For example, ("Start",
            ' "a", "b") gives "Start<tab>a,b" after the head.
            Dim sEventLog As String = sHead & sEventDescription & vbTab & String.Join(",", sExtraData)


            SaveDataInFile(sDomainName, sEventLog, FileType.EventFile)

            On Error GoTo 0
        End Sub

#End Region

        Public Shared Sub SaveRemoteQueryInTraceFile(ByVal sSql As String, ByVal sHead As String)
            On Error Resume Next

            Dim sDomainName As String
            Dim sSqlQueriesTrace As String
            Dim bActivateTrace As Boolean
            Dim sSettingKey As String


            sDomainName = System.AppDomain.CurrentDomain.FriendlyName


            bActivateTrace = False

            ' A missing key reads as Nothing, which VB string comparison treats as equal to "", so
            ' tracing stays off. A value that cannot convert to Boolean makes the assignment fail
            ' and be skipped, so tracing also stays off.
            sSettingKey = System.Configuration.ConfigurationSettings.AppSettings(ACTIVATE_TRACE_QUERY_KEY)

            If sSettingKey <> "" Then
                bActivateTrace = sSettingKey
            End If

            If bActivateTrace Then

                ' Multi-line SQL is flattened later by SaveDataInFile, because each record must
                ' stay on one CRLF-terminated line.
                sSqlQueriesTrace = sHead & sSql

                SaveDataInFile(sDomainName, sSqlQueriesTrace, FileType.SqlTraceFile)

            End If

            On Error GoTo 0
        End Sub

#Region "Log In Machine Application"

        Public Shared Sub SaveInMachineApplicationLog(ByVal sApplicationName As String, ByVal sMessage As String)

            On Error Resume Next

            ' WriteEntry is the shared EventLog.WriteEntry, reachable unqualified through the
            ' Imports of System.Diagnostics.EventLog; any failure here is discarded.
            WriteEntry(sApplicationName, sMessage)

            On Error GoTo 0
        End Sub

        Public Shared Sub SaveInMachineApplicationLog(ByVal sApplicationName As String, ByVal sMessage As String, ByVal iMessageType As System.Diagnostics.EventLogEntryType, ByVal iMessageCode As Int32)

            On Error Resume Next

            WriteEntry(sApplicationName, sMessage, iMessageType, iMessageCode)

            On Error GoTo 0

        End Sub

        Public Shared Sub SaveInMachineApplicationLog(ByVal sApplicationName As String, ByVal sMessage As String, ByVal iMessageType As System.Diagnostics.EventLogEntryType)

            On Error Resume Next

            ' Event id 0 is used when no code is given.
            WriteEntry(sApplicationName, sMessage, iMessageType, 0)

            On Error GoTo 0

        End Sub

        Public Shared Sub SaveInMachineApplicationLog(ByVal sApplicationName As String, ByVal sMessage As String, ByVal iMessageCode As Int32)

            On Error Resume Next

            ' Entries with only a code are written as Information.
            WriteEntry(sApplicationName, sMessage, EventLogEntryType.Information, iMessageCode)

            On Error GoTo 0

        End Sub
#End Region

#Region "Log Functions Local"

        ''' <summary>
        ''' Function that stores information about an error in the logfile
        ''' </summary>
        ''' <param name="exc">Exception</param>
        ''' <param name="sArgsValues">Variable parameters</param>
        Public Overloads Shared Sub SaveErrorInLogFile(ByRef exc As Exception, ByVal ParamArray sArgsValues() As String)
            On Error Resume Next

            Dim sClassSource As String, sFunctionSource As String, sLineCode As String
            Dim sErrorLine As String
            Dim sErrorDesc As String = exc.Message
            Dim sAsmSource As String = exc.Source
            Dim sClassDeclared As String = exc.TargetSite.DeclaringType.Name
            Dim sMethodSource As String = exc.TargetSite.Name

            GetErrorOriginFromException(exc.StackTrace, sLineCode, sClassSource, sFunctionSource)

            ' The head comes from Utilities.GetLogLineHeader: the date, Windows user, machine
            ' name, OS version and CLR version, each followed by a tab.
            sErrorLine = Utilities.GetLogLineHeader() & sErrorDesc & vbTab & _
                                     sAsmSource & vbTab & _
                                     sClassSource & vbTab & sFunctionSource & "("

            sErrorLine = sErrorLine & String.Join(",", sArgsValues)

            sErrorLine = sErrorLine & ")" & vbTab & _
                         sLineCode & vbTab & _
                         sClassDeclared & "." & sMethodSource


            SaveDataInFile(sAsmSource, sErrorLine, FileType.ErrorFile)

            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Function that stores information about an error provided
        ''' within parameters in the logfile
        ''' </summary>
        ''' <param name="sMessage">Message error</param>
        ''' <param name="sArgsValues">Variable parameters</param>
        Public Overloads Shared Sub SaveErrorInLogFile(ByVal sMessage As String, ByVal ParamArray sArgsValues() As String)
            On Error Resume Next

            Dim sAsmSource As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim sClassSource As String = ""
            Dim sFunctionSource As String = ""
            Dim sLineCode As String = ""

            ' The record has the same layout as the Remote message overload, with the locally
            ' built head in place of sHead.
            Dim sErrorLine As String = Utilities.GetLogLineHeader() & sMessage & vbTab & _
                         sAsmSource & vbTab & _
                         sClassSource & vbTab & _
                         sFunctionSource & "("

            sErrorLine = sErrorLine & String.Join(",", sArgsValues)

            sErrorLine = sErrorLine & ")" & vbTab & _
                         sLineCode & vbTab

            SaveDataInFile(sAsmSource, sErrorLine, FileType.ErrorFile)

            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Function that stores information about any event in the logfile
        ''' </summary>
        ''' <param name="sEventDescription">Event description</param>
        ''' <param name="sExtraData">Data extra</param>
        Public Shared Sub SaveEventInLogFile(ByVal sEventDescription As String, ByVal ParamArray sExtraData() As String)
            On Error Resume Next

            Dim sDomainName As String = System.AppDomain.CurrentDomain.FriendlyName

            Dim sEventLog As String = Utilities.GetLogLineHeader() & sEventDescription & vbTab & String.Join(",", sExtraData)


            SaveDataInFile(sDomainName, sEventLog, FileType.EventFile)

            On Error GoTo 0
        End Sub

        Public Shared Sub SaveQueryInTraceFile(ByVal sSql As String)
            On Error Resume Next

            Dim sDomainName As String
            Dim sSqlQueriesTrace As String
            Dim bActivateTrace As Boolean
            Dim sSettingKey As String


            sDomainName = System.AppDomain.CurrentDomain.FriendlyName


            bActivateTrace = False

            ' Same switch as the Remote trace method; the setting is read on every call, so a
            ' configuration change takes effect without caching.
            sSettingKey = System.Configuration.ConfigurationSettings.AppSettings(ACTIVATE_TRACE_QUERY_KEY)

            If sSettingKey <> "" Then
                bActivateTrace = sSettingKey
            End If

            If bActivateTrace Then

                sSqlQueriesTrace = Utilities.GetLogLineHeader() & sSql

                SaveDataInFile(sDomainName, sSqlQueriesTrace, FileType.SqlTraceFile)

            End If

            On Error GoTo 0
        End Sub

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Function that stores data in the logfile
        ''' </summary>
        ''' <param name="sData">Data to store</param>
        Private Shared Sub SaveDataInFile(ByVal sAssemblySource As String, ByRef sData As String, ByVal iFileType As FileType)
            ' Opens (or creates) the log file, adds headers to a new file, strips line breaks and
            ' appends one line. sData is ByRef, so the caller's variable is replaced with the
            ' stripped text.
            Dim oStreamWriter As StreamWriter
            Dim sLogFolder As String
            Dim sFileName As String
            Dim sCurrentDir As String
            Dim bExistsFile As Boolean
            Dim oCallingAssembly As CallingAssembly

            Try
                oCallingAssembly = New CallingAssembly

                sCurrentDir = oCallingAssembly.Directory

                ' Under a w3wp or WebDev process the log folder is the "log" folder beside the
                ' assembly directory's parent; otherwise it is a "log" subfolder of it.
                If (Process.GetCurrentProcess().ProcessName.StartsWith("w3wp") Or Process.GetCurrentProcess().ProcessName.StartsWith("WebDev")) Then
                    sLogFolder = sCurrentDir & "\..\log"
                Else
                    sLogFolder = sCurrentDir & LOG_FOLDER
                End If

                If (Not Directory.Exists(sLogFolder)) Then

                    Directory.CreateDirectory(sLogFolder)

                End If
            Catch
                ' If the folder cannot be created, records are written directly into the assembly
                ' directory.
                sLogFolder = sCurrentDir
            End Try

            Try
                ' The base name comes from GetLogFileName; for a domain named Worker.exe the event
                ' file is "Events_Worker.exe" plus ".TSV".
                Select Case iFileType
                    Case FileType.ErrorFile
                        sFileName = GetLogFileName(sAssemblySource)

                    Case FileType.EventFile
                        sFileName = EVENT_FILE_PREFIX & GetLogFileName(sAssemblySource)

                    Case FileType.SqlTraceFile
                        sFileName = SQL_QUERIES_TRACE_FILE_PREFIX & GetLogFileName(sAssemblySource)
                End Select

                oStreamWriter = GetStreamWriter(sLogFolder, sFileName, bExistsFile)
                ' Lines end in CRLF on every platform, as Utilities.ReadLinesFile reads them.
                oStreamWriter.NewLine = vbCrLf

                ' Headers go only into a file that did not exist before opening, or one that
                ' GetStreamWriter has just emptied after archiving.
                If Not bExistsFile Then
                    WriteHeaders(oStreamWriter, iFileType)
                End If

                sData = sTextWithoutLF(sData)

                oStreamWriter.WriteLine(sData)
                oStreamWriter.Flush()
                oStreamWriter.Close()
            Catch Exc As Exception
                ' The event log source is the file name, and the message gives the folder that
                ' could not be written.
                SaveInMachineApplicationLog(sFileName, UNABLE_TO_SAVE_DATA & sLogFolder, EventLogEntryType.Error)
            Finally
                ' Also when writing failed, so the file is not held open until the writer is collected.
                If oStreamWriter IsNot Nothing Then
                    Try
                        oStreamWriter.Close()
                    Catch
                    End Try
                End If
                oStreamWriter = Nothing
                oCallingAssembly = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Function that obtains the file and returns the StreamWriter object
        ''' </summary>
        ''' <param name="sLogFolder">Name of the log folder</param>
        ''' <param name="sLogFileName">Name of the log file</param>
        ''' <returns>
        ''' StreamWriter object
        ''' </returns>
        Private Shared Function GetStreamWriter(ByVal sLogFolder As String, ByVal sLogFileName As String, ByRef bExistsLogFile As Boolean) As StreamWriter
            ' Tries up to three names, for example w3svc.TSV, then w3svc2.TSV, then w3svc3.TSV,
            ' moving on whenever opening throws (for instance, a file locked by another process).
            ' bExistsLogFile reports whether the file that was finally opened existed beforehand.
            Dim oStreamWriter As StreamWriter
            Dim bFileInUse As Boolean
            Dim iNumLogFiles As Byte
            Dim sLogFile As String

            iNumLogFiles = 1

            Try
                sLogFile = sLogFolder & "\" & sLogFileName & EXT_FILE
                bFileInUse = True

                While bFileInUse
                    Try
                        bExistsLogFile = File.Exists(sLogFile)
                        ' The writer is opened in append mode, so existing records are kept.
                        oStreamWriter = New StreamWriter(sLogFile, True)
                        bFileInUse = False
                    Catch
                        iNumLogFiles += 1

                        ' After the third failure the loop ends without a writer, and iNumLogFiles
                        ' is left at 4, which skips the size check below.
                        If iNumLogFiles > 3 Then
                            bFileInUse = False
                        Else
                            sLogFile = sLogFolder & "\" & sLogFileName & iNumLogFiles.ToString() & EXT_FILE
                        End If
                    End Try
                End While

                ' The size check runs only on a pre-existing file that was opened within the three
                ' attempts.
                If bExistsLogFile And iNumLogFiles <= 3 Then

                    If (New FileInfo(sLogFile)).Length > MAX_LENGTH Then
                        bExistsLogFile = False
                        oStreamWriter.Close()
                        ' The full file is closed, archived and replaced by an empty one.
                        ' bExistsLogFile is set to False so the caller writes a fresh header row.
                        oStreamWriter = GetEmptyStreamWriter(sLogFile)
                    End If
                End If
            Catch
                ' Any other failure in this method falls back to a Fail_Proof_Log_ file in the
                ' same folder, opened for append.
                oStreamWriter = New StreamWriter(sLogFolder & "\" & FAIL_PROOF_PREFIX & sLogFileName & EXT_FILE, True)
            End Try

            Return oStreamWriter

        End Function

        ''' <summary>
        ''' Archives the full log by copying it to a time-stamped name, then deletes it and returns
        ''' a writer on a new empty file at the original path.
        ''' </summary>
        Private Shared Function GetEmptyStreamWriter(ByVal sLogFileName As String) As StreamWriter
            Dim sNewName As String
            Dim bError As Boolean

            Try
                ' The archive name is the log name without ".TSV", plus "_", plus the current date
                ' and time in the culture's default format, plus ".TSV".
                ' The "/" and ":" of the date text become "_"; the folder part is left as it is.
                sNewName = sLogFileName.Substring(0, (sLogFileName.Length - EXT_FILE.Length)) & "_" & DateTime.Now.ToString().Replace("/", "_").Replace(":", "_") & EXT_FILE

                ' Overwrite is allowed, so two archives made within the same second share one name
                ' and the later copy replaces the earlier.
                File.Copy(sLogFileName, sNewName, True)

                bError = False
            Catch
                bError = True
            End Try

            Try
                ' When the copy failed, the original file is kept and the function returns
                ' Nothing; the caller's next write then lands in SaveDataInFile's Catch.
                If Not bError Then
                    File.Delete(sLogFileName)
                    ' Without the append flag, this writer starts a new empty file.
                    Return New StreamWriter(sLogFileName)
                End If
            Catch

            End Try

        End Function


        ''' <summary>
        ''' Function that writes the headers in the logfile
        ''' </summary>
        ''' <param name="oStreamWriter">Streamwriter object</param>
        Private Shared Sub WriteHeaders(ByRef oStreamWriter As StreamWriter, ByVal iFileType As FileType)
            On Error Resume Next

            Dim sHeaders As String


            ' The five shared columns match what GetLogLineHeader produces, so every file type
            ' starts with the same layout.
            sHeaders = "DATE" & vbTab & _
                      "USER" & vbTab & _
                      "MACHINE NAME" & vbTab & _
                      "OSVERSION" & vbTab & _
                      "CLR VERSION" & vbTab

            Select Case iFileType

                Case FileType.ErrorFile

                    sHeaders = sHeaders & "DESCRIPTION" & vbTab & _
                                         "ASSEMBLY" & vbTab & _
                                         "CLASS/MODULE" & vbTab & _
                                         "METHOD" & vbTab & _
                                         "LINE" & vbTab & _
                                         "STATEMENT"

                Case FileType.EventFile

                    sHeaders = sHeaders & "DESCRIPTION" & vbTab & _
                                      "COMMENTS"
                Case FileType.SqlTraceFile
                    ' A trace record is the head followed by the SQL text, so it has one extra
                    ' column.
                    sHeaders = sHeaders & "QUERY"

            End Select

            oStreamWriter.WriteLine(sHeaders)
            oStreamWriter.Flush()

            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Function that removes the CRLF, CR and LF line breaks from a text
        ''' </summary>
        ''' <param name="sText">String to evaluate</param>
        ''' <returns>String evaluated</returns>
        Private Shared Function sTextWithoutLF(ByVal sText As String) As String
            ' For Nothing input the first Replace fails, the function returns Nothing, and the
            ' caller writes an empty line.
            On Error Resume Next


            Dim sTextReplace As String

            ' CRLF is removed first, then any lone CR or LF, so no line break is left in the record.
            sTextReplace = sText.Replace(vbCrLf, "")
            sTextReplace = sTextReplace.Replace(vbCr, "")
            sTextReplace = sTextReplace.Replace(vbLf, "")

            On Error GoTo 0

            Return sTextReplace

        End Function

        ''' <summary>
        ''' Function that gets error origin from an exception
        ''' </summary>
        ''' <param name="sExceptionTrace">Exception's trace with [Line] property populated</param>
        ''' <param name="sSourceCodeLine">Origin's code line</param>
        ''' <param name="sClassSource">Class source</param>
        ''' <param name="sFunctionSource">Function name</param>
        Private Shared Sub GetErrorOriginFromException(ByVal sExceptionTrace As String, _
                        ByRef sSourceCodeLine As String, ByRef sClassSource As String, ByRef sFunctionSource As String)

            Dim sSplitLineCode() As String = {"("}
            Dim sSplitTraceOrigin() As String

            Dim iPosition As Integer
            Dim sLastTraceLine As String

            Dim sLineParts(1) As String

            ' On any parse failure the remaining statements are skipped or fail in turn, leaving
            ' the ByRef outputs as they were.
            On Error Resume Next

            sExceptionTrace = sExceptionTrace.Trim
            iPosition = sExceptionTrace.LastIndexOf("at ")

            sLastTraceLine = sExceptionTrace.Substring(iPosition + 3)
            sLastTraceLine = sLastTraceLine.Trim

            ' " in " appears only when the frame has a file and line. Without it IndexOf returns
            ' -1, Substring throws, and the outputs stay unset.
            iPosition = sLastTraceLine.IndexOf(" in ")

            sLineParts(0) = sLastTraceLine.Substring(0, iPosition)

            sLineParts(1) = sLastTraceLine.Substring(iPosition + 4)

            ' Split on dots gives {"NS","Orders","Load(Int32 id)"}: the next-to-last part is the
            ' class ("Orders") and the last is the method.
            sSplitTraceOrigin = sLineParts(0).Split(".")

            sClassSource = sSplitTraceOrigin(sSplitTraceOrigin.Length - 2)
            sFunctionSource = sSplitTraceOrigin(sSplitTraceOrigin.Length - 1)

            ' Cutting at "(" drops the parameter list, so "Load(Int32 id)" becomes "Load".
            sFunctionSource = sFunctionSource.Split(sSplitLineCode, System.StringSplitOptions.None)(0)

            iPosition = sLineParts(1).IndexOf(":line")

            sSourceCodeLine = sLineParts(1).Substring(iPosition + 5).Trim

            On Error GoTo 0

        End Sub

#End Region

        ''' <summary>
        ''' The name is the current application domain's friendly name. Any name containing "w3svc",
        ''' in any case, collapses to "w3svc".
        ''' </summary>
        Private Shared Function GetLogFileName(ByVal sLogFileNameForWebApps As String) As String

            On Error Resume Next

            Dim sDomainName As String

            If (System.AppDomain.CurrentDomain.FriendlyName.ToLower.IndexOf("w3svc") > -1) Then
                sDomainName = "w3svc"
            Else
                sDomainName = System.AppDomain.CurrentDomain.FriendlyName
            End If

            Return sDomainName

            On Error GoTo 0

        End Function

#Region "Public Functions"
        ''' <summary>
        ''' Function that deletes log files which date of creation is prior to the date 
        ''' received as parameter
        ''' </summary>
        ''' <param name="dtFechaCaducidad">Date on which decide 
        ''' whether the file must be deleted or not</param>
        Public Shared Sub DeleteOldFilesLog(ByVal dtFechaCaducidad As DateTime)
            ' Deletes every .TSV file in the log folder, including numbered, archived and
            ' Fail_Proof_Log_ files, when its last write time is before the given date.
            Dim sFiles() As String
            Dim sLogFolder As String
            Dim sCurrentDir As String
            Dim sFileName As String
            Dim oFileInfo As FileInfo
            Dim oCallingAssembly As CallingAssembly = New CallingAssembly
            Try
                sCurrentDir = oCallingAssembly.Directory
                ' Only the log folder that SaveDataInFile writes to is scanned: one level above the
                ' assembly directory for w3wp or WebDev, else its "log" subfolder.
                If (Process.GetCurrentProcess().ProcessName.StartsWith("w3wp") Or Process.GetCurrentProcess().ProcessName.StartsWith("WebDev")) Then
                    sLogFolder = sCurrentDir & "\..\log"
                Else
                    sLogFolder = sCurrentDir & LOG_FOLDER
                End If

                ' A missing folder leaves sFiles as Nothing, so nothing is deleted and no error is
                ' raised.
                If Directory.Exists(sLogFolder) Then
                    sFiles = Directory.GetFiles(sLogFolder)
                End If

                If sFiles IsNot Nothing Then
                    For Each sFileName In sFiles
                        If File.Exists(sFileName) Then
                            oFileInfo = New FileInfo(sFileName)
                            ' Extension includes the dot, so only files whose extension matches
                            ' ".TSV" are removed.
                            If oFileInfo.Extension = EXT_FILE Then

                                ' The test is strict: a file last written exactly at
                                ' dtFechaCaducidad is kept.
                                If oFileInfo.LastWriteTime < dtFechaCaducidad Then

                                    oFileInfo.Delete()

                                End If
                            End If
                        End If
                        oFileInfo = Nothing
                    Next
                End If
            Catch ex As LogSavedException
                Throw ex

            Catch exc As Exception
                Throw exc

            End Try
        End Sub

        ''' <summary>
        ''' As we have to do tracking of the errors, we will collect the last lines of errors
        ''' that will be sent to the SOP System 
        ''' </summary>
        Public Shared Function ReadClientLogOnError() As String
            ' Collects the newest lines of the error, event and SQL trace files and labels each
            ' block with its file name. When the folder or all three files are absent, the result
            ' stays Nothing.
            Dim sLogFolder As String
            Dim sCurrentDir As String
            Dim sCurrentAsm As String

            Dim sEventFileName As String
            Dim sEventFile As String

            Dim sLinesToReturn As String
            Dim oCallingAssembly As CallingAssembly

            oCallingAssembly = New CallingAssembly

            Try

                sCurrentDir = oCallingAssembly.Directory
                ' Names and folder are those of the plain first-choice files written by
                ' SaveDataInFile. Numbered and archived files are not read.
                sCurrentAsm = GetLogFileName(System.AppDomain.CurrentDomain.FriendlyName)

                If (Process.GetCurrentProcess().ProcessName.StartsWith("w3wp") Or Process.GetCurrentProcess().ProcessName.StartsWith("WebDev")) Then
                    sLogFolder = sCurrentDir & "\..\log"
                Else
                    sLogFolder = sCurrentDir & LOG_FOLDER
                End If

                If Directory.Exists(sLogFolder) Then
                    'Reading of the text in the last lines of the last log file
                    sEventFileName = sCurrentAsm & EXT_FILE
                    ' The file name is passed as a search pattern; the first match is read.
                    If Directory.GetFiles(sLogFolder, sEventFileName).Length > 0 Then
                        sEventFile = Directory.GetFiles(sLogFolder, sEventFileName)(0)
                        sLinesToReturn = sLinesToReturn & "Log Archivo (" & sEventFileName & "):"
                        ' The line count comes from the NumLineasLeerLog setting, and True asks
                        ' ReadLinesFile for the last lines, joined with " | ". Because it splits
                        ' on CR, each line after the first keeps a leading LF, and the text after
                        ' the final CRLF counts as a line of its own.
                        sLinesToReturn = sLinesToReturn & Utilities.ReadLinesFile(sEventFile, System.Configuration.ConfigurationSettings.AppSettings("NumLineasLeerLog"), True)
                        sLinesToReturn = sLinesToReturn & vbCrLf
                        sLinesToReturn = sLinesToReturn & vbCrLf
                    End If

                    ' Same block for the Events_ file.
                    sEventFileName = EVENT_FILE_PREFIX & sCurrentAsm & EXT_FILE
                    If Directory.GetFiles(sLogFolder, sEventFileName).Length > 0 Then
                        sEventFile = Directory.GetFiles(sLogFolder, sEventFileName)(0)
                        sLinesToReturn = sLinesToReturn & "Log Archivo (" & sEventFileName & "):"
                        sLinesToReturn = sLinesToReturn & Utilities.ReadLinesFile(sEventFile, System.Configuration.ConfigurationSettings.AppSettings("NumLineasLeerLog"), True)
                        sLinesToReturn = sLinesToReturn & vbCrLf
                        sLinesToReturn = sLinesToReturn & vbCrLf
                    End If

                    ' Same block for the SqlQueries_ file, which exists only if tracing was ever
                    ' on.
                    sEventFileName = SQL_QUERIES_TRACE_FILE_PREFIX & sCurrentAsm & EXT_FILE
                    If Directory.GetFiles(sLogFolder, sEventFileName).Length > 0 Then
                        sEventFile = Directory.GetFiles(sLogFolder, sEventFileName)(0)
                        sLinesToReturn = sLinesToReturn & "Log Archivo (" & sEventFileName & "):"
                        sLinesToReturn = sLinesToReturn & Utilities.ReadLinesFile(sEventFile, System.Configuration.ConfigurationSettings.AppSettings("NumLineasLeerLog"), True)
                        sLinesToReturn = sLinesToReturn & vbCrLf
                        sLinesToReturn = sLinesToReturn & vbCrLf
                    End If
                End If


            Catch ex As LogSavedException
                Throw ex
            Catch exc As Exception
                Throw exc
            End Try
            ' Each block is "Log Archivo (name):", then the lines, then two CRLFs, in the order
            ' error, event, trace.
            Return sLinesToReturn
        End Function
#End Region

    End Class

End Namespace
