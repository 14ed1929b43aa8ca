Imports System.IO

Friend Class Utilities

#Region "Funciones Sin clase asociada"

    ''' <summary>
    ''' Function that returns an header for the logs that use it 
    ''' which contains data about user, machine or date 
    ''' </summary>
    ''' <returns>string</returns>
    Friend Shared Function GetLogLineHeader() As String

        ' Returns five fields, each followed by a tab, so callers append the next column
        ' directly. The date uses the current culture's default format.
        Return Date.Now & vbTab & System.Security.Principal.WindowsIdentity.GetCurrent.Name & vbTab & _
        System.Environment.MachineName & vbTab & _
        System.Environment.OSVersion.ToString() & vbTab & _
        System.Environment.Version.ToString() & vbTab
    End Function

#End Region

#Region "File Reading"

    ''' <summary>
    ''' Function that returns a number of lines from a file
    ''' </summary>
    ''' <param name="sPathFile">Path's file</param>
    ''' <param name="iLines">Number of lines</param>
    ''' <returns>Lines read from the files</returns>
    Friend Shared Function ReadLinesFile(ByVal sPathFile As String, ByVal iLines As Integer, ByVal FromBeginOrEnd As Boolean) As String
        Dim reader As StreamReader
        Dim infoFile As String
        Dim infoFileSplit() As String
        Dim sLineasLeidas As String
        Dim iContador As Integer
        Try

            If File.Exists(sPathFile) Then
                'Ficheros ASCII
                reader = New StreamReader(sPathFile, True)
                ' The reader detects the encoding from a byte order mark if present.
                infoFile = reader.ReadToEnd()
                reader.Close()
                ' Split on CR only, so every piece after the first keeps the LF of its CRLF
                ' pair. Text ending in a line break yields a final piece holding only that LF.
                infoFileSplit = infoFile.Split(vbCr)
                ' The count is capped at the number of pieces. A zero or negative count reads
                ' nothing and returns Nothing.
                If iLines > infoFileSplit.Length Then
                    iLines = infoFileSplit.Length
                End If
                If FromBeginOrEnd Then
                    Do While iLines >= 1
                        ' Lines come from the end in file order. Example: with 5 pieces and
                        ' iLines 2, pieces 3 and 4 are returned, each followed by " | ".
                        sLineasLeidas = sLineasLeidas & infoFileSplit(infoFileSplit.Length - iLines)
                        sLineasLeidas = sLineasLeidas & " | "
                        iLines = iLines - 1
                    Loop
                Else
                    For iContador = 0 To iLines - 1
                        sLineasLeidas = sLineasLeidas & infoFileSplit(iContador)
                        sLineasLeidas = sLineasLeidas & " | "
                    Next

                End If

            End If
        Catch ex As LogSavedException
            Throw ex
        Catch exc As Exception
            Throw exc
        End Try
        Return sLineasLeidas
    End Function

#End Region

End Class
