' Wraps an inner data-layer object taken from the connection and exposes it to COM as an
' ISAFObject for the GARegister4Cat table, forwarding navigation, editing and property calls while
' adding table-specific rules. Assigning SAFConnect must come first: that setter creates the inner
' object, makes this wrapper its parent and builds the field list and base query, and every other
' member dereferences it. Update fills DXCode, the timestamp and a flag bit, then checks unique
' fields before writing. IsValid requires a Code and rejects the record when an item linked to it
' is linked to more than one category stored under its current name. The Attributes getter answers
' index layout, dependent tables and the error text itself, so errors raised here are kept in a
' private field and returned from there; text comparison makes the string checks case-insensitive.
Option Compare Text

''' <summary>
''' With no class interface and ISAFObject as the default interface, COM clients reach this class
''' only through ISAFObject, created under the ProgId below.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("GARegister4Cat_NET.GARegister4Cat")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class GARegister4Cat
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection given through the SAFConnect property; also used to create params, translate
    ''' messages and run the category check query.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner data-layer object that does the storage and navigation; it is Nothing until SAFConnect
    ''' is first assigned, so any earlier call fails.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Parent set by the host; kept apart from mData.Parent, which is this wrapper.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Last error raised by this wrapper and returned for saoErrorDescription; it is written only
    ''' on failures and never cleared on success.
    ''' </summary>
    Dim mErrorDescription As String = ""
#Region "Methods"
    ''' <summary>
    ''' Checks run in order and stop at the first failure: data-layer validity, then an empty Code,
    ''' then the duplicate-category query; a False result leaves its reason in mErrorDescription.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' The data layer's own check runs first. Its error is copied because this class
            ' answers saoErrorDescription from mErrorDescription, not from mData.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so the record counts as valid.
            If mData.EOF Then Return True
            ' OrElse stops at DBNull, so the string comparison only runs on a real value; a Code
            ' of spaces does not equal the empty string and passes.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The two translated pieces are joined with no separator, so any spacing in the
                ' message comes from the translations themselves.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFTypeLibNET.SAFLanguageEnum.salUser) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.salUser)
                Return False
            End If
            Dim cat As SAFTypeLibNET.ISAFObject
            ' Drops the last three characters of the type name: "GARegister4Cat" becomes
            ' "GARegister4", giving the tables GARegister4CatRel and GARegister4Cat and the
            ' columns IDGARegister4 and IDGARegister4Cat used below.
            Dim s As String = Left(SAFType, Len(SAFType) - 3)
            ' A blank or whitespace-only Category skips the query.
            If Trim(mData.Field("Category")) <> "" Then
                ' The inner select collects every item linked to this record through the relation
                ' table; the outer query counts each such item's links to categories whose stored
                ' Category equals this record's trimmed name and returns a row when any count
                ' exceeds one. Single quotes are doubled to stay inside the N'' literal. Example:
                ' item 7 linked to categories 3 and 9, both named "Fuel", gives a count of 2 and
                ' fails.
                cat = mSAFConnect.Parent.InitObject( _
                "select top 1 A.ID" & s & ", B.Category" & vbCrLf & _
                "from " & s & "CatRel A with (nolock) inner join " & s & "Cat B with (nolock) on A.ID" & s & "Cat=B.ID" & vbCrLf & _
                "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                "      and A.ID" & s & " in (select ID" & s & " from " & s & "CatRel where ID" & s & "Cat=" & CStr(mData.Field("ID")) & ")" & vbCrLf & _
                "group by A.ID" & s & ", B.Category" & vbCrLf & _
                "having Count(*)>1", "", "", "", SAFTypeLibNET.SAFRecordSetType.srtForwardOnly)
                ' Any row at all means a clash; only EOF is read, so a forward-only set is enough.
                If Not cat.EOF Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", SAFTypeLibNET.SAFLanguageEnum.salUser) & " " & mSAFConnect.Parent.Translate("Err_CatRel", SAFTypeLibNET.SAFLanguageEnum.salUser)
                    Return False
                End If
            End If
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Without params a new set is created and, for a nonzero pID, pID is stored in it as ID; the
    ''' inner Execute always gets 0 for its own ID argument, so the ID reaches it only through
    ''' params. Supplied params are used as given and pID is ignored. Because params is ByRef, a
    ''' created set is handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An Integer used as a condition is true for any nonzero value, so pID 0 adds no ID.
            If pID Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Return mData.Execute(name, params, 0)
    End Function


    ''' <summary>
    ''' Replaces the inner object's field list with this table's nine columns and sets its base
    ''' query; it is called once, from the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        Dim f As SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Empties any fields the inner object already holds before the definitions below are
            ' added.
            .Clear()
            ' Each block creates a field, sets it up through With and then adds it; f is pointed
            ' at a fresh field each time.
            f = .newField
            With f
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.sdtInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSystem) = True
                ' ID is a system field that is not copied and carries the unique index.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.indUnique
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.sdtText
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "RECORD_STATE"
                .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
                ' RECORD_STATE holds a single read-only character.
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "TS"
                ' TS is overwritten with the current time on every Update.
                .FType = SAFTypeLibNET.SAFDataType.sdtTimeStamp
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "NAME"
                .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
                .Size = 127
                ' NAME, DXCODE, CODE and CATEGORY all carry the same safSysDef and read-only
                ' attributes.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "DXCODE"
                .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
                ' DXCODE and CODE are unique here and in saoGroupings; keep both
                ' places in step.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.indDunique
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "CODE"
                .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.indDunique
            End With
            .Add(f)
            f = .newField
            With f
                .Name = "CATEGORY"
                .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .newField
            With f
                ' Relation to the link rows whose IDGAREGISTER4CAT equals this record's ID.
                ' They are linked as members, with cascade.
                .Name = "GAREGISTER4CATREL"
                .FType = SAFTypeLibNET.SAFDataType.sdtObject
                .LinkObject = "GAREGISTER4CATREL"
                ' The three link flags are combined bitwise with Or into one value.
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLinkToMember Or SAFTypeLibNET.LinkAttributeEnum.safLinkedField Or SAFTypeLibNET.LinkAttributeEnum.safLinkCascade
                ' The placeholder sits where IDGAREGISTER4CAT is compared; the link property pairs
                ' that column with this record's ID field.
                .LinkQuery = "IDGAREGISTER4CAT=<?>"
                With .LinkProperty
                    .Name = "IDGAREGISTER4CAT"
                    .Value = "ID"
                End With
            End With
            .Add(f)
        End With
        ' Base query reads every column of the table; Order and Filter are set separately through
        ' their own properties.
        mData.Query = "SELECT * FROM GAREGISTER4CAT"

    End Sub
    ''' <summary>
    ''' IsValid builds table and column names from this string, so changing it changes that query.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "GARegister4Cat"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function
    ''' <summary>
    ''' DXCode is generated when empty, or replaced with Code when the user option UpdateRegisterXML
    ''' is on; otherwise it is left as it is.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears the 256 bit and keeps the rest: 257 gives 257 And 1 = 1, while
        ' 5 gives 5 And 261 = 5.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' Uniqueness is checked before writing. On failure the pending edit is cancelled, and the
        ' error is left on the data layer's saoErrorDescription.
        Dim err As String = ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        If err <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription) = err
            ' Also kept in mErrorDescription, because this class's Attributes getter answers
            ' saoErrorDescription from that field rather than from the inner object.
            mErrorDescription = err
            Return False
        End If

        ' Reached only when no unique clash was found; the result is the inner object's own write
        ' result.
        Return mData.Update
    End Function
    ''' <summary>
    ''' The members from here to the end of the region forward to the inner object with their
    ''' arguments unchanged; Update also calls this one on a unique-field clash.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    ''' <summary>
    ''' Omitted arguments reach the inner object as memberQuery True and deep and localQuery False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.safFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' When the caller omits them, the inner object receives the defaults declared here: -1 rows,
    ''' no start or field list, bookmarks included.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
#End Region

#Region "Properties"

    ''' <summary>
    ''' Field definitions seen here are the ones InitFields built on the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reading does no dotted-path handling; a name such as "A.B" is passed to the inner object as
    ''' it is.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned through Field. Plain values, including
            ' strings, go through let_Field.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Sets saoCrossObjectIndex on the data layer before writing through the related
                ' object.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                ' Splits at the first dot only: "GAREGISTER4CATREL.CODE" reads the
                ' GAREGISTER4CATREL object field and sets CODE on it, while in "A.B.C" the name
                ' "B.C" is passed whole to object A.
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim tmpObj As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, pos - 1))
                tmpObj.Field(Mid(pIndex, pos + 1)) = value
            Else
                ' Plain values for an undotted name are written directly on the inner object.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            ' Assigning here replaces the base query set by InitFields.
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Six attributes are answered here; all others are read from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim myParams As SAFParamsTypeLib.ISAFParams
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoGroupings
                    myParams = mSAFConnect.Parent.newISAFParams()
                    ' ID is both clustered and primary, and two single-field unique indexes cover
                    ' DXCODE and CODE, each as a named section with Unique True and its column in
                    ' Field_1.
                    ServFunctions.SAFServFunctions.ParamsValue(myParams, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(myParams, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(myParams, "U_GARegister4Cat_DXCODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(myParams, "U_GARegister4Cat_DXCODE", "Field_1") = "DXCODE"
                    ServFunctions.SAFServFunctions.ParamsValue(myParams, "U_GARegister4Cat_CODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(myParams, "U_GARegister4Cat_CODE", "Field_1") = "CODE"

                    Return myParams
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossLinks
                    ' Array bounds are inclusive, so deps(4, 2) is five rows by three columns;
                    ' each row gives a dependent object, its IDGAREGISTER4CAT column and a False
                    ' flag.
                    Dim deps(4, 2) As Object
                    deps(0, 0) = "GARegister4CatRel"
                    deps(0, 1) = "IDGAREGISTER4CAT"
                    deps(0, 2) = False
                    deps(1, 0) = "BPBalance"
                    deps(1, 1) = "IDGAREGISTER4CAT"
                    deps(1, 2) = False
                    deps(2, 0) = "BPDaybook"
                    deps(2, 1) = "IDGAREGISTER4CAT"
                    deps(2, 2) = False
                    deps(3, 0) = "BPFlow"
                    deps(3, 1) = "IDGAREGISTER4CAT"
                    deps(3, 2) = False
                    deps(4, 0) = "BPGLedger"
                    deps(4, 1) = "IDGAREGISTER4CAT"
                    deps(4, 2) = False
                    Return deps
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                ' saoModified and saoLocked are always reported as False, whatever the data
                ' layer says.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoModified
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoTransactionID
                    ' A fixed number is returned for saoTransactionID rather than one read from
                    ' the inner object.
                    Return 3043
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same rule as the Field setter, with no special cases, so writing saoErrorDescription
            ' here goes to the inner object while reading it still returns mErrorDescription.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates and sets up the inner object; later ones replace
    ''' mSAFConnect but leave the inner object's connection as first set.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's Parent is this wrapper, not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs last, once mData exists and has its connection.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only here; it is not passed to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property
#End Region
End Class
