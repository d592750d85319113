' Stand-in for the accounting program that loads the plug-in, and for its user: it opens a company
' database, hands the plug-in a console callback and the BPBALANCE object, and exports one balance.
' Usage: dotnet run --project stubs/Host -- company.db <balance ID> <file name>

Public Module Program
    Function Main(ByVal Args() As String) As Integer
        If Args.Length <> 3 Then
            Console.WriteLine("Usage: dotnet run --project stubs/Host -- company.db <balance ID> <file name>")
            Return 2
        End If
        Export(Args(0), New ConsoleCallback(), Args(1), Args(2))
        Return 0
    End Function

    ''' <summary>
    ''' Does the accounting program's part of an export.
    ''' </summary>
    Public Sub Export(ByVal DatabaseFile As String, ByVal Callback As ISAFCallback, ByVal BalanceID As String, ByVal FileName As String)
        Dim Connect As New SqliteConnect(DatabaseFile)
        Dim Balance = Connect.InitObject("BPBALANCE", "", "", "", SAFRecordSetType.SAFSnapShot)
        Dim Plugin As ISAFImportExportNET = New RWBalanceExport()
        Plugin.Callback = Callback
        Plugin.SetOptions(Balance, BalanceID)
        Console.WriteLine("FileMask: " & ParamsValue(Plugin.Properties, "FileMask"))
        Plugin.ExportData(Balance, BalanceID, FileName)
    End Sub
End Module

''' <summary>
''' The accounting program's message boxes and progress bar on the console. The user answers a question
''' with y or n, and an error with a, r or i.
''' </summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    Public Function MsgBox(ByVal ID As Integer, ByVal Message As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Console.WriteLine(Message)
        Select Case Style And 7
            Case SAFMsgBoxStyle.YesNo
                Console.Write("(y/n) ")
                Return If(Answer() = "y", SAFMsgBoxResult.Yes, SAFMsgBoxResult.No)
            Case SAFMsgBoxStyle.AbortRetryIgnore
                Console.Write("(a/r/i) ")
                Select Case Answer()
                    Case "r" : Return CType(MsgBoxResult.Retry, SAFMsgBoxResult)
                    Case "i" : Return CType(MsgBoxResult.Ignore, SAFMsgBoxResult)
                End Select
                Return CType(MsgBoxResult.Abort, SAFMsgBoxResult)
        End Select
        Return CType(MsgBoxResult.Ok, SAFMsgBoxResult)
    End Function

    Private Function Answer() As String
        Return LCase(Left(Console.ReadLine(), 1))
    End Function

    Public Function Notify(ByVal ID As Integer, ByVal Notification As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
        If Text <> "" Then Console.WriteLine(Text)
        Return True
    End Function
End Class
