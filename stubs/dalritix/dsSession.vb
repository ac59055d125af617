' Stand-in for the host's typed DataSet: the SessionRecord table that a session plug-in fills.
Namespace dalritix

    Public Class dsSession
        Inherits DataSet

        Public ReadOnly SessionRecord As New SessionRecordDataTable

        Sub New()
            Tables.Add(SessionRecord)
        End Sub

        Public Class SessionRecordDataTable
            Inherits DataTable

            Sub New()
                MyBase.New("SessionRecord")
                Columns.Add("SessionName", GetType(String))
                Columns.Add("Eid", GetType(String))
                Columns.Add("RecordNumber", GetType(Integer))
                Columns.Add("Weight", GetType(Single))
                Columns.Add("TimeStamp", GetType(DateTime))
                For i As Integer = 1 To 5
                    Columns.Add("Text" & i, GetType(String))
                Next
            End Sub

            Public ReadOnly Property Count() As Integer
                Get
                    Return Rows.Count
                End Get
            End Property

            Public Function AddSessionRecordRow(ByVal sessionName As String, ByVal eid As String, ByVal recordNumber As Integer, ByVal weight As Single, ByVal timeStamp As DateTime, ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal text4 As String, ByVal text5 As String) As DataRow
                Return Rows.Add(sessionName, eid, recordNumber, weight, timeStamp, text1, text2, text3, text4, text5)
            End Function
        End Class

    End Class

End Namespace
