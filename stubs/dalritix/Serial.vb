' Stand-in for the host's serial library: a port and its RS-232 driver, on the port's device file.
Imports dalritix.IO.Serial.Devices.Interfaces

Namespace dalritix.IO.Serial

    ''' <summary>
    ''' A serial port of the host's and its driver.
    ''' </summary>
    Public Class commport
        Public ReadOnly driver As IDevice
        Private ReadOnly port As String

        Sub New(ByVal port As String)
            Me.port = port
            driver = New Rs232(port)
        End Sub

        ''' <summary>
        ''' The port is available while its device file is there.
        ''' </summary>
        Public ReadOnly Property available() As Boolean
            Get
                Return File.Exists(port)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A device on a serial port. Mono's SerialPort cannot open a pseudo-terminal, so the
    ''' port's device file is opened itself, and read on a background thread into a buffer.
    ''' </summary>
    Public Class Rs232
        Implements IDevice

        Private ReadOnly port As String
        Private mState As IDevice.eState
        Private output As FileStream
        Private ReadOnly received As New Queue(Of Byte)

        Sub New(ByVal port As String)
            Me.port = port
        End Sub

        Public ReadOnly Property name() As String Implements IDevice.name
            Get
                Return port
            End Get
        End Property

        Public Property state() As IDevice.eState Implements IDevice.state
            Get
                Return mState
            End Get
            Set(ByVal value As IDevice.eState)
                mState = value
            End Set
        End Property

        Public ReadOnly Property isOpen() As Boolean Implements IDevice.isOpen
            Get
                Return output IsNot Nothing
            End Get
        End Property

        Public Sub Open() Implements IDevice.Open
            Dim input As New FileStream(port, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            output = New FileStream(port, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            Dim reader As New Threading.Thread(Sub() receive(input))
            reader.IsBackground = True
            reader.Start()
        End Sub

        Private Sub receive(ByVal input As FileStream)
            Try
                Dim value As Integer = input.ReadByte()
                Do While value >= 0
                    SyncLock received
                        received.Enqueue(CByte(value))
                    End SyncLock
                    value = input.ReadByte()
                Loop
            Catch ex As IOException
                ' the other end of the line has gone
            End Try
        End Sub

        Public Sub Write(ByVal text As String) Implements IDevice.Write
            Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(text)
            output.Write(bytes, 0, bytes.Length)
            output.Flush()
        End Sub

        Public Function Read(ByRef value As Byte) As Integer Implements IDevice.Read
            SyncLock received
                If received.Count = 0 Then
                    value = 0
                    Return -1
                End If
                value = received.Dequeue()
                Return value
            End SyncLock
        End Function

        Public Sub clearInputStream()
            SyncLock received
                received.Clear()
            End SyncLock
        End Sub
    End Class

End Namespace
