' Stand-in for a Tru-Test indicator: it answers the session commands that session_TruTest sends,
' on its standard input and output, run behind socat as a serial port:
'   socat pty,raw,echo=0,link=PORT EXEC:"mono device.exe DATA"
' DATA holds one record a line, FILE_ID,WEIGHT,EID; files are listed in the order they first appear.
Module Program

    Sub Main(ByVal args() As String)
        Dim ids As New List(Of String)
        Dim files As New Dictionary(Of String, List(Of String))
        For Each line As String In File.ReadAllLines(args(0))
            Dim fields() As String = line.Trim.Split(New Char() {","c}, 3)
            If fields.Length < 3 Then Continue For
            If Not files.ContainsKey(fields(0)) Then
                ids.Add(fields(0))
                files.Add(fields(0), New List(Of String))
            End If
            files(fields(0)).Add(fields(1) & ", " & fields(2))
        Next

        Dim input As Stream = Console.OpenStandardInput()
        Dim output As Stream = Console.OpenStandardOutput()
        Dim listed As Integer = 0
        Dim selected As List(Of String) = Nothing
        Dim nextRecord As Integer = 0
        Dim command As String = ""
        Dim value As Integer = input.ReadByte()

        Do While value >= 0
            If value <> 13 Then
                command &= ChrW(value)
            Else
                command = command.Trim
                Dim reply As String = Nothing
                If command = "{FGDD}" Then
                    ' back to the group: no file selected, and the list from its start
                    selected = Nothing
                    listed = 0
                ElseIf command = "{FL}" Then
                    reply = If(listed < ids.Count, "[" & ids(listed) & "]", "[]")
                    listed = Math.Min(listed + 1, ids.Count)
                ElseIf command.StartsWith("{FF") Then
                    Dim id As String = command.Substring(3).TrimEnd("}"c).Trim
                    selected = If(files.ContainsKey(id), files(id), New List(Of String))
                    nextRecord = 0
                ElseIf command = "{FN}" AndAlso selected IsNot Nothing Then
                    reply = If(nextRecord < selected.Count, "[" & (nextRecord + 1) & "," & selected(nextRecord) & "]", "[]")
                    nextRecord = Math.Min(nextRecord + 1, selected.Count)
                ElseIf command = "{FC}" AndAlso selected IsNot Nothing Then
                    selected.Clear()
                    nextRecord = 0
                End If
                If reply IsNot Nothing Then
                    Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(reply & vbCrLf)
                    output.Write(bytes, 0, bytes.Length)
                    output.Flush()
                End If
                command = ""
            End If
            value = input.ReadByte()
        Loop
    End Sub

End Module
