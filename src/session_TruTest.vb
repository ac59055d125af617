' Reads session files and their tag records from an indicator on a serial port: it writes
' brace-wrapped text commands, each ending in a carriage return, and parses the bracketed text
' lines that come back. listSessions must run first, because it is the only code that loads the
' shared device field from Message, and clearSession and getSessionRecords use that field without
' checking it. Both readers send a poll command, wait, then drain the bytes into lines, and stop
' on a line starting with "[]" or on a poll that gets no byte at all. Progress is tracked in the
' driver's state (Busy or UnLockEid while polling, LockEid after a match, Idle on failure), and
' results are reported through Message status text and message boxes.
Imports dalritix.IO.Serial.Devices.Interfaces
Imports System.Text.RegularExpressions
Imports dalritix.IO.Serial
Imports System.Windows.Forms
''' <summary>
''' Tru-Test Session (file) fetch
''' </summary>
<sessionPlugin("Tru-Test", "2000 and 3000 series", IDevice.eDev.XRS1000, False)> _
Partial Public Class session_TruTest
    Implements ISession

    ''' <summary>
    ''' Backing field for the Message property, set by the constructor; every method reports status
    ''' and updates buttons through it.
    ''' </summary>
    Private mobjMessage As IMessage
    ''' <summary>
    ''' Filled only by listSessions, so it stays Nothing until that has run, and clearSession or
    ''' getSessionRecords would then fail on device.driver.
    ''' </summary>
    Private device As dalritix.IO.Serial.commport


    ''' <summary>
    ''' Keeps the given IMessage object so later calls can write status text and relabel its
    ''' buttons.
    ''' </summary>
    Sub New(ByRef objMsg As IMessage)

        mobjMessage = objMsg

    End Sub

    ''' <summary>
    ''' Clear/empty the requested session
    ''' </summary>
    Public Function clearSession(ByVal session_id As String) As Boolean Implements ISession.clearSession
        ' Sends three commands with no reply read and no Try block, so a driver failure propagates
        ' to the caller; otherwise it always returns True.
        Dim strCmd As String
        With device.driver

            ' The port is opened on demand here, as in the other methods, so callers need not open
            ' it first.
            If Not .isOpen Then .Open()

            strCmd = "{FGDD}"
            .Write(strCmd & vbCr)

            ' session_id is inserted as given, for example "7" gives "{FF7}", with no check of its
            ' form.
            strCmd = "{FF" & session_id & "}"
            .Write(strCmd & vbCr)

            strCmd = "{FC}"
            .Write(strCmd & vbCr)

        End With

        Message.StatusMessage("Clear session " & session_id & " records.")

        Return True
    End Function

    ''' <summary>
    ''' Get the session records
    ''' </summary>
    Public Function getSessionRecords(ByVal session_id As String, ByRef dst As dalritix.dsSession) As Integer Implements ISession.getSessionRecords

        ' Counts only the rows added by this call; the table itself may already hold earlier rows.
        Dim intCount As Integer = 0
        Dim dt As dalritix.dsSession.SessionRecordDataTable
        Dim bytInByte As Byte
        ' Static, so the value survives between calls and the first line parsed in a new call can
        ' see the EID from the previous call.
        Static strEid As String = ""

        Static strWeight As String = ""
        Dim strUnit As String = "kg"
        Dim dtmTimeStamp As DateTime
        Dim intIndex As Integer
        Dim intHighestIdx As Integer = 0
        Dim sngWeight As Single

        ' Taken before the Try, so a Nothing dst raises here straight to the caller instead of
        ' reaching the message box below.
        dt = dst.SessionRecord

        Try

            With device
                ' If the device is unavailable or its state is below Idle, nothing is sent and
                ' only the summary message runs.
                If .available AndAlso .driver.state >= IDevice.eState.Idle Then

                    .driver.state = IDevice.eState.UnLockEid

                    Dim recBuffer As String = ""
                    Dim objRegEx As Regex
                    Dim eof As Boolean           ' eof when [] returned
                    Dim blnReply As Boolean      ' a byte came after the last {FN}
                    Dim cmd As String
                    Try
                        ' Matches lines such as "[5,412.0,X982 000123456789": a bracket, a number,
                        ' a comma, WEIGHT up to the last comma, an optional character, a
                        ' three-character MID, optional whitespace and a 12 to 15 digit EID.
                        objRegEx = New Regex("^\[\d+,(?<WEIGHT>.+),.?(?<MID>.{3})\s?(?<EID>\d{12,15})", RegexOptions.Compiled)


                        ' The file-selection commands below run in a fixed order, and each is sent
                        ' with a carriage return.
                        If Not .driver.isOpen Then .driver.Open()

                        Message.StatusMessage(.driver.name & ": retrieving file " & session_id & " records...")

                        cmd = "{ZA0}"
                        .driver.Write(cmd & vbCr)
                        cmd = "{ZC1}"
                        .driver.Write(cmd & vbCr)
                        cmd = "{FGDD}" ' open group 
                        .driver.Write(cmd & vbCr)
                        cmd = "{FF" & session_id & "}" ' file number 
                        .driver.Write(cmd & vbCr)
                        cmd = "{FD}" ' close session for read access 
                        .driver.Write(cmd & vbCr)
                        cmd = "{FIDW,F1}" ' format
                        .driver.Write(cmd & vbCr)

                        '** the approximate time taken for the indicator to place FID at the beginning of the session file.
                        Threading.Thread.Sleep(80)
                        ' Pumps the UI message queue so the form stays responsive during each
                        ' fixed wait.
                        Application.DoEvents()

                        ' clear the device read buffer
                        CType(.driver, Rs232).clearInputStream()

                        ' start reading from the first record.

                        Message.StatusMessage(.driver.name & ": reading session " & session_id & " records...")

                        ' The same {FN} poll is resent on every pass with a 200 ms wait, so 50
                        ' records take at least 10 seconds.
                        cmd = "{FN}" & vbCr ' first record
                        eof = False
                        recBuffer = ""
                        Do Until eof
                            .driver.Write(cmd)
                            '** the approximate time taken for the instrument to
                            ' respond to each read record.
                            '100ms for 2030 series
                            '160 ms for XS2000 and 2001 series
                            Threading.Thread.Sleep(200)
                            ' Whatever bytes have arrived during the wait are drained by the inner
                            ' loop below.
                            Application.DoEvents()
                            blnReply = False
                            ' Or evaluates both sides, so Read is still called on the pass where
                            ' eof has just become True.
                            Do Until eof Or .driver.Read(bytInByte) = -1
                                blnReply = True

                                ' Printable bytes build the line; CR or LF ends it; other control
                                ' bytes (0 to 9, 11, 12) are dropped.
                                If bytInByte > 13 Then
                                    recBuffer = recBuffer & Chr(bytInByte)
                                ElseIf bytInByte = 10 Or bytInByte = 13 Then
                                    ' Trimmed before testing so leading spaces do not hide the
                                    ' "[]" end marker.
                                    recBuffer = recBuffer.Trim

                                    If Not recBuffer.StartsWith("[]") Then
                                        ' process the found record from the buffer
                                        If objRegEx.IsMatch(recBuffer) Then
                                            ' Only when getCaptures returns True are the EID,
                                            ' index, weight and timestamp it fills used to build a
                                            ' row.
                                            If getCaptures(recBuffer, objRegEx, strEid, intIndex, sngWeight, strUnit, dtmTimeStamp) Then
                                                ' we process the eid
                                                .driver.state = IDevice.eState.LockEid

                                                ' An all-zero EID with an index of -1 adds no row
                                                ' and only advances intHighestIdx; a non-numeric EID
                                                ' makes CLng throw, which takes the catch path.
                                                If CLng(strEid.Replace(" ", "")) = 0 And intIndex = -1 Then
                                                    intHighestIdx += 1
                                                Else
                                                    If intIndex <> -1 Then
                                                        intHighestIdx = intIndex
                                                    End If

                                                    ' The row number is intCount + 1, and the count
                                                    ' grows only when a row comes back.
                                                    If Not IsNothing(dt.AddSessionRecordRow("Session " & session_id, strEid, intCount + 1, sngWeight, dtmTimeStamp, "", "", "", "", "")) Then
                                                        intCount += 1
                                                    End If

                                                    recBuffer = "* " & recBuffer
                                                End If
                                            End If
                                        End If
                                        ' Cleared after every complete line, matched or not, so
                                        ' the next line starts empty.
                                        recBuffer = ""

                                    Else


                                        ' A line starting with "[]" ends polling for this file.
                                        eof = True
                                    End If

                                End If
                            Loop
                            ' No reply at all: the indicator is off or disconnected.
                            If Not blnReply Then eof = True
                            ' Handles a reply whose last line had no CR or LF: bytInByte still
                            ' holds its value after the final Read, and that value is appended
                            ' unless it is 0, 10 or 13.
                            If Not (bytInByte = 10) And Not (bytInByte = 13) And Not (bytInByte = 0) Then
                                ' build the response string
                                recBuffer = recBuffer & Chr(bytInByte)
                            End If
                            ' The unterminated remainder is parsed exactly as a complete line
                            ' would be.
                            If Not recBuffer.StartsWith("[]") Then

                                If objRegEx.IsMatch(recBuffer) Then
                                    If getCaptures(recBuffer, objRegEx, strEid, intIndex, sngWeight, strUnit, dtmTimeStamp) Then
                                        ' we process the eid
                                        .driver.state = IDevice.eState.LockEid

                                        ' Same zero-EID rule as for terminated lines.
                                        If CLng(strEid.Replace(" ", "")) = 0 And intIndex = -1 Then
                                            intHighestIdx += 1
                                        Else
                                            If intIndex <> -1 Then
                                                intHighestIdx = intIndex
                                            End If

                                            If Not IsNothing(dt.AddSessionRecordRow("Session " & session_id, strEid, intCount + 1, sngWeight, dtmTimeStamp, "", "", "", "", "")) Then
                                                intCount += 1
                                            End If

                                            ' Cleared only after a row is attempted, so unmatched
                                            ' text stays in the buffer and is shown below.
                                            recBuffer = ""
                                        End If

                                    Else
                                        ' didn't process just a cursory nap
                                        Threading.Thread.Sleep(20)
                                        ' A short extra pause whenever the remainder does not
                                        ' match.
                                        Application.DoEvents()
                                    End If
                                End If

                                ' Shows any leftover partial or unmatched line as status text.
                                If recBuffer.Length > 0 Then
                                    Message.StatusMessage(recBuffer)


                                End If

                                ' A leftover ending in "]" is dropped; otherwise it carries into
                                ' the next pass and joins the bytes from the next {FN} reply.
                                If recBuffer.EndsWith("]") Then recBuffer = String.Empty
                            Else
                                ' didn't find EOF but EOF seems already received 
                                eof = True

                            End If
                        Loop

                    Catch ex As Exception
                        ' A read or parse failure returns the device to Idle, the rows
                        ' stored so far are kept, and the error is shown.
                        .driver.state = IDevice.eState.Idle
                        ' Rethrown to the outer handler, which shows the message box and still
                        ' returns the row count.
                        Throw
                    End Try

                End If

                If dt.Rows.Count > 0 Then
                    ' Uses the table's total row count next to intCount, so 3 earlier rows plus 5
                    ' new ones read "8 of 5".
                    Message.StatusMessage(.driver.name & ":  session" & session_id & " has been downloaded. Stored " & vbCrLf & dt.Rows.Count.ToString & " of " & intCount.ToString & " EID tags.")
                Else
                    Message.StatusMessage(.driver.name & ": nothing in session" & session_id & " to download.")
                End If


            End With

        Catch ex As Exception
            ' Errors are shown rather than raised, so the caller always gets a count back.
            MsgBox("Error in getSessionRecords():" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try

        ' Returns the table's total row count, including rows that were there before this call.
        Return dt.Count
    End Function

    ''' <summary>
    ''' Get list of sessions
    ''' </summary>
    ''' <remarks>WP1 (2500) and XRS1000 (2000) device only</remarks>
    Public Function listSessions(ByRef count As Integer) As dalritix.IO.Serial.Devices.Interfaces.struct_SessionObj() Implements ISession.listSessions

        ' Each {FL} reply is read into this line, which is reset before every poll.
        Dim strRec As String
        Dim bytInByte As Byte
        Dim intId As Integer = 0

        ' Starts with one default entry, so when no file is found the result still has one element
        ' while count is 0.
        Dim colSessions() As struct_SessionObj = New struct_SessionObj() {New struct_SessionObj}

        ' The only place the shared device field is set.
        device = Message.getSessionDevice
        Message.buttonDelete.Enabled = True

        Try
            With device.driver
                ' Runs only when the state is Idle or higher; count is reset only inside this
                ' branch.
                If Not .state < IDevice.eState.Idle Then
                    .state = IDevice.eState.Busy
                    Try
                        Message.StatusMessage(.name & " getting list of files.")
                        ' Accepts lines such as "[12]", giving id "12", name "File [12]" and num
                        ' equal to the running count; "[]" does not match because \w+ needs at
                        ' least one character.
                        Dim objRegEx As New Regex("\[(?<SESSION_ID>\w+)\]", RegexOptions.Compiled)

                        Dim eof As Boolean ' end of file flag
                        Dim blnReply As Boolean ' a byte came after the last {FL}
                        Dim objGroupCol As GroupCollection

                        eof = False
                        If Not .isOpen Then .Open()

                        .Write("{ZA0}" & vbCr)
                        .Write("{ZC1}" & vbCr)
                        .Write("{FGDD}" & vbCr) ' group 21
                        .Write("{FN}" & vbCr)

                        '** breath here
                        Threading.Thread.Sleep(20)

                        ' count is ByRef, so the caller sees the number of files found.
                        count = 0
                        Do Until eof

                            .Write("{FL}" & vbCr)

                            Threading.Thread.Sleep(200)
                            Application.DoEvents()

                            ' Set to UnLockEid before each read and to LockEid after each matched
                            ' line.
                            .state = IDevice.eState.UnLockEid

                            strRec = ""
                            blnReply = False

                            ' The same byte rules as in getSessionRecords: printable bytes append,
                            ' CR or LF ends the line, and "[]" ends the listing.
                            Do Until eof Or .Read(bytInByte) = -1
                                blnReply = True
                                If bytInByte > 13 Then
                                    strRec = strRec & Chr(bytInByte)
                                ElseIf bytInByte = 10 Or bytInByte = 13 Then
                                    strRec = strRec.Trim
                                    If strRec <> "[]" Then

                                        If objRegEx.IsMatch(strRec) Then
                                            count += 1
                                            objGroupCol = objRegEx.Match(strRec).Groups
                                            intId = objRegEx.GroupNumberFromName("SESSION_ID")

                                            ' Grows the array by one per match; the first match
                                            ' overwrites the default placeholder at index 0.
                                            ReDim Preserve colSessions(count - 1)

                                            With colSessions(count - 1)
                                                .id = objGroupCol(intId).Captures(0).Value
                                                .name = "File " & strRec
                                                .num = count
                                            End With

                                            .state = IDevice.eState.LockEid

                                        End If
                                        ' Reset after each complete line so the next line starts
                                        ' empty.
                                        strRec = ""
                                    Else
                                        eof = True

                                    End If
                                End If
                            Loop
                            ' No reply at all: the indicator is off or disconnected.
                            If Not blnReply Then eof = True

                            ' if the response dont't end with return or line-feed
                            If strRec <> "[]" Then
                                ' Parses a final line that came without CR or LF; strRec is
                                ' cleared before each poll, so partial text does not carry into
                                ' the next reply here.
                                If objRegEx.IsMatch(strRec) Then
                                    count += 1
                                    objGroupCol = objRegEx.Match(strRec).Groups
                                    intId = objRegEx.GroupNumberFromName("SESSION_ID")

                                    ReDim Preserve colSessions(count - 1)

                                    With colSessions(count - 1)
                                        .id = objGroupCol(intId).Captures(0).Value
                                        .name = "File " & strRec
                                        .num = count
                                    End With

                                    .state = IDevice.eState.LockEid

                                End If
                            End If

                        Loop

                    Catch ex As Exception
                        ' Returns the device to Idle before the outer handler shows the error.
                        .state = IDevice.eState.Idle
                        Throw
                    End Try
                End If

                ' Runs even when the listing was skipped, so a state below Idle is raised to Idle
                ' here.
                .state = IDevice.eState.Idle

            End With

        Catch ex As Exception
            ' Errors are shown, and the array built so far is still returned.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly)
        End Try


        ' label the session delete button
        Message.buttonDelete.Text = "Delete File"

        ' label the session download button
        Message.buttonDownload.Text = "Download File"

        ' Holds one entry per matched line, or the single default entry when nothing matched.
        Return colSessions
    End Function

    ''' <summary>
    ''' Returns True and sends nothing to the device.
    ''' </summary>
    Public Function setSession(ByVal session_id As String) As Boolean Implements ISession.setSession
        Return True
    End Function

    ''' <summary>
    ''' Get the property is connected
    ''' </summary>
    Public ReadOnly Property isConnected() As Boolean Implements ISession.isConnected
        Get
            ' Always reports connected without checking the port.
            Return True
        End Get

    End Property

    ''' <summary>
    ''' Returns True without opening anything; ports are opened on demand by the other methods.
    ''' </summary>
    Public Function connect() As Boolean Implements ISession.connect
        Return True
    End Function

    ''' <summary>
    ''' Does nothing; the port is neither closed nor released here.
    ''' </summary>
    Public Sub disConnect() Implements ISession.disConnect

    End Sub

    ''' <summary>
    ''' Get a value to determine if a clear 
    ''' session is available
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function canClearSession(ByVal session_id As String) As Boolean Implements ISession.canClearSession
        ' Always True, whatever session_id is passed.
        Return True
    End Function

    ''' <summary>
    ''' Lets the host swap the message target after construction; every method reads it at call
    ''' time.
    ''' </summary>
    Public Property Message() As IMessage Implements ISession.Message
        Get
            Return mobjMessage
        End Get
        Set(ByVal Value As IMessage)
            mobjMessage = Value
        End Set
    End Property

End Class
