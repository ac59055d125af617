' Stand-in for the host program's part: it loads the session plug-in for the XRS1000 by its
' sessionPlugin attribute and runs it on a serial port, as the host does:
'   host.exe PORT [download ID | clear ID]
Imports dalritix.IO.Serial
Imports dalritix.IO.Serial.Devices.Interfaces
Imports System.Windows.Forms

Public Module Program

    ''' <summary>
    ''' The host's side of IMessage: each status message is printed on a line of its own.
    ''' </summary>
    Public Class HostMessage
        Implements IMessage

        Private ReadOnly port As commport
        Private ReadOnly delete As New Button
        Private ReadOnly download As New Button

        Sub New(ByVal port As String)
            Me.port = New commport(port)
        End Sub

        Public Sub StatusMessage(ByVal message As String) Implements IMessage.StatusMessage
            Console.WriteLine(message)
        End Sub

        Public Function getSessionDevice() As commport Implements IMessage.getSessionDevice
            Return port
        End Function

        Public ReadOnly Property buttonDelete() As Button Implements IMessage.buttonDelete
            Get
                Return delete
            End Get
        End Property

        Public ReadOnly Property buttonDownload() As Button Implements IMessage.buttonDownload
            Get
                Return download
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Creates the class of the plug-in's assembly whose sessionPlugin attribute names the XRS1000.
    ''' </summary>
    Public Function createSession(ByVal message As IMessage) As ISession
        Dim plugin As Reflection.Assembly = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dalritixIOSerialDevicesControlSe.dll"))
        For Each candidate As Type In plugin.GetTypes()
            Dim mark As sessionPluginAttribute = Attribute.GetCustomAttribute(candidate, GetType(sessionPluginAttribute))
            If mark IsNot Nothing AndAlso mark.device = IDevice.eDev.XRS1000 Then
                Return Activator.CreateInstance(candidate, message)
            End If
        Next
        Return Nothing
    End Function

    Sub Main(ByVal args() As String)
        Dim session As ISession = createSession(New HostMessage(args(0)))
        Dim count As Integer
        Dim files() As struct_SessionObj = session.listSessions(count)
        For i As Integer = 0 To count - 1
            Console.WriteLine(files(i).id & vbTab & files(i).name)
        Next
        If args.Length < 3 Then Return

        If args(1) = "download" Then
            Dim dst As New dalritix.dsSession
            Dim stored As Integer = session.getSessionRecords(args(2), dst)
            For Each row As DataRow In dst.SessionRecord.Rows
                Console.WriteLine(row("RecordNumber") & vbTab & row("Eid") & vbTab & row("Weight"))
            Next
            Console.WriteLine(stored & " records")
        ElseIf args(1) = "clear" AndAlso session.canClearSession(args(2)) Then
            session.clearSession(args(2))
        End If
    End Sub

End Module
