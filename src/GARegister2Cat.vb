' Wraps an engine-supplied record object for the GAREGISTER2CAT table and forwards most ISAFObject
' members to it, adding its own validation, save preparation and metadata. SAFConnect must be set
' before anything else: its first assignment creates the inner object, points that object's Parent
' back at this wrapper, and builds the field list and base query, and every other member
' dereferences that inner object. IsValid and Update store failure text in a private field, and
' Attributes(saoErrorDescription) returns that field.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("GARegister2Cat_NET.GARegister2Cat"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True)> _
Public Class GARegister2Cat
    Implements ISAFObject
    ''' <summary>
    ''' Connection supplied through SAFConnect; its Parent provides translations, new params objects
    ''' and the ad hoc query used by IsValid.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner record object that holds the fields, the cursor and persistence; it stays Nothing
    ''' until the first SAFConnect assignment creates it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent as set by callers; it is only stored and returned, while the inner object's Parent is
    ''' this wrapper itself.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last failure message from IsValid or Update; a later successful call does not reset it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first failure: the inner object's own
    ''' validation, then an empty cursor (EOF counts as valid), then a required Code, then the
    ''' category-name rule.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If mData.IsValid = False Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            ElseIf IsDBNull(mData.Field("Code")) = True OrElse mData.Field("Code") = "" Then
                ' The message is the translated field name followed directly by the translated
                ' rule text, with no separator added.
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If
            Dim subType As String
            Dim oRes As ISAFObject
            ' Removes the trailing three characters of the type name, so "GARegister2Cat" gives
            ' "GARegister2". The table names below are built from this.
            subType = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 3)
            ' The category-name rule runs only when Category holds non-blank text.
            If Trim(mData.Field("Category")) <> "" Then
                ' The query takes every register item linked to this category's ID, joins all of
                ' that item's category links to their categories, and keeps only those with this
                ' record's name. It reports items with more than one such link. For example, if
                ' item 5 is linked to categories 10 and 12 and both are named 'Cash', validating
                ' category 10 finds a count of 2 for item 5. Single quotes are doubled so the name
                ' stays inside the N'...' literal.
                oRes = mSAFConnect.Parent.InitObject("select top 1 A.ID" & subType & ", B.Category" & vbCrLf & _
                                                     "from " & subType & "CatRel A with (nolock) inner join " & subType & "Cat B with (nolock) on A.ID" & subType & "Cat=B.ID" & vbCrLf & _
                                                     "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                                                     "      and A.ID" & subType & " in (select ID" & subType & " from " & subType & "CatRel where ID" & subType & "Cat=" & mData.Field("ID") & ")" & vbCrLf & _
                                                     "group by A.ID" & subType & ", B.Category" & vbCrLf & _
                                                     "having Count(*)>1", "", "", "", SAFRecordSetType.srtForwardOnly)
                ' Any returned row means some item has two categories with this name; only the
                ' presence of a row is tested, not its content.
                If oRes.EOF = False Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName") & " " & mSAFConnect.Parent.Translate("Err_CatRel")
                    Return False
                End If
            End If
            Return True

        End Get
    End Property

    ''' <summary>
    ''' When the caller passes no params, a new params object is created, and for a non-zero pID its
    ''' ID is set with "1" as the extra argument. Because params is ByRef, the caller gets that
    ''' object back. The inner Execute always receives 0 as pID, so the ID travels only inside
    ''' params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If IsNothing(params) = True Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Clears and rebuilds the inner object's field list, then sets its base query. It runs once,
    ''' from the first SAFConnect assignment, so every new instance gets this structure.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()
            ' Add fields to recordset
            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' ID is the unique key; saoGroupings names it as both the clustered and the
                ' primary key.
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
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                ' Update overwrites TS with the current time before every save.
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
                ' DXCODE and CODE get the same index type, and saoGroupings declares a unique
                ' index on each; Update fills DXCODE whenever it is empty or null.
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
                ' IsValid trims this text and compares it with the names of other categories
                ' linked to the same register items.
                .Name = "CATEGORY"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)


            ' A child collection of GAREGISTER2CATREL rows that belong to this category, combining
            ' the member, linked-field and cascade link flags.
            fld = .newField
            With fld
                .Name = "GAREGISTER2CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GAREGISTER2CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember + LinkAttributeEnum.safLinkedField + LinkAttributeEnum.safLinkCascade
                ' The child column IDGAREGISTER2CAT is filled from this record's ID.
                .LinkQuery = "IDGAREGISTER2CAT=<?>"
                With fld.LinkProperty
                    .Name = "IDGAREGISTER2CAT"
                    .Value = "ID"

                End With
            End With
            .Add(fld)
        End With
        mData.Query = "SELECT * FROM GAREGISTER2CAT"
    End Sub

    ''' <summary>
    ''' IsValid derives its table and column names from this fixed string, so changing it changes
    ''' the generated SQL.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GARegister2Cat"
        End Get
    End Property

    ''' <summary>
    ''' Init, and the editing, navigation and query members that follow, pass straight to the inner
    ''' object; only Update adds logic of its own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    ''' <summary>
    ''' Prepares the row before saving. DXCode is generated when empty, or copied from Code when the
    ''' UpdateRegisterXML user option is on; TS is stamped; flag bit 256 of SYS_FLAGS is cleared.
    ''' Unique fields are then checked before the inner Update runs.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        Else
            ' With the option on, every save makes DXCode equal to Code and replaces any earlier
            ' DXCode.
            If CBool(mSAFConnect.GetUserOption(, "GDocument", "UpdateRegisterXML", 0, False)) = True Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now()
        ' The expression x And (x Xor 256) clears only bit 256: 258 gives 258 And 2 = 2, while 2
        ' gives 2 And 258 = 2, so a value without that bit is unchanged.
        mData.let_Field("SYS_FLAGS", mData.Field("SYS_FLAGS") And (mData.Field("SYS_FLAGS") Xor 256))
        ' This runs after DXCode is set, so a generated or copied DXCode is checked for uniqueness
        ' too; a non-empty result is the conflict message.
        Dim result As String = SAFServFunctions.CheckUniqueFields(mData)
        If result <> "" Then
            ' On a duplicate, the edit is cancelled and saoItemBlocked is cleared. The message is
            ' stored on the inner object, and nothing is written.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = result
            mErrorDescription = result
            Return False
        End If
        Return mData.Update
    End Function

    ''' <summary>
    ''' Update also calls this to discard the pending edit when the uniqueness check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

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
            Return mData.Count()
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

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads pass through unchanged. For writes, object references other than strings use the
    ''' Set-style property and other values use let_Field. A name with a dot is split at its first
    ''' dot. In "GAREGISTER2CATREL.CODE" the dot is at position 18, so the linked object comes from
    ''' Left(..., 17) = "GAREGISTER2CATREL" and CODE is set on it.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) = True AndAlso TypeOf value Is String = False Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The cross-object flag is set on the inner object before the linked object is
                    ' written.
                    mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The part before the dot must name a field that holds an object; the rest,
                    ' including any further dots, goes to that object as its field name.
                    Dim o As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    o.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Six attribute values are answered here without asking the inner object, and every other
    ''' index is forwarded.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saoGroupings
                    ' Builds a new params set on each call: the clustered and primary key on ID,
                    ' plus one unique index each on DXCODE and CODE, named U_GARegister2Cat_
                    ' followed by the column.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_GARegister2Cat_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GARegister2Cat_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_GARegister2Cat_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GARegister2Cat_CODE", "Field_1") = "CODE"
                    Return params
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' The array is 5 by 3 because VB array bounds are inclusive. Each row holds a
                    ' type that refers to this one, the column in that type that holds this
                    ' record's ID, and False in the third slot.
                    Dim pars(4, 2) As Object
                    pars(0, 0) = "GARegister2CatRel"
                    pars(0, 1) = "IDGAREGISTER2CAT"
                    pars(0, 2) = False
                    pars(1, 0) = "BPBalance"
                    pars(1, 1) = "IDGAREGISTER2CAT"
                    pars(1, 2) = False
                    pars(2, 0) = "BPDaybook"
                    pars(2, 1) = "IDGAREGISTER2CAT"
                    pars(2, 2) = False
                    pars(3, 0) = "BPFlow"
                    pars(3, 1) = "IDGAREGISTER2CAT"
                    pars(3, 2) = False
                    pars(4, 0) = "BPGLedger"
                    pars(4, 1) = "IDGAREGISTER2CAT"
                    pars(4, 2) = False
                    Return pars
                ' Returns the message set by IsValid or Update, not the inner object's error.
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                ' This wrapper always reports not modified and not locked, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ' A fixed value returned for this type, independent of the inner object.
                    Return 3048
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string object references use Set-style
            ' assignment, and everything else goes through let_Attributes.
            If IsReference(value) = True AndAlso TypeOf value Is String = False Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property


    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates and configures the inner object. Later assignments
            ' replace the stored connection but leave the inner object with the connection it was
            ' first given.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent is this wrapper, not the value held in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' The fields are built only after the inner object has its connection.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
