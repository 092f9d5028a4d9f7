Imports Microsoft.Win32
Imports Xunit

'One class, so that the tests sharing Worker, its registry key and the served control file run one at a time
Public Class WorkerTests
    Private Const keyPath As String = "SOFTWARE\ElbeTra\Emergency Broadcast System"
    Private Const controlFile As String = "/tmp/ebs-stub/www/ebs/emsgctrl.htm" 'the copy served by stubs/ebs-server.sh
    Private Const eventLogFolder As String = "/tmp/ebs-test-eventlog"

    ''' <summary>
    ''' Set in the shared constructor so that it is in place before any test creates an EventLog;
    ''' with Mono, a "local:" event log type keeps the log as files under eventLogFolder.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & eventLogFolder)
    End Sub

    'An empty Application log
    Private Shared Function emptyLog() As EventLog
        ' Deleting the folder drops every entry that earlier tests wrote, so entries(0) is the
        ' first entry written after this call.
        If IO.Directory.Exists(eventLogFolder) Then
            IO.Directory.Delete(eventLogFolder, True)
        End If
        Return New EventLog("Application")
    End Function

    'Empties the settings key and hands it back for writing
    Private Shared Function settings() As RegistryKey
        ' With False, DeleteSubKeyTree does not throw when the key is absent, so a first run works
        ' too; each test then starts with only the values it sets itself.
        Registry.CurrentUser.DeleteSubKeyTree(keyPath, False)
        Return Registry.CurrentUser.CreateSubKey(keyPath)
    End Function

    Private Shared Function storedId() As Object
        ' OpenSubKey returns Nothing for a missing key and this line would then throw, so every
        ' test that calls this first creates the key through settings().
        Return Registry.CurrentUser.OpenSubKey(keyPath).GetValue("id")
    End Function

    'Serves the control file and runs one poll, clicking the button of the window it opens;
    'returns that window's text, or Nothing when none opened
    Private Shared Function poll(ByVal control As String) As String
        IO.File.WriteAllText(controlFile, control)
        Dim shown As String = Nothing
        ' Every 200 ms the handler looks for an open frmBrowser and does nothing while none is
        ' open, so shown stays Nothing when the poll opens no window.
        Using clicker As New Timer With {.Interval = 200}
            AddHandler clicker.Tick, Sub()
                                         Dim form = Application.OpenForms.OfType(Of frmBrowser).FirstOrDefault()
                                         If form Is Nothing Then Return
                                         ' Joins the text of every control, including the button's
                                         ' "OK", so tests check the result with Contains rather
                                         ' than Equal.
                                         shown = String.Join(" ", form.Controls.Cast(Of Control).Select(Function(c) c.Text))
                                         ' The button's DialogResult is OK, so clicking it closes
                                         ' the window just as a user would.
                                         form.Controls.OfType(Of Button).Single().PerformClick()
                                     End Sub
            clicker.Start()
            doIt()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub StartedProgramLogsItsStartThenPollsEverySleepSeconds()
        Using key = settings()
            key.SetValue("logging", 1)
            key.SetValue("sleep", 2)
            key.SetValue("id", 1001)
            key.Flush()
        End Using
        ' Id 1001 is already stored, so this control file is for a message already seen and no
        ' window is left waiting for a click.
        IO.File.WriteAllText(controlFile, "EMSG:Y:Y:20261231:1001")
        Dim log = emptyLog()
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "alriro.exe")
        Using program = Process.Start("mono", """" & exe & """")
            ' With sleep set to 2, six seconds leave room for the start entry and at least two
            ' entries with id 103, as asserted below.
            Threading.Thread.Sleep(6000)
            program.Kill()
        End Using

        Dim entries = log.Entries.Cast(Of EventLogEntry).ToList()
        Assert.Equal(102, entries(0).InstanceId)
        Assert.Equal({IO.Path.GetDirectoryName(exe), "2"}, entries(0).ReplacementStrings)
        Assert.True(entries.Where(Function(e) e.InstanceId = 103).Count() >= 2)
    End Sub

    <Fact>
    Public Sub LogItWritesCategory2AsErrorAndOthersAsInformation()
        Dim log = emptyLog()
        ' The third argument is the category; the extra argument "detail" becomes a second
        ' replacement string.
        logIt("failed", 101, 2, "detail")
        logIt("checked", 100, 1)

        Dim entries = log.Entries.Cast(Of EventLogEntry).ToList()
        Assert.Equal({prgName, prgName}, entries.Select(Function(e) e.Source))
        Assert.Equal(EventLogEntryType.Error, entries(0).EntryType)
        Assert.Equal({"failed", "detail"}, entries(0).ReplacementStrings)
        Assert.Equal(EventLogEntryType.Information, entries(1).EntryType)
        Assert.Equal({"checked"}, entries(1).ReplacementStrings)
    End Sub

    <Fact>
    Public Sub NewLiveMessageIsShownUntilItsButtonThenItsIdIsStored()
        settings().Dispose()
        Dim shown = poll("EMSG:Y:Y:20261231:1001")

        Assert.Contains("Leave the building by the nearest exit & gather at the car park.", shown)
        Assert.Equal("1001", CStr(storedId()))
    End Sub

    <Fact>
    Public Sub MessageAlreadySeenIsNotShownAgain()
        Using key = settings()
            key.SetValue("id", 1001)
        End Using

        Assert.Null(poll("EMSG:Y:Y:20261231:1001"))
        ' The value is still the Integer the test wrote, not the text a shown message stores, so
        ' the poll did not rewrite it.
        Assert.Equal(1001, storedId())
    End Sub

    <Fact>
    Public Sub TestMessageIsShownOnlyWhenDtmIs1()
        settings().Dispose()
        ' With no dtm stored, a message whose third field is N is neither shown nor stored.
        Assert.Null(poll("EMSG:Y:N:20261231:1002"))
        Assert.Null(storedId())

        Registry.CurrentUser.OpenSubKey(keyPath, True).SetValue("dtm", 1)
        Assert.NotNull(poll("EMSG:Y:N:20261231:1002"))
        Assert.Equal("1002", CStr(storedId()))
    End Sub

    <Fact>
    Public Sub DisplayTestMessagesOnlyForAStoredDtmOf1()
        Using key = settings()
            ' An absent dtm gives False, as does any value but 1.
            Assert.False(displayTestMessages())
            key.SetValue("dtm", 2)
            Assert.False(displayTestMessages())
            key.SetValue("dtm", 1)
            Assert.True(displayTestMessages())
        End Using
    End Sub

    <Fact>
    Public Sub ControlFileFlaggedOffMalformedOrOfAnotherRunModeShowsNothing()
        settings().Dispose()
        ' Each control file breaks one rule: a first flag of N, text before EMSG, too few fields,
        ' a non-numeric id, a third field of X.
        Assert.Null(poll("EMSG:N:Y:20261231:1003"))
        Assert.Null(poll("<html>EMSG:Y:Y:20261231:1003"))
        Assert.Null(poll("EMSG:Y:Y"))
        Assert.Null(poll("EMSG:Y:Y:20261231:none"))
        Assert.Null(poll("EMSG:Y:X:20261231:1003"))
        Assert.Null(storedId())
    End Sub
End Class
