' Stand-in for the ADODB COM library, which this machine lacks: only the members the program calls.
' SQL Server can't be had either, so it hands the work on to SQLite (Mono.Data.Sqlite): the folder
' named by ADODB_SERVERS holds one folder per server (a connection string's Data Source) and each
' database (its Initial Catalog) is a file <catalog>.db in it. A server's Master catalog answers
' sysdatabases with one name for each such file.

Public Enum CursorTypeEnum
    adOpenStatic = 3
End Enum

Public Enum CursorLocationEnum
    adUseClient = 3
End Enum

Public Enum LockTypeEnum
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

Public Enum CommandTypeEnum
    adCmdText = 1
End Enum

Public Enum SearchDirectionEnum
    adSearchForward = 1
End Enum

Public Enum AffectEnum
    adAffectAll = 3
End Enum

Public Enum StreamTypeEnum
    adTypeBinary = 1
End Enum

Public Enum SaveOptionsEnum
    adSaveCreateOverWrite = 2
End Enum

Friend Module Server
    Function OpenDatabase(ByVal ConnectionString As String) As SqliteConnection
        Dim Parts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Part As String In ConnectionString.Split(";"c)
            If Part.Contains("=") Then Parts(Part.Split("="c)(0).Trim()) = Part.Split("="c)(1).Trim()
        Next
        Dim Folder As String = Path.Combine(Environment.GetEnvironmentVariable("ADODB_SERVERS"), Parts("Data Source"))
        If Not Directory.Exists(Folder) Then Throw New Exception("SQL Server " & Parts("Data Source") & " does not exist or can't be reached.")
        Dim Catalog As String = Parts("Initial Catalog")
        Dim Cn As SqliteConnection
        If String.Equals(Catalog, "Master", StringComparison.OrdinalIgnoreCase) Then
            Cn = New SqliteConnection("Data Source=:memory:")
            Cn.Open()
            Run(Cn, "create table sysdatabases (name text collate nocase)")
            For Each DbFile As String In Directory.GetFiles(Folder, "*.db")
                Dim Cmd As New SqliteCommand("insert into sysdatabases values (@name)", Cn)
                Cmd.Parameters.AddWithValue("@name", Path.GetFileNameWithoutExtension(DbFile))
                Cmd.ExecuteNonQuery()
            Next
        Else
            Dim DbFile As String = Path.Combine(Folder, Catalog & ".db")
            If Not File.Exists(DbFile) Then Throw New Exception("Cannot open database """ & Catalog & """ on " & Parts("Data Source") & ".")
            ' A comma breaks Mono.Data.Sqlite's connection string, so the folder goes in as its DataDirectory.
            AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
            Cn = New SqliteConnection("Data Source=|DataDirectory|/" & Catalog & ".db;FailIfMissing=True")
            Cn.Open()
        End If
        Return Cn
    End Function

    Sub Run(ByVal Cn As SqliteConnection, ByVal Sql As String)
        Dim Cmd As New SqliteCommand(ToSqlite(Sql), Cn)
        Cmd.ExecuteNonQuery()
    End Sub

    ' SQL Server's "select top N ..." is SQLite's "select ... limit N".
    Function ToSqlite(ByVal Sql As String) As String
        Return Regex.Replace(Sql, "^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function
End Module

<Runtime.InteropServices.ProgId("ADODB.Recordset")>
Public Class Recordset
    Private Table As DataTable
    Private Adapter As SqliteDataAdapter
    Private Position As Integer
    Public Property CursorLocation As CursorLocationEnum
    Public Property LockType As LockTypeEnum
    Public Property ActiveConnection As Object

    ' Reads all the rows at once, so the Recordset also serves once disconnected.
    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As String, Optional ByVal CursorType As Integer = -1, Optional ByVal LockType As Integer = -1, Optional ByVal Options As Integer = -1)
        Adapter = New SqliteDataAdapter(ToSqlite(Source), OpenDatabase(ActiveConnection))
        Table = New DataTable
        Adapter.Fill(Table)
        Position = 0
    End Sub

    Public Sub Close()
        Adapter.SelectCommand.Connection.Close()
        Table = Nothing
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return Table.Rows.Count
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return Position >= Table.Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            Return Table.Rows.Count = 0
        End Get
    End Property

    Public Sub MoveFirst()
        Position = 0
    End Sub

    Public Sub MoveNext()
        Position += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    Friend Function Column(ByVal Index As Object) As DataColumn
        Column = If(TypeOf Index Is String, Table.Columns(CStr(Index)), Table.Columns(CInt(Index)))
        If Column Is Nothing Then Throw New Exception("Item " & Index & " cannot be found in the collection.")
    End Function

    Friend Function Row() As DataRow
        If BOF Or EOF Then Throw New Exception("Either BOF or EOF is True: there is no current record.")
        Return Table.Rows(Position)
    End Function

    ' Takes the form "Column = 'value'", where '' stands for ' in the value, and searches from the
    ' current row on; no match leaves EOF.
    Public Sub Find(ByVal Criteria As String, Optional ByVal SkipRecords As Integer = 0, Optional ByVal SearchDirection As Integer = 1)
        Dim Criterion As Match = Regex.Match(Criteria, "^\s*(\w+)\s*=\s*'((?:[^']|'')*)'\s*$", RegexOptions.Singleline)
        If Not Criterion.Success Then Throw New Exception("Find does not take: " & Criteria)
        Dim Col As DataColumn = Column(Criterion.Groups(1).Value)
        Dim Value As String = Criterion.Groups(2).Value.Replace("''", "'")
        Position += SkipRecords
        While Not EOF AndAlso Not String.Equals(Table.Rows(Position)(Col) & "", Value, StringComparison.OrdinalIgnoreCase)
            Position += 1
        End While
    End Sub

    Public Sub AddNew()
        Table.Rows.Add(Table.NewRow())
        Position = Table.Rows.Count - 1
    End Sub

    ' Writes the edited and added rows back to the table they were read from.
    Public Sub UpdateBatch(Optional ByVal AffectRecords As Integer = 3)
        Dim Builder As New SqliteCommandBuilder(Adapter)
        Adapter.Update(Table)
    End Sub
End Class

Public Class Fields
    Private ReadOnly Rs As Recordset

    Friend Sub New(ByVal Rs As Recordset)
        Me.Rs = Rs
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return New Field(Rs, Rs.Column(Index))
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly Rs As Recordset
    Private ReadOnly Col As DataColumn

    Friend Sub New(ByVal Rs As Recordset, ByVal Col As DataColumn)
        Me.Rs = Rs
        Me.Col = Col
    End Sub

    Public Property Value As Object
        Get
            Return Rs.Row()(Col)
        End Get
        Set(ByVal Value As Object)
            Rs.Row()(Col) = If(Value, DBNull.Value)
        End Set
    End Property
End Class

Public Class Connection
    Private Cn As SqliteConnection

    Public Sub Open(ByVal ConnectionString As String)
        Cn = OpenDatabase(ConnectionString)
    End Sub

    Public Sub Execute(ByVal CommandText As String)
        Run(Cn, CommandText)
    End Sub

    Public Sub BeginTrans()
        Run(Cn, "begin")
    End Sub

    Public Sub CommitTrans()
        Run(Cn, "commit")
    End Sub

    Public Sub RollbackTrans()
        Run(Cn, "rollback")
    End Sub

    Public Sub Close()
        Cn.Close()
    End Sub
End Class

' Keeps the bytes written to it until SaveToFile writes them out.
Public Class Stream
    Private ReadOnly Bytes As New MemoryStream
    Public Property [Type] As StreamTypeEnum

    Public Sub Open()
        Bytes.SetLength(0)
    End Sub

    Public Sub Write(ByVal Buffer As Object)
        Bytes.Write(Buffer, 0, Buffer.Length)
    End Sub

    Public Sub SaveToFile(ByVal FileName As String, Optional ByVal Options As Integer = 1)
        If Options <> SaveOptionsEnum.adSaveCreateOverWrite AndAlso File.Exists(FileName) Then Throw New IOException("Write to file failed: " & FileName & " exists.")
        File.WriteAllBytes(FileName, Bytes.ToArray())
    End Sub

    Public Sub Close()
        Bytes.SetLength(0)
    End Sub
End Class
