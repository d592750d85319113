' Stand-in for the accounting program's database layer over its SQL Server database: a SQLite
' company database (schema.sql), read through the framework's ISAFConnect and ISAFObject.

''' <summary>
''' An open company database, its options and its objects.
''' </summary>
Public Class SqliteConnect
    Implements ISAFConnect, ISAFApplication

    Friend ReadOnly Connection As SqliteConnection

    Public Sub New(ByVal FileName As String)
        Connection = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = FileName, .Mode = SqliteOpenMode.ReadWrite}.ToString())
        Connection.Open()
        ' SQL Server's LEFT, which SQLite lacks.
        Connection.CreateFunction("left", Function(Text As String, Length As Integer) If(Text Is Nothing, Nothing, Left(Text, Length)))
    End Sub

    Public ReadOnly Property UserID As String Implements ISAFConnect.UserID
        Get
            Return Environment.UserName
        End Get
    End Property

    Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The VALUE of the SAFOPTION row with this section and name, else the default. The user's own
    ''' options are the same rows.
    ''' </summary>
    Public Function GetOption(ByVal UserID As String, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Arg5 As Boolean) As Object Implements ISAFConnect.GetOption, ISAFConnect.GetUserOption
        Using Command = Connection.CreateCommand()
            Command.CommandText = "SELECT VALUE FROM SAFOPTION WHERE SECTION=$section AND NAME=$name"
            Command.Parameters.AddWithValue("$section", Section)
            Command.Parameters.AddWithValue("$name", Name)
            Return If(Command.ExecuteScalar(), DefaultValue)
        End Using
    End Function

    Public Function InitObject(ByVal ObjectType As String, ByVal Arg2 As String, ByVal Filter As String, ByVal Arg4 As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
        Return New SqliteObject(Me, ObjectType, Filter)
    End Function
End Class

''' <summary>
''' The rows of a table or a SELECT, read into memory, with a current row. A query that fails throws.
''' </summary>
Public Class SqliteObject
    Implements ISAFObject

    Private ReadOnly mConnect As SqliteConnect
    Private ReadOnly mType As String
    Private ReadOnly mFilter As String
    Private ReadOnly mKey As Object
    Private mColumns As Dictionary(Of String, Integer)
    Private mRows As List(Of Object())
    Private mPos As Integer

    ''' <summary>
    ''' A Key is bound to $key in the filter.
    ''' </summary>
    Friend Sub New(ByVal Connect As SqliteConnect, ByVal ObjectType As String, ByVal Filter As String, Optional ByVal Key As Object = Nothing)
        mConnect = Connect
        mType = ObjectType
        mFilter = Filter
        mKey = Key
        Query()
    End Sub

    Private Sub Query()
        Using Command = mConnect.Connection.CreateCommand()
            If mType.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                Command.CommandText = mType
            Else
                Command.CommandText = "SELECT * FROM " & mType & If(mFilter = "", "", " WHERE " & mFilter)
            End If
            ' SQLite reads isnull as a keyword: SQL Server's two-argument isnull is its ifnull.
            Command.CommandText = Regex.Replace(Command.CommandText, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase)
            If mKey IsNot Nothing Then Command.Parameters.AddWithValue("$key", mKey)
            Using Reader = Command.ExecuteReader()
                mColumns = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To Reader.FieldCount - 1
                    mColumns.TryAdd(Reader.GetName(i), i)
                Next
                ' Each value keeps the type that SQLite gives it in its own row.
                mRows = New List(Of Object())
                Do While Reader.Read()
                    Dim Values(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Values)
                    mRows.Add(Values)
                Loop
            End Using
        End Using
    End Sub

    Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mConnect
        End Get
    End Property

    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return mType
        End Get
    End Property

    Public ReadOnly Property Filter As String Implements ISAFObject.Filter
        Get
            Return mFilter
        End Get
    End Property

    ''' <summary>
    ''' The current row's column, case-blind. "TABLE.FIELD" is FIELD of the TABLE row whose ID is this
    ''' row's IDTABLE. A table with a column ID&lt;this object's table&gt; gives its rows for this row's ID.
    ''' </summary>
    Public Function Field(ByVal Name As String) As Object Implements ISAFObject.Field
        Dim Column As Integer
        If mColumns.TryGetValue(Name, Column) Then Return If(EOF, DBNull.Value, mRows(mPos)(Column))
        Dim Parts = Name.Split("."c)
        If Parts.Length = 2 Then
            Return New SqliteObject(mConnect, "SELECT " & Parts(1) & " FROM " & Parts(0) & " WHERE ID=$key", "", Field("ID" & Parts(0))).Field(Parts(1))
        End If
        Return New SqliteObject(mConnect, Name, "ID" & mType & "=$key", Field("ID"))
    End Function

    Public Sub FirstRec() Implements ISAFObject.FirstRec
        mPos = 0
    End Sub

    Public Sub NextRec() Implements ISAFObject.NextRec
        If Not EOF Then mPos += 1
    End Sub

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mPos >= mRows.Count
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return mRows.Count
        End Get
    End Property

    ''' <summary>
    ''' Runs the query again; KeepPosition stays on the current row's place.
    ''' </summary>
    Public Sub Requery(ByVal KeepPosition As Boolean, ByVal Arg2 As Boolean, ByVal Arg3 As Boolean) Implements ISAFObject.Requery
        Query()
        If Not KeepPosition Then mPos = 0
    End Sub
End Class
