Imports dalritix.IO.Serial.Devices.Control.Session
Imports dalritix.IO.Serial.Devices.Interfaces
Imports host
Imports Xunit

''' <summary>
''' The tests drive the plug-in the way the host stub does, through createSession and HostMessage,
''' against the device stub run behind socat, so they need socat, mono, device.exe and the plug-in's
''' assembly in the test's base folder.
''' </summary>
Public Class SessionTests

    ''' <summary>
    ''' The indicator stand-in behind socat, on a port of its own, holding the given records;
    ''' with Nothing, an indicator that is switched off: the port is there, and nothing answers.
    ''' </summary>
    Private Class Indicator
        Implements IDisposable

        ''' <summary>
        ''' Link that socat makes to its pseudo-terminal, inside a new random folder under the temp
        ''' path, so each Indicator has a port of its own.
        ''' </summary>
        Public ReadOnly port As String
        Private ReadOnly socat As Process

        ''' <summary>
        ''' New Indicator() passes an empty array, which still writes an empty data file and runs
        ''' device.exe, an indicator with no files; New Indicator(Nothing) passes Nothing as the
        ''' array itself and keeps the silent program.
        ''' </summary>
        Sub New(ByVal ParamArray records() As String)
            Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
            Dim data As String = Path.Combine(folder, "data.txt")
            port = Path.Combine(folder, "tty")
            ' With this program socat feeds every command to cat, which discards it and never
            ' writes back, so the port stays open and no reply comes.
            Dim program As String = "SYSTEM:""cat >/dev/null"""
            If records IsNot Nothing Then
                File.WriteAllLines(data, records)
                program = "EXEC:""mono " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "device.exe") & " " & data & """"
            End If
            ' Raw mode with echo off keeps the commands that the plug-in writes from coming back
            ' to it as if they were replies.
            socat = Process.Start("socat", "pty,raw,echo=0,link=" & port & " " & program)
            ' socat creates the link some time after it starts, so this waits up to ten seconds
            ' for it; after a timeout the test goes on with no port there.
            Threading.SpinWait.SpinUntil(Function() File.Exists(port), 10000)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            socat.Kill()
        End Sub
    End Class

    ''' <summary>
    ''' As the host does: the plug-in created with the host's message on the port, and the files listed.
    ''' </summary>
    Private Function listed(ByVal port As String, ByRef count As Integer) As ISession
        ' Follows the host's order, listing before a download or clear. Tests that pass a literal
        ' 0 for count get it through a temporary, so the count is dropped.
        Dim session As ISession = createSession(New HostMessage(port))
        session.listSessions(count)
        Return session
    End Function

    <Fact>
    Public Sub HostFindsThePluginByItsAttribute()
        ' No device stands behind this name; the test checks only which class createSession picks
        ' and that Message returns the very object passed in.
        Dim message As New HostMessage("none")
        Dim session As ISession = createSession(message)

        Assert.Equal("session_TruTest", session.GetType().Name)
        Assert.Same(message, session.Message)
    End Sub

    <Fact>
    Public Sub ListsTheFilesInTheOrderTheIndicatorGives()
        ' File 5 appears before file 2 in the data, so device.exe lists 5 then 2, and the two
        ' records of file 5 make one entry; num is expected to be the 1-based place in that list.
        Using device As New Indicator("5,412.5,982 000123456789", "2,398.0,982 000123456790", "5,401.0,982 000123456791")
            Dim message As New HostMessage(device.port)
            ' Disabled first, so the later assertion shows that listing enables the delete button.
            message.buttonDelete.Enabled = False
            Dim count As Integer
            Dim files() As struct_SessionObj = createSession(message).listSessions(count)

            Assert.Equal(2, count)
            Assert.Equal({"5", "2"}, files.Select(Function(f) f.id))
            Assert.Equal({"File [5]", "File [2]"}, files.Select(Function(f) f.name))
            Assert.Equal({1, 2}, files.Select(Function(f) f.num))
            Assert.True(message.buttonDelete.Enabled)
            Assert.Equal("Delete File", message.buttonDelete.Text)
            Assert.Equal("Download File", message.buttonDownload.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsAFileAndLeavesOutZeroTags()
        ' Device.exe sends file 1 as records 1, 2 and 3, the second with weight 0.0 and an
        ' all-zero tag; the test expects two rows numbered 1 and 2, so the third record becomes
        ' row 2 and file 2 stays out.
        Using device As New Indicator("1,412.5,982 000123456789", "1,0.0,000 000000000000", "1,398.0,982 000123456790", "2,455.5,982 000987654321")
            Dim dst As New dalritix.dsSession

            Assert.Equal(2, listed(device.port, 0).getSessionRecords("1", dst))
            Dim rows = dst.SessionRecord.Rows.Cast(Of DataRow)()
            Assert.Equal({1, 2}, rows.Select(Function(r) CInt(r("RecordNumber"))))
            Assert.Equal({"982 000123456789", "982 000123456790"}, rows.Select(Function(r) CStr(r("Eid"))))
            Assert.Equal({412.5F, 398.0F}, rows.Select(Function(r) CSng(r("Weight"))))
        End Using
    End Sub

    <Fact>
    Public Sub AClearedFileDownloadsNothing()
        Using device As New Indicator("1,412.5,982 000123456789", "1,398.0,982 000123456790")
            Dim session As ISession = listed(device.port, 0)

            Assert.True(session.canClearSession("1"))
            Assert.True(session.clearSession("1"))
            Assert.Equal(0, session.getSessionRecords("1", New dalritix.dsSession))
        End Using
    End Sub

    <Fact>
    Public Sub AnIndicatorWithNoFilesListsOneBlankElement()
        Using device As New Indicator()
            ' Starts at -1 so the assertion shows that listSessions wrote 0.
            Dim count As Integer = -1
            Dim files() As struct_SessionObj = createSession(New HostMessage(device.port)).listSessions(count)

            Assert.Equal(0, count)
            ' With no files the array is still expected to hold one element, a default
            ' struct_SessionObj.
            Assert.Equal(New struct_SessionObj, Assert.Single(files))
        End Using
    End Sub

    <Fact>
    Public Sub AnIndicatorThatIsSwitchedOffEndsTheListAndTheDownload()
        Using device As New Indicator(Nothing)
            Dim count As Integer = -1, stored As Integer = -1
            ' Run on a task with a ten-second wait, so a plug-in that keeps waiting for an answer
            ' fails the test instead of hanging it.
            Dim jobs As Task = Task.Run(Sub() stored = listed(device.port, count).getSessionRecords("1", New dalritix.dsSession))

            Assert.True(jobs.Wait(10000))
            Assert.Equal(0, count)
            Assert.Equal(0, stored)
        End Using
    End Sub

    <Fact>
    Public Sub APortThatIsGoneSendsNothingAndKeepsTheRowsThere()
        Using device As New Indicator("1,412.5,982 000123456789")
            Dim session As ISession = listed(device.port, 0)
            Dim dst As New dalritix.dsSession
            ' This row is there before the download; with the port's link deleted, the expected
            ' result of 1 is the row count of the table, and no record is added.
            dst.SessionRecord.AddSessionRecordRow("Session 0", "982 000000000007", 1, 1.0F, Now, "", "", "", "", "")
            File.Delete(device.port)

            Assert.Equal(1, session.getSessionRecords("1", dst))
            Assert.Equal("982 000000000007", Assert.Single(dst.SessionRecord.Rows.Cast(Of DataRow)())("Eid"))
        End Using
    End Sub

    <Fact>
    Public Sub RecordLinesThatDoNotParseAreSkipped()
        ' "heavy" fails the weight parse and "982 123" has too few digits for the EID group; only
        ' the third record is stored, numbered 1.
        Using device As New Indicator("1,heavy,982 000123456789", "1,401.0,982 123", "1,398.0,982 000123456790")
            Dim dst As New dalritix.dsSession

            Assert.Equal(1, listed(device.port, 0).getSessionRecords("1", dst))
            Dim row As DataRow = Assert.Single(dst.SessionRecord.Rows.Cast(Of DataRow)())
            Assert.Equal(1, row("RecordNumber"))
            Assert.Equal("982 000123456790", row("Eid"))
        End Using
    End Sub

    <Fact>
    Public Sub GetCapturesReadsTheWeightInAnyCultureAndRefusesOtherLines()
        ' Traced on the line below: \d+ takes 3, WEIGHT takes 412.0, .? the space, MID 982, \s?
        ' the next space, and EID the twelve digits.
        Dim regex As New Regex("^\[\d+,(?<WEIGHT>.+),.?(?<MID>.{3})\s?(?<EID>\d{12,15})")
        Dim session As New session_TruTest(Nothing)
        Dim eid As String = "", index As Integer, weight As Single, unit As String = "kg", time As DateTime
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A culture that writes the decimal separator as a comma, so a weight read by the thread's
        ' culture would not come out as 412.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(session.getCaptures("[3,412.0, 982 000123456789", regex, eid, index, weight, unit, time))
        Finally
            ' Restored even when the call throws, so no other test runs under de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Assert.Equal(412.0F, weight)
        Assert.Equal("982 000123456789", eid)
        Assert.Equal(-1, index)
        Assert.Equal("kg", unit)
        Assert.InRange(time, Now.AddMinutes(-1), Now)
        ' With no second comma the regex cannot match, so the result is False.
        Assert.False(session.getCaptures("[3,412.0]", regex, eid, index, weight, unit, time))
    End Sub

End Class
