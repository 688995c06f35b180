' Each test works in a fresh temporary folder of its own. The tests share Trace.Listeners, so they
' stay in this one class: xunit runs the tests of one class one after another.
Public Class DayLogTests
    Implements IDisposable

    ''' <summary>
    ''' xunit builds a new class instance for every test, so each test gets its own empty temporary
    ''' folder here, and Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly mFolder As String = Directory.CreateTempSubdirectory("DayLogTests").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so it also removes the log files and the "other" subfolder that
        ' a test creates inside.
        Directory.Delete(mFolder, True)
    End Sub

    ' A log in the test's folder under the default name body, so that its first write starts the day.
    Private Function NewLog() As clsDayLog
        Dim log As New clsDayLog()
        ' No NameBody is set here, so tests that pair this with DatedFile("MyLogFile", ...) expect
        ' that name to match the log's default.
        log.FilePath = mFolder
        Return log
    End Function

    Private Function DatedFile(ByVal sName As String, ByVal iDaysAgo As Integer) As String
        ' The name is the base name, an underscore, yyyyMMdd in invariant digits and ".txt". For
        ' example, iDaysAgo = 0 gives today's file, which the log should reuse rather than start
        ' again.
        Dim sPath As String = Path.Combine(mFolder, sName & "_" & DateTime.Today.AddDays(-iDaysAgo).ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".txt")
        ' The single line "old" lets a test check that the log appended to the file instead of
        ' replacing it.
        File.WriteAllText(sPath, "old" & Environment.NewLine)
        Return sPath
    End Function

    ' The lines of a log file below its header.
    Private Shared Function Entries(ByVal sPath As String) As String()
        ' Header lines start with "#", and blank lines around the header are dropped.
        Return File.ReadAllLines(sPath).Where(Function(sLine) sLine.Length > 0 AndAlso Not sLine.StartsWith("#")).ToArray()
    End Function

    <Fact>
    Public Sub GenerateLogFileName_NamesTodaysFileInGregorianDigits()
        Dim savedCulture As CultureInfo = CultureInfo.CurrentCulture
        ' th-TH formats dates in the Thai Buddhist calendar by default, so a year taken from the
        ' current culture would not match the Gregorian year.
        CultureInfo.CurrentCulture = New CultureInfo("th-TH")
        Try
            Dim dtToday As DateTime = DateTime.Today
            ' Year, Month and Day of a DateTime are Gregorian whatever the culture is, so this
            ' expected name is independent of th-TH.
            Assert.Equal(String.Format(CultureInfo.InvariantCulture, "App_{0:D4}{1:D2}{2:D2}.txt", dtToday.Year, dtToday.Month, dtToday.Day), clsDayLog.GenerateLogFileName("App"))
        Finally
            ' Other tests in the class run afterwards and must see the original culture again.
            CultureInfo.CurrentCulture = savedCulture
        End Try
    End Sub

    <Fact>
    Public Sub NameBody_StartsTheDaysFileWithItsHeaderInFilePathAndFilePathMovesIt()
        Using log As New clsDayLog()
            log.FilePath = mFolder & Path.DirectorySeparatorChar
            log.NameBody = "App"

            Dim sExpected As String = Path.Combine(mFolder, clsDayLog.GenerateLogFileName("App"))
            Assert.Equal(mFolder, log.FilePath)
            Assert.Equal(sExpected, log.FileName)
            Dim asLines As String() = File.ReadAllLines(sExpected)
            ' The header is expected to name the full file path after "#" and five spaces.
            Assert.Contains("#     " & sExpected, asLines)
            Assert.Contains("# Application Name: App", asLines)

            Dim sOther As String = Directory.CreateDirectory(Path.Combine(mFolder, "other")).FullName
            log.WriteLine("first")
            log.FilePath = sOther
            log.WriteLine("second")
            Assert.Equal(Path.Combine(sOther, clsDayLog.GenerateLogFileName("App")), log.FileName)
            ' Single() expects only "second" in the new folder's file, so "first" stayed in the
            ' old folder's file.
            Assert.EndsWith(vbTab & "second", Entries(log.FileName).Single())
        End Using
    End Sub

    <Fact>
    Public Sub NameBody_ReusesTheDaysFileAndIgnoresEmptyOrPathNames()
        Dim sPath As String = DatedFile("App", 0)
        Using log As clsDayLog = NewLog()
            log.NameBody = "App"
            ' An empty name and a name that holds a directory separator are both expected to leave
            ' NameBody at "App".
            log.NameBody = ""
            log.NameBody = "sub" & Path.DirectorySeparatorChar & "App"
            log.WriteLine("later")
            Assert.Equal("App", log.NameBody)
        End Using
        Dim asLines As String() = File.ReadAllLines(sPath)
        ' Exactly two lines means the existing day's file got no header: only the new entry was
        ' added after "old".
        Assert.Equal(2, asLines.Length)
        Assert.Equal("old", asLines(0))
        Assert.EndsWith(vbTab & "later", asLines(1))
    End Sub

    <Fact>
    Public Sub WriteLine_StartsTheDaysFileWithItsHeaderAndWritesOneLineAnEntry()
        Using log As clsDayLog = NewLog()
            log.WriteLine("info entry")
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_ERROR, "error entry")
            log.WriteLine()

            Assert.StartsWith(Environment.NewLine & "#----", File.ReadAllText(log.FileName))
            Dim asEntries As String() = Entries(log.FileName)
            Assert.Equal(3, asEntries.Length)
            Assert.Matches("^\d\d:\d\d:\d\d(\.\d+)?\t12\tinfo entry$", asEntries(0))
            Assert.Matches("^\d\d:\d\d:\d\d(\.\d+)?\t10\terror entry$", asEntries(1))
            Assert.Matches("^\d\d:\d\d:\d\d(\.\d+)?\t12\t$", asEntries(2))
        End Using
    End Sub

    <Fact>
    Public Sub WriteLine_KeepsWhatAnEarlierRunWroteToTheDaysFile()
        Dim sPath As String = DatedFile("MyLogFile", 0)
        Using log As clsDayLog = NewLog()
            log.WriteLine("later entry")
        End Using
        Dim asLines As String() = File.ReadAllLines(sPath)
        Assert.Equal("old", asLines(0))
        Assert.EndsWith(vbTab & "later entry", asLines.Last())
    End Sub

    <Fact>
    Public Sub WriteLine_TruncatesLongEntriesButNotErrors()
        ' 16384 characters is expected to be the largest entry written whole. One character more
        ' is cut back to this length plus " ... <truncated>", but errors are never cut.
        Dim sFull As String = New String("a"c, 16384)
        Using log As clsDayLog = NewLog()
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_WARNING, sFull)
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_WARNING, sFull & "b")
            log.WriteLine(clsDayLog.LOG_ENTRYTYPE.LOGBIT_ERROR, sFull & "b")

            Dim asEntries As String() = Entries(log.FileName)
            Assert.EndsWith(vbTab & "11" & vbTab & sFull, asEntries(0))
            Assert.EndsWith(vbTab & "11" & vbTab & sFull & " ... <truncated>", asEntries(1))
            Assert.EndsWith(vbTab & "10" & vbTab & sFull & "b", asEntries(2))
        End Using
    End Sub

    <Fact>
    Public Sub TraceOutput_EchoesEntriesAlsoWhenLogWritingIsDisabled()
        Dim traced As New StringWriter()
        Dim listener As New TextWriterTraceListener(traced)
        Trace.Listeners.Add(listener)
        Try
            Using log As clsDayLog = NewLog()
                log.DisableLogWriting = True
                ' TraceOutput is still off here, so this entry must not reach the listener.
                log.WriteLine("untraced entry")
                log.TraceOutput = True
                log.TraceOutputPrefix = "App"
                log.WriteLine("traced entry")
            End Using
        Finally
            ' Trace.Listeners is shared, so the listener is removed even when the test fails.
            Trace.Listeners.Remove(listener)
        End Try
        ' The traced form is the prefix, a tab and the message. DisableLogWriting means no file is
        ' created at all.
        Assert.Equal("App" & vbTab & "traced entry" & Environment.NewLine, traced.ToString())
        Assert.Empty(Directory.GetFiles(mFolder))
    End Sub

    <Fact>
    Public Sub FirstWriteOfTheDay_DeletesOnlyThisNamesFilesOlderThanDaysToKeep()
        ' With the default retention, the file from six days ago is expected to go, while the one
        ' from five days ago and a file of another name stay.
        Dim sOld As String = DatedFile("MyLogFile", 6)
        Dim sKept As String = DatedFile("MyLogFile", 5)
        Dim sOther As String = DatedFile("Other", 6)
        Using log As clsDayLog = NewLog()
            log.WriteLine("entry")

            Assert.False(File.Exists(sOld))
            Assert.True(File.Exists(sKept))
            Assert.True(File.Exists(sOther))
            ' Each deleted file is recorded in today's log as "Deleted " followed by its path.
            Assert.Contains(Entries(log.FileName), Function(sLine) sLine.EndsWith(vbTab & "Deleted " & sOld))
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_DeletesOldFilesAndNegativeDaysToKeepMeansFive()
        Dim sOld, sKept As String
        Dim log As clsDayLog = NewLog()
        ' A negative value is expected to act as 5.
        log.DaysToKeepFiles = -3
        log.WriteLine("entry")
        ' These files are created after the first write, so only the cleanup run by Dispose can
        ' delete them.
        sOld = DatedFile("MyLogFile", 6)
        sKept = DatedFile("MyLogFile", 4)
        log.Dispose()

        Assert.False(File.Exists(sOld))
        Assert.True(File.Exists(sKept))
        Assert.Contains(Entries(log.FileName), Function(sLine) sLine.EndsWith(vbTab & "Deleted " & sOld))
    End Sub

    <Fact>
    Public Sub DaysToKeepFilesZero_KeepsTodaysFileOnly()
        Dim sYesterday As String = DatedFile("MyLogFile", 1)
        Using log As clsDayLog = NewLog()
            ' A value of 0 keeps no earlier day, so even yesterday's file is deleted.
            log.DaysToKeepFiles = 0
            log.WriteLine("entry")

            Assert.False(File.Exists(sYesterday))
            Assert.True(File.Exists(log.FileName))
        End Using
    End Sub
End Class
