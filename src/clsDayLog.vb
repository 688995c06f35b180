Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Defines a utility class for creating and writing to a log file whose name includes the current date.
''' For example, the file can be named "LogFile_20101026.txt"
''' The log file can auto-delete old log files
''' </summary>
''' <remarks></remarks>
Public Class clsDayLog
    Implements IDisposable
    Private mbDisposed As Boolean
    Private mListWriter As System.IO.StreamWriter
    Private mStreamOutput As System.IO.FileStream
    Private mOutputDirectory As String = String.Empty
    Private mNameBody As String = String.Empty
    Private mFullLogFilePath As String = String.Empty
    Private mDaysToKeepFiles As Integer
    Private mMaxLogLength As Integer
    Private mDateLastChecked As DateTime

    ''' <summary>
    ''' When true, additional debug lines will be written.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DebugLines() As Boolean
        Get
            Return mbDebugLines
        End Get
        Set(ByVal value As Boolean)
            mbDebugLines = value
        End Set
    End Property
    Private mbDebugLines As Boolean

    ''' <summary>
    ''' Prevents WriteLine from creating or appending to any file.
    ''' </summary>
    ''' <remarks>Has no effect on Trace messages</remarks>
    Public Property DisableLogWriting() As Boolean
        Get
            Return mbDisableLogWriting
        End Get
        Set(ByVal bValue As Boolean)
            mbDisableLogWriting = bValue
        End Set
    End Property
    Private mbDisableLogWriting As Boolean

    ''' <summary>
    ''' When true, Trace.WriteLine will be called with the output of each WriteLine
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property TraceOutput() As Boolean
        Get
            Return mbTraceOutput
        End Get
        Set(ByVal value As Boolean)
            mbTraceOutput = value
        End Set
    End Property
    Private mbTraceOutput As Boolean

    ''' <summary>
    ''' Text to prepend to trace output messages
    ''' Only used if TraceOutput = true.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TraceOutputPrefix() As String
        Get
            Return mTraceOutputPrefix
        End Get
        Set(ByVal value As String)
            If value = Nothing Then
                mTraceOutputPrefix = String.Empty
            Else
                mTraceOutputPrefix = value
            End If
        End Set
    End Property
    Private mTraceOutputPrefix As String = String.Empty


    ''' <summary>
    ''' This enum represents various types of log entries.
    ''' Not all are currently used.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum LOG_ENTRYTYPE As Integer
        ''' <summary>
        ''' Entries store these values as numbers, so renumbering changes what existing log
        ''' files mean.
        ''' </summary>
        LOGBIT_NONE = 0
        LOGBIT_USER_ACTION = 1
        LOGBIT_ERROR = 10
        LOGBIT_WARNING = 11
        LOGBIT_INFO = 12
        LOGBIT_COMM_STATS = 18
        LOGBIT_COMM_FAILURE = 19
        LOGBIT_COMM_DATATRANSMIT = 20
        LOGBIT_DB_STATS = 25
        LOGBIT_DB_QUERY = 26
        LOGBIT_DB_FAILURE = 27
        LOGBIT_INTERNAL_INFO = 30
    End Enum

    ''' <summary>
    ''' Static method to generate the log file name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateLogFileName(ByVal Name As String) As String
        Const DATEMASK As String = "yyyyMMdd"
        Dim sYMD As String

        ' The invariant culture keeps the date as Gregorian digits in any current culture. For
        ' example, 26 Oct 2010 gives "MyLogFile_20101026.txt".
        sYMD = DateTime.Today.ToString(DATEMASK, Globalization.CultureInfo.InvariantCulture())

        Return (Name & "_" & sYMD & ".txt")
    End Function


    ''' <summary>
    ''' Returns the complete log file path
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildLogFilePath() As String
        ' mOutputDirectory is always stored without a trailing separator, so the separator is
        ' added exactly once here.
        Return mOutputDirectory & Path.DirectorySeparatorChar & GenerateLogFileName(mNameBody)
    End Function ' End Function BuildLogFilePath()

    Private Sub AutoDelete(ByVal iDaysToKeep As Integer)

        Dim iIndex As Integer
        Dim fiFile As FileInfo
        Dim sYear As String
        Dim sMonth As String
        Dim sDay As String
        Dim diFiles As DirectoryInfo
        Dim finfoList() As FileInfo

        Dim sYMDOfFileDelta As String
        Dim sMatchName As String
        Dim dtDelta As DateTime

        ' Without a name body the search pattern would become "_*.txt" and match unrelated
        ' files in the directory, so nothing is deleted.
        If mNameBody Is Nothing OrElse Not mNameBody.Length > 0 Then
            Exit Sub
        End If

        Try
            ' A negative count is treated as the same number of days.
            iDaysToKeep = Math.Abs(iDaysToKeep)

            ' Subtracting whole days from the OLE Automation date moves the calendar date back
            ' by iDaysToKeep days.
            dtDelta = DateTime.FromOADate(DateTime.Today.ToOADate() - iDaysToKeep)

            sYear = dtDelta.Year.ToString(Globalization.CultureInfo.InvariantCulture())
            sMonth = dtDelta.Month.ToString(Globalization.CultureInfo.InvariantCulture())
            sMonth = sMonth.PadLeft(2, "0"c)
            sDay = dtDelta.Day.ToString(Globalization.CultureInfo.InvariantCulture())
            sDay = sDay.PadLeft(2, "0"c)

            ' Builds the same yyyyMMdd form as GenerateLogFileName so the compare below stays
            ' valid.
            sYMDOfFileDelta = sYear & sMonth & sDay
            sMatchName = mNameBody & "_" & "*" & ".txt"

            diFiles = New DirectoryInfo(mOutputDirectory)

            finfoList = diFiles.GetFiles(sMatchName, SearchOption.TopDirectoryOnly)
            iIndex = 0
            Do While (iIndex < finfoList.Length)
                fiFile = finfoList(iIndex)

                ' File names carry the date as yyyyMMdd, so an ordinal string compare orders
                ' them by date. For example, with 5 days kept and today 20101026, the cutoff
                ' is 20101021: "_20101020" is deleted and "_20101021" is kept.
                If String.Compare(fiFile.Name.Replace(mNameBody & "_", String.Empty).Replace(".txt", String.Empty), sYMDOfFileDelta, StringComparison.OrdinalIgnoreCase) < 0 Then
                    ' fiFile is older than sYMDOfFileDelta
                    ' The file datestamp is included in the filename

                    ' Append "Deleted" to the log file (if enabled), then close the file (to force a buffer flush)
                    If Not mListWriter Is Nothing Then
                        ' mListWriter stays set after CloseLogFile, so this only means a log
                        ' was opened at least once. The deletion note goes into the current
                        ' day's file.
                        If OpenLogFile(mFullLogFilePath, FileMode.Append) Then
                            mListWriter.WriteLine(DateTime.Now.TimeOfDay.ToString & ControlChars.Tab & "Deleted " & fiFile.FullName)
                            CloseLogFile()
                        End If
                        mDateLastChecked = DateTime.Today
                    End If

                    If fiFile.Exists Then
                        fiFile.Delete()
                    End If
                End If
                iIndex += 1
            Loop

        Catch ioErr As IO.IOException
            Trace.WriteLine("Error in clsDayLog.AutoDelete: " & ioErr.Message)
        Catch secErr As Security.SecurityException
            Trace.WriteLine("Error in clsDayLog.AutoDelete: " & secErr.Message)
        Catch authErr As UnauthorizedAccessException
            Trace.WriteLine("Error in clsDayLog.AutoDelete: " & authErr.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Determines the log file path and returns it 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName() As String
        Get
            Return BuildLogFilePath()
        End Get
    End Property

    ''' <summary>
    ''' Base directory that the logfile will be written to
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property FilePath() As String
        Get
            Return mOutputDirectory
        End Get
        Set(ByVal value As String)
            ' A new directory restarts the log file: the next WriteLine opens the day's file there
            ' and checks for AutoDelete(), as on the first write of a day.
            If value IsNot Nothing AndAlso Not value.Equals(String.Empty) Then
                mOutputDirectory = value
                mDateLastChecked = DateTime.MinValue
                If mOutputDirectory.EndsWith(System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    ' Removes the trailing separator so BuildLogFilePath does not double it.
                    mOutputDirectory = mOutputDirectory.Remove(mOutputDirectory.Length - 1, 1)
                End If
            End If
        End Set
    End Property

    Public Property NameBody() As String
        Get
            Return mNameBody
        End Get
        Set(ByVal value As String)
            ' In this comparison Nothing equals an empty string, so both are ignored. So is
            ' any name containing a directory separator, which keeps the log inside FilePath.
            If value <> Nothing AndAlso Not value.Contains(System.IO.Path.DirectorySeparatorChar) Then
                mNameBody = value

                ' The file name has changed; restart the file
                Dim sPath As String
                sPath = BuildLogFilePath()
                If System.IO.File.Exists(sPath) Then
                    ' An existing file for today is reused as-is, without a second header.
                    mFullLogFilePath = sPath
                Else
                    If OpenLogFile(sPath, FileMode.OpenOrCreate) Then
                        WriteFileHeader()
                        CloseLogFile()
                    End If
                End If
                ' Marks today as checked so the next WriteLine does not repeat the header and
                ' AutoDelete.
                mDateLastChecked = DateTime.Today

                ' No need to check for AutoDelete() because the date and NameBody have changed
            End If
        End Set
    End Property


    ''' <summary>
    ''' The clsDayLog class
    ''' </summary>
    ''' <remarks>
    ''' The constructor without any parameters
    ''' defaults FilePath to the temp folder and NameBody to a default name
    ''' </remarks>
    Public Sub New()
        MyBase.New()
        ' Default the path for the log directory
        Dim sTempPath As String = IO.Path.GetTempPath()
        ' If the temp folder cannot be found the directory stays empty, and BuildLogFilePath
        ' then yields a path beginning with a separator.
        If sTempPath.Length > 0 AndAlso Directory.Exists(sTempPath) Then
            mOutputDirectory = sTempPath
            If mOutputDirectory.EndsWith(System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                mOutputDirectory = mOutputDirectory.Remove(mOutputDirectory.Length - 1, 1)
            End If
        End If

        mNameBody = "MyLogFile"
        mTraceOutputPrefix = String.Empty

        mDaysToKeepFiles = 5
        mMaxLogLength = 16384
    End Sub

#Region " Open, Close, Flush Commands "
    Private Function OpenLogFile(ByVal strFullPath As String, ByVal eMode As IO.FileMode) As Boolean

        Dim bReturnStatus As Boolean

        Try

            ' Create the Output Stream
            ' This is a 2 step process because I want to specify the share 
            '  arguments, and my only options is to build from a stream

            mStreamOutput = New System.IO.FileStream(strFullPath, eMode, FileAccess.Write, FileShare.Write)
            mListWriter = New System.IO.StreamWriter(mStreamOutput)

            ' Autoflush is on
            ' This could be a liability in the future
            mListWriter.AutoFlush = True

            mFullLogFilePath = strFullPath
            bReturnStatus = True ' Success

        Catch argNullEx As ArgumentNullException
            Trace.WriteLine("Could not create or open logfile " & strFullPath)
            Trace.WriteLine("Method OpenLogFile exception: " & argNullEx.Message)

        Catch argEx As ArgumentException
            Trace.WriteLine("Could not create or open log file " & strFullPath)
            Trace.WriteLine("Method OpenLogFile exception: " & argEx.Message)

        Catch ioEx As IO.IOException
            Trace.WriteLine("Could not create or open log file " & strFullPath)
            Trace.WriteLine("Method OpenLogFile exception: " & ioEx.Message)

        Catch objectDisposedException As ObjectDisposedException
            Trace.WriteLine("Could not create or open log file " & strFullPath)
            Trace.WriteLine("Method OpenLogFile exception: " & objectDisposedException.Message)

        Catch nsEx As NotSupportedException
            Trace.WriteLine("Could not create or open log file " & strFullPath)
            Trace.WriteLine("Method OpenLogFile exception: " & nsEx.Message)

        End Try

        Return bReturnStatus

    End Function

    ' CloseLogFile
    '
    Private Sub CloseLogFile()

        ' The fields are not cleared, so later checks for Nothing still see the closed
        ' objects.
        If Not mListWriter Is Nothing Then
            mListWriter.Close()
        End If
        If Not mStreamOutput Is Nothing Then
            mStreamOutput.Close()
        End If

    End Sub ' End sub CloseLogFile

#End Region


    ''' <summary>
    ''' Number of days to keep files
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property DaysToKeepFiles() As Integer
        Get
            Return mDaysToKeepFiles
        End Get
        Set(ByVal value As Integer)
            ' Zero is accepted and deletes every file dated before today; negative values
            ' reset to 5.
            If value >= 0 Then
                mDaysToKeepFiles = value
            Else
                mDaysToKeepFiles = 5
            End If
        End Set
    End Property

#Region " Write Entry "

    ''' <summary>
    ''' Write a blank line to the log 
    ''' </summary>
    ''' <remarks>
    ''' Will not write a blank line if disableLogWriting = true,
    ''' but TraceOutput = true will cause a blank line to be written (without a timestamp)
    ''' </remarks>
    Public Sub WriteLine()
        WriteLine(String.Empty)
    End Sub

    ''' <summary>
    ''' Write the given line to the log with the given entry type
    ''' </summary>
    ''' <param name="sLogEntry"></param>
    ''' <remarks></remarks>
    Public Sub WriteLine(ByVal sLogEntry As String)

        ' Default to the info logging level
        WriteLine(LOG_ENTRYTYPE.LOGBIT_INFO, sLogEntry)

    End Sub

    ''' <summary>
    ''' Write the given line to the log with the given entry type
    ''' </summary>
    ''' <param name="lEntryType"></param>
    ''' <param name="sLogEntry"></param>
    ''' <remarks></remarks>
    Public Sub WriteLine(ByVal lEntryType As LOG_ENTRYTYPE, ByVal sLogEntry As String)

        Dim sEntryType As String

        If sLogEntry Is Nothing Then
            ' Convert undefined to an empty string
            sLogEntry = ""
        End If

        ' Trace output happens before the disable check and outside the lock, so it still runs
        ' when log writing is disabled.
        If mbTraceOutput Then
            Trace.WriteLine(mTraceOutputPrefix & ControlChars.Tab & sLogEntry)
        End If

        If mbDisableLogWriting Then
            Exit Sub
        End If

        Try
            ' Monitor.Enter is inside the Try, so the Finally releases the lock even on the
            ' early Exit Sub below.
            Monitor.Enter(Me)

            ' Make sure we have successfully determined the name of the current log file
            If NameBody.Length = 0 Then
                Dim asParts As String()
                ' The assembly's full name starts with its simple name before the first comma,
                ' and that name is used as the name body.
                asParts = Reflection.Assembly.GetExecutingAssembly.ToString.Split(","c)
                If asParts.Length = 0 Then
                    ' An error occurred
                    Exit Sub
                Else
                    ' Goes through the property so the new name's file is created and its
                    ' header written.
                    NameBody = asParts(0)
                End If
            End If

            ' mDateLastChecked starts as DateTime.MinValue, so the first write of each process
            ' and of each new day opens or creates the day's file, writes its header and runs
            ' AutoDelete.
            If Not (DateTime.Today = mDateLastChecked) Then
                ' Close the existing file
                CloseLogFile()

                ' We need to see if a new logfile must be created
                ' If it must be created, then OpenLogFile() will create it and write the header to it;
                ' an existing day's file is kept as it is, without a second header.
                If OpenLogFile(BuildLogFilePath(), FileMode.OpenOrCreate) Then
                    If mStreamOutput.Length = 0 Then WriteFileHeader()
                    CloseLogFile()
                End If

                ' Delete any files older than NumberOfDayToKeep days old
                ' The routine also verifies that each file begins with the Application Name and ends with .txt
                AutoDelete(mDaysToKeepFiles)
            End If

            ' mFullLogFilePath is set by OpenLogFile only on success, so this appends to the
            ' last file that opened successfully.
            If OpenLogFile(mFullLogFilePath, FileMode.Append) Then
                sEntryType = CInt(lEntryType).ToString
                ' Pads the numeric type to two digits, e.g. LOGBIT_USER_ACTION (1) is written
                ' as "01" and LOGBIT_ERROR as "10".
                sEntryType = sEntryType.PadLeft(2, "0"c)

                ' Error entries are never truncated. Other entries longer than mMaxLogLength
                ' (16384 by default) keep their first 16384 characters plus a marker.
                If lEntryType <> LOG_ENTRYTYPE.LOGBIT_ERROR Then
                    If sLogEntry.Length > mMaxLogLength Then
                        sLogEntry = sLogEntry.Substring(0, mMaxLogLength) & " ... <truncated>"
                    End If
                End If

                ' Each entry is one line: time of day, tab, two-digit type, tab, text.
                mListWriter.WriteLine(DateTime.Now.TimeOfDay.ToString & ControlChars.Tab & sEntryType & ControlChars.Tab & sLogEntry)

                mDateLastChecked = DateTime.Today
                CloseLogFile()


            End If

        Finally
            Monitor.Exit(Me)

        End Try

    End Sub

    Private Sub WriteFileHeader()

        If mbDisableLogWriting Then Exit Sub

        ' The header needs an open writer; it is written only right after OpenLogFile
        ' succeeds.
        If mListWriter Is Nothing Then Exit Sub

        mListWriter.WriteLine()
        mListWriter.WriteLine("#" & "".PadRight(90, "-"c))
        mListWriter.WriteLine("#")
        mListWriter.WriteLine("# " & "LogFile ")
        ' Records the full path of the opened file.
        mListWriter.WriteLine("#     " & mStreamOutput.Name)
        mListWriter.WriteLine("#")
        mListWriter.WriteLine("# " & "Application Name: " & mNameBody)
        mListWriter.WriteLine("# " & "Log file for the year " & DateTime.Now.Year.ToString(Globalization.CultureInfo.CurrentCulture) & ControlChars.CrLf)
        mListWriter.WriteLine("#")
        mListWriter.WriteLine("# ")
        mListWriter.WriteLine("# ")
        mListWriter.WriteLine("# " & "Start of Log: " & DateTime.Now.ToString(Globalization.CultureInfo.CurrentCulture))
        mListWriter.WriteLine("#")
        mListWriter.WriteLine("#" & "".PadRight(90, "-"c))
        mListWriter.WriteLine()
    End Sub

#End Region ' Write Entry 


    ' The bulk of this code comes from the page:
    '   http://msdn.microsoft.com/en-us/library/b1yfkh5e.aspx
    '
    ' Another useful page is:
    '   http://msdn.microsoft.com/en-us/library/fe6chd69.aspx


    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.mbDisposed Then
            If disposing Then
                ' Old files are purged once more on disposal, before the streams are released.
                AutoDelete(mDaysToKeepFiles)
                CloseLogFile()

                ' Dispose managed resources.
                If mStreamOutput IsNot Nothing Then
                    mStreamOutput.Dispose()
                    mStreamOutput = Nothing
                End If

                If mListWriter IsNot Nothing Then
                    mListWriter.Dispose()
                    mListWriter = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        mbDisposed = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
