' Presents a COM-visible business object for a category table, delegating storage, navigation and
' most attributes to a generic ISAFObject implementation obtained from the connection. SAFConnect
' must be set first: that creates the wrapped object, makes this class its parent and defines the
' field list and base query through InitFields, and every other member uses that wrapped object.
' IsValid and Update add checks on Code, Category and the unique DXCODE and CODE fields before
' writes reach the wrapped object. Any failure text is kept in a field that the
' saoErrorDescription attribute returns.
Option Compare Text

Imports System.Runtime.InteropServices

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("GBRegister2Cat_NET.GBRegister2Cat")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class GBRegister2Cat
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through SAFConnect; its Parent is also the source of translations,
    ''' parameter sets and ad hoc queries.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Generic object that does the real work; it is Nothing until SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; the wrapped object's parent is this instance instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last failure text from IsValid or Update, returned by the saoErrorDescription attribute; a
    ''' later check that passes leaves it as it was.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Validation in a fixed order: the wrapped object's own validity, then a non-empty Code, then
    ''' a duplicate-category check. The first failure sets mErrorDescription and returns False.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim rs2 As ISAFObject
            ' The wrapped object is checked first, and its error text is copied so
            ' saoErrorDescription reports it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF Then Return True

            ' Code must be neither DBNull nor an empty string; the message is the translated field
            ' name followed by the translated must-have-a-value text.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If

            ' Drops the last three characters of the type name: "GBRegister2Cat" (14 characters)
            ' gives "GBRegister2", so the query below uses tables GBRegister2CatRel and
            ' GBRegister2Cat and columns IDGBRegister2 and IDGBRegister2Cat.
            Dim type2 As String = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 3)
            'some checks
            If Trim(mData.Field("Category")) <> "" Then
                'check for other CatName
                rs2 = mSAFConnect.Parent.InitObject("select top 1 A.ID" & type2 & ", B.Category" & vbCrLf & _
                                                    "from " & type2 & "CatRel A with (nolock) inner join " & type2 & "Cat B with (nolock) on A.ID" & type2 & "Cat=B.ID" & vbCrLf & _
                                                    "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                                                    "      and A.ID" & type2 & " in (select ID" & type2 & " from " & type2 & "CatRel where ID" & type2 & "Cat=" & CStr(mData.Field("ID")) & ")" & vbCrLf & _
                                                    "group by A.ID" & type2 & ", B.Category" & vbCrLf & _
                                                    "having Count(*)>1", _
                                                               "", "", "")
                ' A row comes back when some item linked to this category through the CatRel table
                ' has more than one category link whose name equals the entered Category. The
                ' entered text is trimmed and its single quotes doubled to stay inside the N''
                ' literal.
                If Not rs2.EOF Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName") & " " & _
                        mSAFConnect.Parent.Translate("Err_CatRel")
                    Return False
                End If

            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Forwards a named command to the wrapped object. With no parameter set passed, a new one is
    ''' created and handed back through ByRef, and a non-zero pID is stored under ID/"1". A
    ''' caller-supplied set is passed unchanged and pID is then ignored; the wrapped call always
    ''' gets 0.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams

            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Defines the wrapped object's record layout and base query; it runs when SAFConnect creates
    ''' the wrapped object. Clear runs first, so the list holds only the nine fields added here.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField

        With mData.Fields

            .Clear()
            fld = .newField
            With fld
                ' ID is the unique key, marked as a system field and excluded from copies.
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                ' RECORD_STATE holds a single character and is read-only.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "TS"
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                ' DXCODE and CODE share this index type; saoGroupings declares unique constraints
                ' on both, and Update checks them through CheckUniqueFields.
                .IndexType = IndexTypeEnum.indDunique

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CATEGORY"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True

            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GBREGISTER2CATREL"
                ' Object-typed field linking to GBREGISTER2CATREL rows: the link query's <?>
                ' placeholder pairs with link property IDGBREGISTER2CAT, whose value comes from
                ' this record's ID field. The link flags are combined with Or.
                .FType = SAFDataType.sdtObject
                .LinkObject = "GBREGISTER2CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField Or LinkAttributeEnum.safLinkCascade
                .LinkQuery = "IDGBREGISTER2CAT=<?>"
                With .LinkProperty
                    .Name = "IDGBREGISTER2CAT"
                    .Value = "ID"
                End With

            End With
            .Add(fld)
        End With

        ' Base query over the whole table; Order and Filter are passed through separately.
        mData.Query = "SELECT * FROM GBREGISTER2CAT"

    End Sub


    ''' <summary>
    ''' IsValid builds its table and column names from this value, so changing it changes that
    ''' query.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GBRegister2Cat"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init

    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares the current record before saving: fills DXCode, stamps TS and clears a flag bit,
    ''' then checks the unique fields. The wrapped Update runs only when that check returns no
    ''' message.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated by GetDXCode. A non-empty one is overwritten with Code only
        ' when the GDocument user option UpdateRegisterXML is set.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' x And (x Xor 256) clears only the 256 bit and keeps the rest: 257 gives 257 And 1 = 1,
        ' while 5 gives 5 And 261 = 5.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        'check the unique fields
        Dim err As String = SAFServFunctions.CheckUniqueFields(mData)
        If err <> "" Then
            ' On a duplicate the pending edit is cancelled, the object is unblocked and the
            ' message is stored, so callers read the reason through saoErrorDescription.
            ISAFObject_CancelUpdate()

            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = err
            mErrorDescription = err
            Return False
        End If

        ' The wrapped Update result is returned as is, and mErrorDescription is not set on this
        ' path.
        Return mData.Update

    End Function

    ''' <summary>
    ''' Also called by Update when the unique-field check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Move and the record-navigation members below are pass-throughs, so position, BOF and EOF all
    ''' come from the wrapped object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go to the wrapped field by name. Writes take one of three routes: object values other
    ''' than strings are assigned by reference, names with a dot address a field of a linked object,
    ''' and any other value is a plain assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Splits at the first dot only. For "Rel.Code" ppos is 4, so field "Rel" supplies
                ' the linked object and "Code" is set on it; the cross-object attribute is raised
                ' on the wrapped object first.
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                Dim ppos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim s As ISAFObject = mData.Field(Left(pIndex, ppos - 1))
                s.Field(Mid(pIndex, ppos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query pass straight through; Query starts as the SELECT set in InitFields.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property


    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' A few indexes are answered here; any other index falls through to the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the indexes: a clustered primary key on ID and unique constraints on
                ' DXCODE and on CODE, each as a named parameter group.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim params As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"

                    ParamsValue(params, "U_GBRegister2Cat_DXCODE", "Unique") = True
                    ParamsValue(params, "U_GBRegister2Cat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_GBRegister2Cat_CODE", "Unique") = True
                    ParamsValue(params, "U_GBRegister2Cat_CODE", "Field_1") = "CODE"

                    Return params

                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' Five rows, each giving a related object, its column referring to this
                    ' table's ID, and False.
                    Dim arr(,) As Object = {{"GBRegister2CatRel", "IDGBREGISTER2CAT", False}, _
                                            {"BPBalance", "IDGBREGISTER2CAT", False}, _
                                            {"BPDaybook", "IDGBREGISTER2CAT", False}, _
                                            {"BPFlow", "IDGBREGISTER2CAT", False}, _
                                            {"BPGLedger", "IDGBREGISTER2CAT", False}}

                    Return arr

                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' Returns this class's own text, not the wrapped object's, so the messages set
                    ' by IsValid and Update are the ones reported.
                    Return mErrorDescription

                ' saoModified and saoLocked always report False here and never reach the wrapped
                ' object.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False

                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    Return 3023
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object values other than strings by reference,
            ' anything else through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property


    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before any other member is used. The first assignment creates the wrapped object
    ''' from the connection, makes this instance its parent and runs InitFields. Later assignments
    ''' replace only mSAFConnect, and the wrapped object keeps the connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()

            End If

        End Set
        Get
            Return mSAFConnect
        End Get
    End Property

    ''' <summary>
    ''' Stored here only; the wrapped object keeps this instance as its parent.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
