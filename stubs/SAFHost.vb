' Stand-in for the host application, which is not to be had: the connection, the server and the
' ProgId registry that the register classes run in, over a SQLite database (Microsoft.Data.Sqlite).
' A program opens a SAFConnection on a database file and creates the classes by their ProgId.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.Host

    ''' <summary>
    ''' The connection: opens the database, creates the table of every registered type from that
    ''' type's own Fields and the log table, and keeps the audited types and the user options.
    ''' </summary>
    Public Class SAFConnection
        Implements ISAFConnect, IDisposable

        Private ReadOnly Db As SqliteConnection
        Private ReadOnly mServer As SAFServer
        Private ReadOnly mUserOptions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The types whose changes are audited: GetAudit answers the asked action for them.</summary>
        Public ReadOnly Property AuditedTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(file As String)
            Db = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file}.ToString())
            Db.Open()
            mServer = New SAFServer(Me)
            Execute("CREATE TABLE IF NOT EXISTS SAFLOG (ID INTEGER PRIMARY KEY, TS TEXT, ACTION INTEGER, SAFTYPE TEXT COLLATE NOCASE, OBJECTID INTEGER, TEXT TEXT, CODE TEXT COLLATE NOCASE, X INTEGER)")
            For Each progId As String In SAFRegistry.Classes.Keys
                Dim obj As ISAFObject = SAFRegistry.CreateObject(progId, Me)
                CreateTable(SAFRecordset.TableOf(obj.Query), obj.Fields)
            Next
        End Sub

        Public Sub SetUserOption([module] As String, name As String, value As Object)
            mUserOptions([module] & "/" & name) = value
        End Sub

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFRecordset(Me, False)
        End Function

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public Function GetAudit(user As Integer, [module] As String, type As String, Optional id As Integer = 0, Optional action As AuditActionEnum = AuditActionEnum.sfAudEdit) As Integer Implements ISAFConnect.GetAudit
            Return If(AuditedTypes.Contains(type), CInt(action), 0)
        End Function

        Public Sub WriteLog(action As LogActionEnum, type As String, id As Integer, text As String, code As String, Optional x As Integer = 0) Implements ISAFConnect.WriteLog
            Execute("INSERT INTO SAFLOG (TS, ACTION, SAFTYPE, OBJECTID, TEXT, CODE, X) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", Now, action, type, id, text, code, x)
        End Sub

        Public Function GetUserOption(Optional user As Integer = 0, Optional [module] As String = "", Optional name As String = "", Optional id As Integer = 0, Optional defaultValue As Object = Nothing) As Object Implements ISAFConnect.GetUserOption
            Dim value As Object = Nothing
            Return If(mUserOptions.TryGetValue([module] & "/" & name, value), value, defaultValue)
        End Function

        ''' <summary>Creates the table of the stored fields, or adds the columns that it lacks.</summary>
        Friend Sub CreateTable(table As String, fields As SAFFields)
            Dim have As New HashSet(Of String)(Rows("PRAGMA table_info(" & table & ")").Select(Function(r) CStr(r("name"))), StringComparer.OrdinalIgnoreCase)
            Dim missing = From f In fields.Stored Where Not have.Contains(f.Name) Select ColumnDef(f)
            If have.Count = 0 Then
                Execute("CREATE TABLE " & table & " (" & String.Join(", ", missing) & ")")
            Else
                For Each column As String In missing
                    Execute("ALTER TABLE " & table & " ADD COLUMN " & column)
                Next
            End If
        End Sub

        Private Shared Function ColumnDef(f As SAFField) As String
            If f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Return "ID INTEGER PRIMARY KEY"
            Select Case f.FType
                Case SAFDataType.sdtInteger
                    Return f.Name & " INTEGER"
                Case SAFDataType.sdtTimeStamp
                    Return f.Name & " TEXT"
                Case Else
                    Return f.Name & " TEXT COLLATE NOCASE"
            End Select
        End Function

        Friend Function TableExists(table As String) As Boolean
            Return CLng(Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", table)) > 0
        End Function

        Private Function Command(sql As String, values() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = Db.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Sub Execute(sql As String, ParamArray values() As Object)
            Using cmd As SqliteCommand = Command(sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Scalar(sql As String, ParamArray values() As Object) As Object
            Using cmd As SqliteCommand = Command(sql, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The rows of a query, each a dictionary of its columns (any case); NULL is DBNull.</summary>
        Friend Function Rows(sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Using cmd As SqliteCommand = Command(sql, values), reader As SqliteDataReader = cmd.ExecuteReader()
                Do While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    result.Add(row)
                Loop
            End Using
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Db.Dispose()
        End Sub

    End Class

    ''' <summary>The server: translations, read-only queries and new params trees.</summary>
    Public Class SAFServer
        Implements ISAFServer

        Private Shared ReadOnly Strings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Code", "Code"},
            {"Err_MustHaveAValue", " must have a value"},
            {"Err_CatName", "Category:"},
            {"Err_CatRel", "a register record may belong to only one category of the same group"},
            {"Err_NotUnique", "Another record has the same value in"}}

        Private ReadOnly mConnection As SAFConnection

        Friend Sub New(connection As SAFConnection)
            mConnection = connection
        End Sub

        Public Function Translate(key As String, Optional lang1 As SAFLanguageEnum = SAFLanguageEnum.salUser, Optional lang2 As SAFLanguageEnum = SAFLanguageEnum.salSystem) As String Implements ISAFServer.Translate
            Dim text As String = Nothing
            Return If(Strings.TryGetValue(key, text), text, key)
        End Function

        Public Function InitObject(sql As String, Optional a As String = "", Optional b As String = "", Optional c As String = "", Optional rsType As SAFRecordSetType = SAFRecordSetType.srtReadOnly) As ISAFObject Implements ISAFServer.InitObject
            Dim rs As New SAFRecordset(mConnection, True)
            rs.Query = FromTSql(sql)
            rs.Init()
            Return rs
        End Function

        ''' <summary>Turns the T-SQL that the classes write into SQLite: top N, with (nolock), N'...'.</summary>
        Friend Shared Function FromTSql(sql As String) As String
            Dim parts() As String = Regex.Split(sql, "('(?:[^']|'')*')")
            Dim limit As String = ""
            For i As Integer = 0 To parts.Length - 1 Step 2
                ' SQL Server's NOLOCK hint lets a read see uncommitted rows without taking shared
                ' locks; here the hint is only removed, so SQLite reads under its usual isolation.
                parts(i) = Regex.Replace(parts(i), "\s*\bwith\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
                ' Unlike SQL Server, where TOP N limits only the SELECT it belongs to, this moves
                ' the limit to one LIMIT at the end of the whole statement, so a TOP in a subquery
                ' limits the outer result, and with several TOP clauses only the last one's N is
                ' kept.
                parts(i) = Regex.Replace(parts(i), "\bselect\s+top\s+(\d+)\b", Function(m)
                                                                                     limit = " LIMIT " & m.Groups(1).Value
                                                                                     Return "select"
                                                                                 End Function, RegexOptions.IgnoreCase)
                If i < parts.Length - 1 Then parts(i) = Regex.Replace(parts(i), "\bN$", "")
            Next
            Return String.Join("", parts) & limit
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams("")
        End Function

    End Class

    ''' <summary>A params tree: each node has a key, a value and ordered children (keys in any case).</summary>
    Public Class SAFParams
        Implements ISAFParams

        Friend ReadOnly Key As String
        Private mValue As Object
        Private ReadOnly mChildren As New List(Of SAFParams)

        Friend Sub New(key As String)
            Me.Key = key
        End Sub

        Public Property ParamsValue(ParamArray keys() As String) As Object Implements ISAFParams.ParamsValue
            Get
                Dim node As SAFParams = Find(keys, False)
                Return If(node Is Nothing, Nothing, node.mValue)
            End Get
            Set(value As Object)
                Find(keys, True).mValue = value
            End Set
        End Property

        Public ReadOnly Property ParamsObject(key As String) As ISAFParams Implements ISAFParams.ParamsObject
            Get
                Return If(Find({key}, False), New SAFParams(key))
            End Get
        End Property

        Private Function Find(keys() As String, create As Boolean) As SAFParams
            Dim node As SAFParams = Me
            For Each k As String In keys
                If String.IsNullOrEmpty(k) Then Continue For
                Dim child As SAFParams = node.mChildren.Find(Function(x) String.Equals(x.Key, k, StringComparison.OrdinalIgnoreCase))
                If child Is Nothing Then
                    If Not create Then Return Nothing
                    child = New SAFParams(k)
                    node.mChildren.Add(child)
                End If
                node = child
            Next
            Return node
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mChildren.GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' The ProgId registry, as COM's would be: every class of the program's assemblies that
    ''' implements ISAFObject and carries a ProgId.
    ''' </summary>
    Public Module SAFRegistry

        Private mClasses As Dictionary(Of String, Type)

        Public ReadOnly Property Classes As Dictionary(Of String, Type)
            Get
                If mClasses Is Nothing Then
                    Dim found As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                    Dim typeLib As String = GetType(ISAFObject).Assembly.GetName().Name
                    For Each asm As Assembly In ProgramAssemblies()
                        If Not asm.GetReferencedAssemblies().Any(Function(r) r.Name = typeLib) Then Continue For
                        For Each t As Type In asm.GetTypes()
                            Dim progId As ProgIdAttribute = t.GetCustomAttribute(Of ProgIdAttribute)()
                            If progId IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(t) Then found(progId.Value) = t
                        Next
                    Next
                    mClasses = found
                End If
                Return mClasses
            End Get
        End Property

        Private Iterator Function ProgramAssemblies() As IEnumerable(Of Assembly)
            Dim seen As New HashSet(Of String)
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                seen.Add(asm.GetName().Name)
                Yield asm
            Next
            For Each file As String In IO.Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
                Dim asm As Assembly = Nothing
                Try
                    Dim name As AssemblyName = AssemblyName.GetAssemblyName(file)
                    If seen.Add(name.Name) Then asm = Assembly.Load(name)
                Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is IO.FileLoadException
                End Try
                If asm IsNot Nothing Then Yield asm
            Next
        End Function

        ''' <summary>Creates the class registered as progId (any case) and sets its SAFConnect.</summary>
        Public Function CreateObject(progId As String, connect As ISAFConnect) As ISAFObject
            Dim cls As Type = Nothing
            If Not Classes.TryGetValue(progId, cls) Then Throw New ArgumentException("No class is registered as " & progId)
            Dim obj As ISAFObject = Activator.CreateInstance(cls)
            obj.SAFConnect = connect
            Return obj
        End Function

    End Module

End Namespace
