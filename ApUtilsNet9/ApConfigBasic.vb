Imports System.IO

''' <summary>
''' Base of <see cref="ApConfigG">ApConfigG</see>: the shared helpers every configuration class
''' uses (log file, message boxes, hashtable lookups, paths and files). All members are Shared.
''' </summary>
Public Class ApConfigBasic

    ''' <summary>Folder of the application (with a trailing backslash); the config files lie here.</summary>
    Public Shared m_AppPath As String = ""
    ''' <summary>Debug level; bit 0 writes timings to the log.</summary>
    Public Shared ProgDebugLevel As Integer
    ''' <summary>When set, messages go to the log instead of a message box.</summary>
    Public Shared bSilent As Boolean

    Private Shared m_LogWriter As StreamWriter
    Private Shared m_LogFileName As String = ""

    ''' <summary>The full name of the open log file, or "".</summary>
    Public Shared ReadOnly Property LogFileName() As String
        Get
            Return m_LogFileName
        End Get
    End Property

    ''' <summary>
    ''' Returns the application folder with a trailing backslash, taken from the location of this
    ''' assembly the first time and kept in m_AppPath.
    ''' </summary>
    Public Shared Function getAppPath() As String
        If m_AppPath = "" Then
            m_AppPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
            If Right(m_AppPath, 1) <> "\" Then m_AppPath = m_AppPath & "\"
        End If
        Return m_AppPath
    End Function

    ''' <summary>
    ''' Opens (appends to) the log file [LogFileHd]_[yyyyMMdd].log in LogFilePath, or in the
    ''' application folder when no path is given. Returns True when the log is open.
    ''' </summary>
    Public Shared Function openLogFile(Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "") As Boolean
        Try
            If LogFilePath = "" Then LogFilePath = getAppPath()
            Dim bCreated As Boolean
            If Not makeSureDirExist(LogFilePath, bCreated) Then Return False
            If Right(LogFilePath, 1) <> "\" And Right(LogFilePath, 1) <> "/" Then LogFilePath = LogFilePath & "\"
            If m_LogWriter IsNot Nothing Then m_LogWriter.Close()
            m_LogFileName = LogFilePath & LogFileHd & "_" & Format(Now, "yyyyMMdd") & ".log"
            m_LogWriter = New StreamWriter(m_LogFileName, True)
            m_LogWriter.WriteLine("---- log opened @" & Now)
            m_LogWriter.Flush()
            Return True
        Catch ex As Exception
            m_LogWriter = Nothing
            m_LogFileName = ""
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a line to the open log file. bAddTime appends the time of day; nStartTicks > 0
    ''' appends the seconds elapsed since that tick count; bFlush writes it through at once.
    ''' Without an open log nothing is written.
    ''' </summary>
    Public Shared Sub write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nStartTicks As Long = -1, Optional ByVal bFlush As Boolean = True)
        Try
            If m_LogWriter Is Nothing Then Exit Sub
            If bAddTime Then sMsg = sMsg & " @" & Now
            If nStartTicks > 0 Then sMsg = sMsg & " ds=" & (Now.Ticks - nStartTicks) / 10000000 & "s"
            SyncLock m_LogWriter
                m_LogWriter.WriteLine(sMsg)
                If bFlush Then m_LogWriter.Flush()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows a message box (or writes the message to the log when bSilent is set) and returns the
    ''' button pressed. bAddTime and nStartTicks extend the message as in write2Log.
    ''' </summary>
    Public Shared Function ShowMsg(ByVal sMsg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal sTitle As String = "", Optional ByVal bAddTime As Boolean = False, Optional ByVal nStartTicks As Long = -1) As MsgBoxResult
        Try
            If bAddTime Then sMsg = sMsg & " @" & Now
            If nStartTicks > 0 Then sMsg = sMsg & " ds=" & (Now.Ticks - nStartTicks) / 10000000 & "s"
            If bSilent Then
                write2Log(sMsg, False, -1, True)
                Return MsgBoxResult.Ok
            End If
            If sTitle = "" Then sTitle = Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Return MsgBox(sMsg, style, sTitle)
        Catch ex As Exception
            write2Log("ShowMsg: " & sMsg & ", " & ex.ToString, False, -1, True)
            Return MsgBoxResult.Cancel
        End Try
    End Function

    ''' <summary>The value under the key as a string, or sDefault when the key is missing or empty.</summary>
    Public Shared Function HashtableGetString(ByVal ht As Hashtable, ByVal key As Object, Optional ByVal sDefault As String = "") As String
        Dim o As Object = HashtableGetValue(ht, key, sDefault, False)
        If o Is Nothing OrElse IsDBNull(o) Then Return sDefault
        Return CStr(o)
    End Function

    ''' <summary>
    ''' The value under the key, or oDefault when the key is missing; bAddKey then adds the key
    ''' with oDefault as its value.
    ''' </summary>
    Public Shared Function HashtableGetValue(ByVal ht As Hashtable, ByVal key As Object, Optional ByVal oDefault As Object = Nothing, Optional ByVal bAddKey As Boolean = False) As Object
        Try
            If ht Is Nothing OrElse key Is Nothing Then Return oDefault
            If ht.ContainsKey(key) Then Return ht(key)
            If bAddKey Then ht.Add(key, oDefault)
        Catch ex As Exception
        End Try
        Return oDefault
    End Function

    ''' <summary>
    ''' Sets the value under the key, adding the key when missing. Returns False on failure, which
    ''' bShowErr also reports in a message.
    ''' </summary>
    Public Shared Function HashtableAddValue(ByVal ht As Hashtable, ByVal key As Object, ByVal value As Object, Optional ByVal bShowErr As Boolean = False) As Boolean
        Try
            ht(key) = value
            Return True
        Catch ex As Exception
            If bShowErr Then ShowMsg("HashtableAddValue: " & ex.Message, MsgBoxStyle.OkOnly, "", False, -1)
            Return False
        End Try
    End Function

    Public Shared Function fileExist(ByVal sPath As String) As Boolean
        Try
            Return sPath <> "" AndAlso File.Exists(sPath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function dirExist(ByVal sPath As String) As Boolean
        Try
            Return sPath <> "" AndAlso Directory.Exists(sPath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the folder when it does not exist; bCreated tells whether it had to be created.
    ''' Returns True when the folder exists afterwards.
    ''' </summary>
    Public Shared Function makeSureDirExist(ByVal sPath As String, Optional ByRef bCreated As Boolean = False) As Boolean
        bCreated = False
        Try
            If dirExist(sPath) Then Return True
            Directory.CreateDirectory(sPath)
            bCreated = True
            Return True
        Catch ex As Exception
            write2Log("makeSureDirExist: " & sPath & ", " & ex.Message, False, -1, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits a full file name: sPath gets the folder (with its trailing separator), sName the
    ''' name without extension and sExt the extension without the dot. Returns the file name with
    ''' its extension.
    ''' </summary>
    Public Shared Function getFileName(ByVal sFullName As String, Optional ByRef sPath As String = "", Optional ByRef sName As String = "", Optional ByRef sExt As String = "") As String
        Dim n As Integer = Math.Max(InStrRev(sFullName, "\"), InStrRev(sFullName, "/"))
        sPath = Left(sFullName, n)
        Dim sFile As String = Mid(sFullName, n + 1)
        Dim k As Integer = InStrRev(sFile, ".")
        If k > 0 Then
            sName = Left(sFile, k - 1)
            sExt = Mid(sFile, k + 1)
        Else
            sName = sFile
            sExt = ""
        End If
        Return sFile
    End Function

    ''' <summary>The part of a qualified name after the last delimiter ("owner.roads" gives "roads").</summary>
    Public Shared Function GetBaseName(ByVal sName As String, Optional ByVal sDelimiter As String = ".") As String
        If sName Is Nothing Then Return ""
        Dim n As Integer = InStrRev(sName, sDelimiter)
        If n = 0 Then Return sName
        Return Mid(sName, n + Len(sDelimiter))
    End Function

    ''' <summary>
    ''' The date (shifted by the given years ... milliseconds) as yyyyMMdd, followed by _HHmmss when
    ''' bWithTime is set; fit for a file name.
    ''' </summary>
    Public Shared Function getDateTimeAsString(ByVal dt As Date, Optional ByVal bWithTime As Boolean = True, _
                                               Optional ByVal nYears As Integer = 0, Optional ByVal nMonths As Integer = 0, _
                                               Optional ByVal nDays As Integer = 0, Optional ByVal nHours As Integer = 0, _
                                               Optional ByVal nMinutes As Integer = 0, Optional ByVal nSeconds As Integer = 0, _
                                               Optional ByVal nMilliseconds As Integer = 0) As String
        dt = dt.AddYears(nYears).AddMonths(nMonths).AddDays(nDays).AddHours(nHours).AddMinutes(nMinutes).AddSeconds(nSeconds).AddMilliseconds(nMilliseconds)
        If bWithTime Then Return Format(dt, "yyyyMMdd_HHmmss")
        Return Format(dt, "yyyyMMdd")
    End Function

End Class
