' Stand-in for the host program's plug-in contract: only the members that session_TruTest uses.
Imports System.Windows.Forms

Namespace dalritix.IO.Serial.Devices.Interfaces

    Public Interface ISession
        Function clearSession(ByVal session_id As String) As Boolean
        Function getSessionRecords(ByVal session_id As String, ByRef dst As dalritix.dsSession) As Integer
        Function listSessions(ByRef count As Integer) As struct_SessionObj()
        Function setSession(ByVal session_id As String) As Boolean
        ReadOnly Property isConnected() As Boolean
        Function connect() As Boolean
        Sub disConnect()
        Function canClearSession(ByVal session_id As String) As Boolean
        Property Message() As IMessage
    End Interface

    ''' <summary>
    ''' What the host gives a plug-in: its status line, its port and its buttons.
    ''' </summary>
    Public Interface IMessage
        Sub StatusMessage(ByVal message As String)
        Function getSessionDevice() As commport
        ReadOnly Property buttonDelete() As Button
        ReadOnly Property buttonDownload() As Button
    End Interface

    Public Interface IDevice
        Enum eDev
            XRS1000
        End Enum

        Enum eState
            Idle
            Busy
            UnLockEid
            LockEid
        End Enum

        ReadOnly Property name() As String
        Property state() As eState
        ReadOnly Property isOpen() As Boolean
        Sub Open()
        Sub Write(ByVal text As String)
        ''' <summary>
        ''' Takes the next byte received; -1, with 0 in the byte, when there is none.
        ''' </summary>
        Function Read(ByRef value As Byte) As Integer
    End Interface

    Public Structure struct_SessionObj
        Public id As String
        Public name As String
        Public num As Integer
    End Structure

    ''' <summary>
    ''' Marks a session plug-in, so that a host can find the one for its device.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class sessionPluginAttribute
        Inherits Attribute

        Public ReadOnly maker As String
        Public ReadOnly models As String
        Public ReadOnly device As IDevice.eDev
        ' The fourth argument; what the host makes of it is not known here.
        Public ReadOnly flag As Boolean

        Sub New(ByVal maker As String, ByVal models As String, ByVal device As IDevice.eDev, ByVal flag As Boolean)
            Me.maker = maker
            Me.models = models
            Me.device = device
            Me.flag = flag
        End Sub
    End Class

End Namespace
