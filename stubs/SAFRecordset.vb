' Stand-in for the host application's record engine (the inner object that GetISAFObjectImpl
' hands out, and that InitObject returns read-only), with its fields, over the stand-in host's
' SQLite database. Values from callers go into the SQL as parameters.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.Host

    ''' <summary>
    ''' The rows of the table in Query, with Filter and Order, loaded on Init and Requery. Field
    ''' writes and AddNew make a pending edit that Update stores and CancelUpdate drops; moving
    ''' drops it too. Object and link fields return the linked type's rows.
    ''' </summary>
    Public Class SAFRecordset
        Implements ISAFObject

        Private ReadOnly mReadOnly As Boolean
        Private mSAFConnect As ISAFConnect
        Private mParent As ISAFObject
        Private mFields As New SAFFields
        Private ReadOnly mLink As New SAFProperty
        Private mQuery As String = "", mFilter As String = "", mOrder As String = ""
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mEdit As Dictionary(Of String, Object)
        Private mNew As Boolean
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private ReadOnly mLinked As New Dictionary(Of String, KeyValuePair(Of Object, ISAFObject))(StringComparer.OrdinalIgnoreCase)
        Private mTag As Object

        Friend Sub New(connection As SAFConnection, [readOnly] As Boolean)
            mSAFConnect = connection
            mReadOnly = [readOnly]
        End Sub

        Private ReadOnly Property Connection As SAFConnection
            Get
                Return mSAFConnect
            End Get
        End Property

        Friend Shared Function TableOf(query As String) As String
            Return Regex.Match(query, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
        End Function

        Friend ReadOnly Property TableName As String
            Get
                Return TableOf(mQuery)
            End Get
        End Property

        Private ReadOnly Property OnRow As Boolean
            Get
                Return mPos >= 0 AndAlso mPos < mRows.Count
            End Get
        End Property

        Private Function CurrentRow() As Dictionary(Of String, Object)
            If mEdit IsNot Nothing Then Return mEdit
            Return If(OnRow, mRows(mPos), Nothing)
        End Function

        Private Sub Drop()
            mEdit = Nothing
            mNew = False
        End Sub

        Private Sub CheckWritable()
            If mReadOnly Then Throw New InvalidOperationException("The record object of a query is read-only")
        End Sub

        ''' <summary>Loads rows and gives each declared field its type (INTEGER as Integer, TS as Date).</summary>
        Private Function Load(sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
            Dim rows As List(Of Dictionary(Of String, Object)) = Connection.Rows(sql, values)
            For Each row As Dictionary(Of String, Object) In rows
                For Each f As SAFField In mFields.Stored
                    Dim v As Object = Nothing
                    If Not row.TryGetValue(f.Name, v) OrElse IsDBNull(v) Then Continue For
                    If f.FType = SAFDataType.sdtInteger Then row(f.Name) = CInt(v)
                    If f.FType = SAFDataType.sdtTimeStamp Then row(f.Name) = Date.Parse(CStr(v), CultureInfo.InvariantCulture)
                Next
            Next
            Return rows
        End Function

        Public Function Init() As Boolean Implements ISAFObject.Init
            Dim where As New List(Of String), values As New List(Of Object)
            If mLink.Query <> "" Then
                where.Add("(" & mLink.Query.Replace("<?>", "@p0") & ")")
                values.Add(mLink.Value)
            End If
            If mFilter <> "" Then where.Add("(" & mFilter & ")")
            Dim sql As String = "SELECT * FROM (" & mQuery & ")"
            If where.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", where)
            If mOrder <> "" Then sql &= " ORDER BY " & mOrder
            mRows = Load(sql, values.ToArray())
            mPos = 0
            Drop()
            Return True
        End Function

        Public Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim id As Object = If(OnRow AndAlso mRows(mPos).ContainsKey("ID"), mRows(mPos)("ID"), Nothing)
            Init()
            If id IsNot Nothing Then mPos = Math.Max(0, mRows.FindIndex(Function(r) Equals(r("ID"), id)))
            Return True
        End Function

        Public Property Field(pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim f As SAFField = mFields.Item(pIndex)
                If f IsNot Nothing AndAlso Not f.Stored Then Return Linked(f)
                Dim row As Dictionary(Of String, Object) = CurrentRow()
                If row Is Nothing Then Return Nothing
                Dim v As Object = Nothing
                If Not row.TryGetValue(pIndex, v) Then Throw New ArgumentException("There is no field " & pIndex & " in " & TableName)
                Return v
            End Get
            Set(value As Object)
                CheckWritable()
                If mEdit Is Nothing Then
                    If Not OnRow Then Throw New InvalidOperationException("There is no current record in " & TableName)
                    mEdit = New Dictionary(Of String, Object)(mRows(mPos), StringComparer.OrdinalIgnoreCase)
                End If
                If Not mEdit.ContainsKey(pIndex) Then Throw New ArgumentException("There is no field " & pIndex & " in " & TableName)
                mEdit(pIndex) = value
            End Set
        End Property

        ''' <summary>
        ''' The LinkObject type, queried with LinkQuery where &lt;?&gt; is this row's LinkProperty.Value
        ''' field; a member object fills LinkProperty.Name from it on AddNew. Kept while that value stays.
        ''' </summary>
        Private Function Linked(f As SAFField) As ISAFObject
            Dim row As Dictionary(Of String, Object) = CurrentRow()
            Dim key As Object = If(row Is Nothing, Nothing, row(f.LinkProperty.Value))
            Dim cached As KeyValuePair(Of Object, ISAFObject) = Nothing
            If mLinked.TryGetValue(f.Name, cached) AndAlso Equals(cached.Key, key) Then Return cached.Value
            Dim obj As ISAFObject = SAFRegistry.CreateObject(f.LinkObject & "_NET." & f.LinkObject, mSAFConnect)
            Dim link As SAFProperty = obj.LinkProperty
            link.Query = f.LinkQuery
            link.Value = key
            If f.FType = SAFDataType.sdtObject Then link.Name = f.LinkProperty.Name
            obj.Init()
            mLinked(f.Name) = New KeyValuePair(Of Object, ISAFObject)(key, obj)
            Return obj
        End Function

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            CheckWritable()
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each f As SAFField In mFields.Stored
                Select Case f.FType
                    Case SAFDataType.sdtInteger
                        mEdit(f.Name) = 0
                    Case SAFDataType.sdtTimeStamp
                        mEdit(f.Name) = DBNull.Value
                    Case Else
                        mEdit(f.Name) = ""
                End Select
            Next
            If mEdit.ContainsKey("SYS_FLAGS") Then mEdit("SYS_FLAGS") = 256
            If mLink.Name <> "" Then mEdit(mLink.Name) = mLink.Value
            mNew = True
            Return True
        End Function

        Public Function Update() As Boolean Implements ISAFObject.Update
            If mEdit Is Nothing Then Return True
            Dim names As New List(Of String), values As New List(Of Object)
            For Each f As SAFField In mFields.Stored
                If f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                names.Add(f.Name)
                values.Add(mEdit(f.Name))
            Next
            Try
                Dim id As Object
                If mNew Then
                    Connection.Execute("INSERT INTO " & TableName & " (" & String.Join(", ", names) & ") VALUES (" &
                                       String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", values.ToArray())
                    id = Connection.Scalar("SELECT last_insert_rowid()")
                Else
                    id = mEdit("ID")
                    values.Add(id)
                    Connection.Execute("UPDATE " & TableName & " SET " & String.Join(", ", names.Select(Function(n, i) n & "=@p" & i)) &
                                       " WHERE ID=@p" & names.Count, values.ToArray())
                End If
                Dim row As Dictionary(Of String, Object) = Load("SELECT * FROM " & TableName & " WHERE ID=@p0", id)(0)
                If mNew Then
                    mRows.Add(row)
                    mPos = mRows.Count - 1
                Else
                    mRows(mPos) = row
                End If
            Catch ex As SqliteException
                mAttributes(ISAFObjectAttributeEnum.saoErrorDescription) = ex.Message
                Return False
            End Try
            Drop()
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            Drop()
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            CheckWritable()
            If mNew Then Return CancelUpdate()
            If Not OnRow Then Return False
            Connection.Execute("DELETE FROM " & TableName & " WHERE ID=@p0", mRows(mPos)("ID"))
            mRows.RemoveAt(mPos)
            Drop()
            Return True
        End Function

        ''' <summary>Checks each text value against its field's Size.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Dim row As Dictionary(Of String, Object) = CurrentRow()
                If row Is Nothing Then Return True
                For Each f As SAFField In mFields.Stored
                    If f.Size > 0 AndAlso TypeOf row(f.Name) Is String AndAlso CStr(row(f.Name)).Length > f.Size Then
                        mAttributes(ISAFObjectAttributeEnum.saoErrorDescription) = f.Name & " is longer than " & f.Size & " characters"
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Public Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Drop()
            mPos = Math.Max(-1, Math.Min(mRows.Count, If(start Is Nothing, mPos, CInt(start)) + off))
            Return OnRow
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return Move(0, 0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return Move(0, mRows.Count - 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return Move(-1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return Move(1)
        End Function

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return Not mNew AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return Not mNew AndAlso (mPos >= mRows.Count OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return If(OnRow, CObj(mPos), Nothing)
            End Get
            Set(value As Object)
                Move(0, value)
            End Set
        End Property

        ''' <summary>Moves to the first row from the current one on that matches vFind, a WHERE clause.</summary>
        Public Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
            Drop()
            Dim ids As New HashSet(Of Long)(From r In Connection.Rows("SELECT ID FROM (" & mQuery & ") WHERE " & vFind) Select CLng(r("ID")))
            For i As Integer = Math.Max(mPos, 0) To mRows.Count - 1
                If ids.Contains(CLng(mRows(i)("ID"))) Then Return Move(0, i)
            Next
            Move(0, mRows.Count)
            Return False
        End Function

        ''' <summary>The values of rows rows (-1: all) from start (a bookmark) or the current row, as (field, row).</summary>
        Public Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim names As String()
            If fields Is Nothing Then
                names = If(mFields.Stored.Any(), mFields.Stored.Select(Function(f) f.Name).ToArray(), If(mRows.Count > 0, mRows(0).Keys.ToArray(), {}))
            ElseIf TypeOf fields Is String Then
                names = {CStr(fields)}
            Else
                names = CType(fields, IEnumerable).Cast(Of Object).Select(Function(x) CStr(x)).ToArray()
            End If
            Dim first As Integer = Math.Max(0, If(start Is Nothing, mPos, CInt(start)))
            Dim n As Integer = Math.Max(0, mRows.Count - first)
            If rows >= 0 Then n = Math.Min(rows, n)
            Dim result(names.Length - 1, n - 1) As Object
            For r As Integer = 0 To n - 1
                For c As Integer = 0 To names.Length - 1
                    result(c, r) = mRows(first + r)(names(c))
                Next
            Next
            Move(0, first + n)
            Return result
        End Function

        Public Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = newFields
            Connection.CreateTable(TableName, mFields)
            Return True
        End Function

        Public Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
            Throw New NotSupportedException(TableName & " has no method " & name)
        End Function

        Public Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Dim value As Object = Nothing
                If mAttributes.TryGetValue(index, value) Then Return value
                Return If(index = ISAFObjectAttributeEnum.saoErrorDescription, "", Nothing)
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return TableName
            End Get
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLink
            End Get
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(value As String)
                mQuery = value
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(value As String)
                mFilter = value
            End Set
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(value As String)
                mOrder = value
            End Set
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag
            Get
                Return mTag
            End Get
            Set(value As Object)
                mTag = value
            End Set
        End Property

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mSAFConnect
            End Get
            Set(value As ISAFConnect)
                mSAFConnect = value
            End Set
        End Property

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(value As ISAFObject)
                mParent = value
            End Set
        End Property

    End Class

    ''' <summary>The field list of a record object.</summary>
    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of SAFField)

        Public Sub Clear() Implements ISAFFields.Clear
            mList.Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Public Sub Add(fld As ISAFField) Implements ISAFFields.Add
            mList.Add(fld)
        End Sub

        Friend Function Item(name As String) As SAFField
            Return mList.Find(Function(f) f.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The fields that are columns of the table (not object or link fields).</summary>
        Friend ReadOnly Property Stored As IEnumerable(Of SAFField)
            Get
                Return mList.Where(Function(f) f.Stored)
            End Get
        End Property

    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New HashSet(Of ISAFFieldAttributeEnum)

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty Implements ISAFField.LinkProperty

        Public Property Attributes(index As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
            Get
                Return mAttributes.Contains(index)
            End Get
            Set(value As Boolean)
                If value Then mAttributes.Add(index) Else mAttributes.Remove(index)
            End Set
        End Property

        Friend ReadOnly Property Stored As Boolean
            Get
                Return FType <> SAFDataType.sdtObject AndAlso FType <> SAFDataType.sdtLink
            End Get
        End Property

    End Class

    ''' <summary>A name and a value; a record object's own one also carries the owner's link query.</summary>
    Public Class SAFProperty
        Implements ISAFProperty

        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value

        ''' <summary>The owner's LinkQuery, where &lt;?&gt; stands for Value; "" for a record object of its own.</summary>
        Friend Property Query As String = ""

    End Class

End Namespace
