''' <summary>
''' A company database made from the host's schema file, and the export's output files beside it.
''' </summary>
Friend Class Company
    ''' <summary>
    ''' Balance 1 of 2025: account 100000 in debit, 200000 in credit with a required partner code taken
    ''' from the source register, and 300000 in credit from a debit row and a larger credit row. The own
    ''' company is 1.
    ''' </summary>
    Public Const Balance As String =
        "INSERT INTO BPBALANCE VALUES (1, '2025-12-31');
        INSERT INTO GRCOMPANY VALUES (1, '10000001', NULL);
        INSERT INTO GAREGISTER1 VALUES (1, '800599');
        INSERT INTO BRACCOUNT VALUES (1, '100000', 'N', 'N', 'N', 'N'), (2, '200000', 'N', 'N', 'N', 'Y'), (3, '300000', 'N', 'N', 'N', 'N');
        INSERT INTO BPBALANCEROW VALUES (1, 1, NULL, NULL, NULL, NULL, NULL, 1, 1000, 0),
            (2, 1, NULL, NULL, NULL, NULL, 1, 2, 0, 500.5), (3, 1, NULL, NULL, NULL, NULL, NULL, 3, 0, 599.5),
            (4, 1, NULL, NULL, NULL, NULL, NULL, 3, 100, 0);
        INSERT INTO SAFOPTION VALUES ('Owner', 'GRCompany', '1');"

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Public ReadOnly Database As String = Path.Combine(Folder, "company.db")
    ''' <summary>
    ''' Holds a backslash, as the plug-in needs: it writes "exports\balance.xml" and ".txt" in Folder.
    ''' </summary>
    Public ReadOnly FileName As String = Path.Combine(Folder, "exports\balance")

    Public Sub New(ByVal Inserts As String)
        Execute(File.ReadAllText("schema.sql") & Inserts)
    End Sub

    ''' <summary>
    ''' Runs SQL on the database, with Folder bound to $folder.
    ''' </summary>
    Public Sub Execute(ByVal Sql As String, Optional ByVal Folder As String = "")
        Using Connection As New SqliteConnection("Data Source=" & Database)
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = Sql
                Command.Parameters.AddWithValue("$folder", Folder)
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Exports balance 1 as the host's start does.
    ''' </summary>
    Public Function Export(ByVal Callback As RecordingCallback) As RecordingCallback
        Program.Export(Database, Callback, "1", FileName)
        Return Callback
    End Function

    Public Function Xml() As String
        Return File.ReadAllText(FileName & ".xml")
    End Function

    Public Function Text() As String
        Return File.ReadAllText(FileName & ".txt")
    End Function
End Class

''' <summary>
''' Records the messages and progress, and answers questions from Answers: No or Abort when none is left.
''' </summary>
Friend Class RecordingCallback
    Implements ISAFCallback

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of MsgBoxResult)
    Public ReadOnly Progress As New List(Of String)
    Public Maximum As Object
    ''' <summary>
    ''' Notify returns False on this progress report, counted from 1.
    ''' </summary>
    Public StopAt As Integer

    Public Function MsgBox(ByVal ID As Integer, ByVal Message As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Message)
        If (Style And 7) = SAFMsgBoxStyle.YesNo Then Return If(Answers.Count > 0, Answers.Dequeue(), MsgBoxResult.No)
        If (Style And 7) = SAFMsgBoxStyle.AbortRetryIgnore Then Return If(Answers.Count > 0, Answers.Dequeue(), MsgBoxResult.Abort)
        Return MsgBoxResult.Ok
    End Function

    Public Function Notify(ByVal ID As Integer, ByVal Notification As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
        If Notification = enuSAFNotifies.NotifySetMax Then
            Maximum = Value
            Return True
        End If
        Progress.Add(Text)
        Return Progress.Count <> StopAt
    End Function
End Class
