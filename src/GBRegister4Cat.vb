' Wraps a generic record object obtained from the connection and exposes it through ISAFObject as
' the GBRegister4Cat register, adding its field layout, validation, save-time defaults and
' metadata. SAFConnect must be set first: the first time it is set, it fetches the inner object,
' makes this wrapper that object's parent, and builds the fields and query. Every other member
' then reads mData or mSAFConnect without checking for Nothing. Most members forward straight to
' the inner object; IsValid, Update, Execute and the Field and Attributes accessors add their own
' logic. Option Compare Text makes string comparisons here, such as the blank Code check, ignore
' case.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None, COM clients that create this class by its ProgId reach it only
''' through ISAFObject, the declared default interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("GBRegister4Cat_NET.GBRegister4Cat"), ComDefaultInterface(GetType(ISAFObject))> _
Public Class GBRegister4Cat
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property. Used for translations, parameter creation, ad hoc
    ''' queries and user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner record object that holds the rows and does the real work. It stays Nothing until
    ''' SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. The inner object's Parent is this wrapper,
    ''' not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' IsValid and a failed Update write this message and the saoErrorDescription attribute getter
    ''' returns it. It is never cleared, so it keeps the last failure until the next one
    ''' overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""


    ' =================================== OBJECT FUNCTIONS ====================================
#Region "Object Functions"

    ' ================================ ISAFObject_IsValid =================================
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim rs As ISAFObject
            Dim TableName As String
            ' Check input data validity
            If Not mData.IsValid Then
                ' Copy the inner object's message so callers that read saoErrorDescription from
                ' this object see why validation failed.
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            ' With no current row there is nothing to check, so an empty or exhausted recordset
            ' counts as valid.
            If mData.EOF Then Return True
            ' A null Code and an empty Code are both rejected. The message is the translated field
            ' name followed directly by the translated error text, with no separator.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFTypeLibNET.SAFLanguageEnum.salUser, SAFTypeLibNET.SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.salUser, SAFTypeLibNET.SAFLanguageEnum.salSystem)
                Return False
            End If
            ' Strips the last three characters of the type name: "GBRegister4Cat" (14 chars) gives
            ' "GBRegister4" (11 chars). The query below therefore reads GBRegister4CatRel and
            ' GBRegister4Cat and joins on IDGBRegister4 and IDGBRegister4Cat. Renaming the type
            ' changes every table and column it touches.
            TableName = Left(Me.ISAFObject_SAFType, Len(Me.ISAFObject_SAFType) - 3)
            ' The duplicate check runs only when Category has non-blank text. A blank category is
            ' accepted without a query.
            If Trim$(mData.Field("Category")) <> "" Then
                ' Takes every item related to this category row (CatRel rows whose
                ' IDGBRegister4Cat equals this ID). It then looks for any item that has more than
                ' one relation to categories whose stored Category equals this row's trimmed text.
                ' Single quotes are doubled so the text stays inside one N'...' literal.
                rs = mSAFConnect.Parent.InitObject("select top 1 A.ID" & TableName & ", B.Category" & vbCrLf & _
                                       "from " & TableName & "CatRel A with (nolock) inner join " & TableName & "Cat B with (nolock) on A.ID" & TableName & "Cat=B.ID" & vbCrLf & _
                                       "where B.Category=N'" & Replace(Trim$(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                                       "      and A.ID" & TableName & " in (select ID" & TableName & " from " & TableName & "CatRel where ID" & TableName & "Cat=" & CStr(mData.Field("ID")) & ")" & vbCrLf & _
                                       "group by A.ID" & TableName & ", B.Category" & vbCrLf & _
                                       "having Count(*)>1", "", "", "", SAFTypeLibNET.SAFRecordSetType.srtForwardOnly)
                ' One returned row is enough to fail, since top 1 with having Count(*)>1 yields a
                ' row only when some item has such a duplicate.
                If Not rs.EOF Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", SAFTypeLibNET.SAFLanguageEnum.salUser, SAFTypeLibNET.SAFLanguageEnum.salSystem) & " " & mSAFConnect.Parent.Translate("Err_CatRel", SAFTypeLibNET.SAFLanguageEnum.salUser, SAFTypeLibNET.SAFLanguageEnum.salSystem)
                    Return False
                End If
            End If
            Return True
        End Get
    End Property

    ' ================================ ISAFObject_Execute =================================
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' Only a missing params object is replaced. Params passed in by the caller go through
        ' untouched, even when pID is given.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is tested as a Boolean, so any nonzero ID is stored under "ID"/"1" and zero adds
            ' nothing. Because params is ByRef, the caller gets the new params object back.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The inner call always receives 0 for its ID, because any ID has already been placed in
        ' params.
        Return mData.Execute(name, params, 0)
    End Function

#End Region


    ' =================================== SERVER CALLS ====================================
#Region "Server Calls"
    ''' <summary>
    ''' Rebuilds the whole field list from scratch. Field names, types, sizes and unique indexes
    ''' here must match the saoGroupings reported by Attributes.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields
        Dim field As ISAFField
        Fields = mData.Fields
        Fields.Clear()
        ' Each field follows the same pattern: take a blank from newField, configure it inside
        ' With, then Add it to the collection.
        field = Fields.newField
        With field
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
            ' ID is the single unique key, which matches the Clustered and Primary entries in
            ' saoGroupings.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.indUnique
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.sdtText
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "RECORD_STATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            ' RECORD_STATE holds a single character and is read-only to callers.
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "TS"
            .FType = SAFTypeLibNET.SAFDataType.sdtTimeStamp
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "NAME"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "DXCODE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            ' Keep in step with U_GBRegister4Cat_DXCODE in the saoGroupings attribute.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.indDunique   ' Unique
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "CODE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            ' Keep in step with U_GBRegister4Cat_CODE in the saoGroupings attribute.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.indDunique   ' Unique
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            .Name = "CATEGORY"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        Fields.Add(field)
        field = Fields.newField
        With field
            ' An object-typed field that exposes the related GBREGISTER4CATREL rows as a child
            ' object, not as a scalar value.
            .Name = "GBREGISTER4CATREL"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GBREGISTER4CATREL"
            ' The three link flags are combined by addition into one LinkAttributes value.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLinkToMember + SAFTypeLibNET.LinkAttributeEnum.safLinkedField + SAFTypeLibNET.LinkAttributeEnum.safLinkCascade
            ' <?> in the query is filled from LinkProperty: the child's IDGBREGISTER4CAT is
            ' matched against this record's ID field.
            .LinkQuery = "IDGBREGISTER4CAT=<?>"
            With .LinkProperty
                .Name = "IDGBREGISTER4CAT"
                .Value = "ID"
            End With
        End With
        Fields.Add(field)
        ' The base query loads every row of the table. Filter and Order, forwarded below, narrow
        ' or sort it.
        mData.Query = "SELECT * FROM GBREGISTER4CAT"
    End Sub

    ' ================================ ISAFObject_SAFType =================================
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' IsValid derives its table names from this string, so it must keep the "...Cat"
            ' suffix that the three-character trim expects.
            Return "GBRegister4Cat"
        End Get
    End Property

    ' ================================ ISAFObject_Init =================================
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    ' ================================ ISAFObject_AddNew =================================
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ' ================================ ISAFObject_Update =================================
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim lcUnique As String

        ' Check DXCode
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        ' TS is stamped on every save attempt, including one later rejected by the uniqueness
        ' check.
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps every other bit. For example, 260 gives 260
        ' And 4 = 4, and 4 stays 4 (4 And 260).
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' Check input data validity
        lcUnique = CheckUniqueFields(mData)
        ' A non-empty string from CheckUniqueFields is the error text and means the save must not
        ' go ahead.
        If lcUnique <> "" Then
            ' The pending edit is cancelled before the error is recorded. saoItemBlocked is then
            ' reset because the cancel leaves it set.
            ISAFObject_CancelUpdate()
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoItemBlocked) = False  ' Force attribute saoItemBlocked to False (because it is true after CancelUpdate for UI)
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription) = lcUnique  ' This optional has to be used by client to show errors
            mErrorDescription = lcUnique
            Return False
        End If
        ' Only when the uniqueness check passes does the inner object write the row and return its
        ' own result.
        Return mData.Update
    End Function

    ' ================================ ISAFObject_CancelUpdate =================================
    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ' Update calls this on a uniqueness failure, so the inner object discards the edit before
        ' the error is stored.
        Return mData.CancelUpdate
    End Function

    ' ================================ ISAFObject_Delete =================================
    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    ' ================================ ISAFObject_Move =================================
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ' start is passed on as given, including Nothing.
        Return mData.Move(off, start)
    End Function

    ' ================================ ISAFObject_FirstRec =================================
    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    ' ================================ ISAFObject_LastRec =================================
    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    ' ================================ ISAFObject_PrevRec =================================
    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    ' ================================ ISAFObject_NextRec =================================
    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ' ================================ ISAFObject_Count =================================
    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ' The row count comes entirely from the inner object. This wrapper adds no rows of its
            ' own.
            Return mData.Count
        End Get
    End Property

    ' ================================ ISAFObject_Requery =================================
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ' All three flags keep their defaults unless the caller overrides them, and they reach the
        ' inner requery unchanged.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ' ================================ ISAFObject_Find =================================
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.safFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ' Defaults to searching forward. The find expression is passed through as is.
        Return mData.Find(vFind, direction)
    End Function

    ' ================================ ISAFObject_ChangeStructure =================================
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ' Replaces the inner object's field structure, which InitFields had built.
        Return mData.ChangeStructure(newFields)
    End Function

    ' ================================ ISAFObject_LinkProperty =================================
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ' ================================ ISAFObject_GetRows =================================
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ' ================================ ISAFObject_Fields =================================
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ' Returns the inner collection itself, so changes made by callers affect the fields
            ' InitFields built.
            Return mData.Fields
        End Get
    End Property

    ' ================================ ISAFObject_Field =================================
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object values are assigned with reference semantics. Strings and plain
            ' values take the let path below.
            If IsReference(value) AndAlso TypeOf (value) IsNot String Then
                mData.Field(pIndex) = value
            Else
                ' If value is POD or string, use "let" semantics instead
                ' This is for compatibility with VB VARIANT language
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Object path - first set saoCrossObjectIndex On
                    mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                    ' Splits only at the first dot: "GBREGISTER4CATREL.IDGBREGISTER4CAT" gives the
                    ' dot at position 18, so the child field "GBREGISTER4CATREL" receives
                    ' "IDGBREGISTER4CAT". Anything after a second dot stays in the remainder for
                    ' the child to handle.
                    Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The part before the dot must name an object-typed field. The remainder is
                    ' then assigned on that child object.
                    With CType(mData.Field(Left$(pIndex, i - 1)), ISAFObject)
                        .Field(Mid$(pIndex, i + 1)) = value
                    End With
                Else
                    ' A plain name goes to the inner object with let semantics.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ' ================================ ISAFObject_Order =================================
    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    ' ================================ ISAFObject_Filter =================================
    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    ' ================================ ISAFObject_Query =================================
    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ' ================================ ISAFObject_BOF =================================
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ' ================================ ISAFObject_EOF =================================
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ' ================================ ISAFObject_Bookmark =================================
    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ' ================================ ISAFObject_Attributes =================================
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim RelList(,) As Object
            Select Case index
                ' Describes the indexes: ID is both clustered and primary key, and DXCODE and CODE
                ' each have their own unique index. These must match the IndexType settings in
                ' InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoGroupings
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_GBRegister4Cat_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GBRegister4Cat_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_GBRegister4Cat_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GBRegister4Cat_CODE", "Field_1") = "CODE"
                    Return params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossLinks
                    ' ReDim(4, 2) gives five rows by three columns. Each row holds a related
                    ' object name, its column pointing back here, and False.
                    ReDim RelList(4, 2)
                    RelList(0, 0) = "GBRegister4CatRel"
                    RelList(0, 1) = "IDGBREGISTER4CAT"
                    RelList(0, 2) = False
                    RelList(1, 0) = "BPBalance"
                    RelList(1, 1) = "IDGBREGISTER4CAT"
                    RelList(1, 2) = False
                    RelList(2, 0) = "BPDaybook"
                    RelList(2, 1) = "IDGBREGISTER4CAT"
                    RelList(2, 2) = False
                    RelList(3, 0) = "BPFlow"
                    RelList(3, 1) = "IDGBREGISTER4CAT"
                    RelList(3, 2) = False
                    RelList(4, 0) = "BPGLedger"
                    RelList(4, 1) = "IDGBREGISTER4CAT"
                    RelList(4, 2) = False
                    Return RelList
                ' Returns this wrapper's own message from IsValid or Update, not the inner
                ' object's value.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                ' saoModified and saoLocked are answered with False here, whatever the inner
                ' object holds.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoModified
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoLocked
                    Return False
                ' A fixed value, independent of the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoTransactionID
                    Return 3013
                ' Every other attribute is read from the inner object.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Setting any attribute, including the ones the getter answers itself, writes only to
            ' the inner object. Reads of those attributes still return this wrapper's values.
            If IsReference(Value) AndAlso TypeOf (Value) IsNot String Then
                mData.Attributes(index) = Value
            Else
                ' If value is POD or string, use "let" semantics instead
                ' This is for compatibility with VB VARIANT language
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ' ================================ ISAFObject_Tag =================================
    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ' ================================ ISAFObject_SAFConnect =================================
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' The inner object is created only on the first assignment. Later assignments replace
            ' mSAFConnect but leave the inner object with the connection it was first given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's parent and connection are set before InitFields, which reads
                ' and rebuilds its Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ' ================================ ISAFObject_Parent =================================
    Private Property ISAFObject_Parent() As ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Only stored here. It is not passed on to the inner object.
            mParent = Value
        End Set
    End Property

#End Region

End Class
