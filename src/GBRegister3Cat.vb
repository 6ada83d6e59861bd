' Implements a COM-visible business object for GBRegister3Cat records by wrapping a generic
' ISAFObject (mData) from the connection and forwarding most interface members to it. Setting
' SAFConnect is the required first call: it creates mData, makes this object mData's parent, and
' builds the field schema and base query through InitFields. Before that, any other member would
' dereference Nothing. The class adds its own logic in three places. IsValid requires a Code and
' checks for duplicate category names; Update fills DXCode, stamps TS, clears a flag bit and
' checks uniqueness; Attributes supplies groupings, cross links and fixed values. Error text from
' IsValid and Update is kept in mErrorDescription and returned through the saoErrorDescription
' attribute.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject members. Those clients create it by the ProgId string.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("GBRegister3Cat_NET.GBRegister3Cat")> _
Public Class GBRegister3Cat
    Implements ISAFObject

#Region " Standard Declarations "
    ''' <summary>
    ''' Assigned only through the SAFConnect setter. IsValid, Execute, Update and Attributes use it
    ''' for translation, parameter objects, queries and user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner generic object that holds the records, cursor and schema. It is created once, on
    ''' the first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only. mData's parent is this object, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty and is overwritten only when IsValid or Update fail. A later success does not
    ''' clear it.
    ''' </summary>
    Private mErrorDescription As String = ""
#End Region

#Region " Private Functions "
    ''' <summary>
    ''' Clears mData's field list and rebuilds it in a fixed order. It runs once, from the
    ''' SAFConnect setter, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim oField As ISAFField

            oField = .newField
            With oField
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' ID is the unique key. saoGroupings also names it as the clustered and primary
                ' key.
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(oField)

            oField = .newField
            With oField
                ' Declared as text, but Update reads it with CInt and masks a bit, so the stored
                ' value must convert to an integer.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                ' A one-character, read-only state column.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "TS"
                ' Update overwrites it with Now before each save, and safNoCopy keeps it out of
                ' copies.
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                ' NAME, CATEGORY, CODE and DXCODE share the same 127-character, system-defined,
                ' read-only settings. CODE and DXCODE are the only ones that also carry an index.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                ' DXCODE and CODE are unique indexes here, and saoGroupings declares the
                ' matching unique constraints.
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(oField)

            oField = .newField
            With oField
                .Name = "CATEGORY"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(oField)

            oField = .newField
            With oField
                ' An object-typed field that exposes the linked GBREGISTER3CATREL rows. It is not
                ' a stored column.
                .Name = "GBREGISTER3CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GBREGISTER3CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField Or LinkAttributeEnum.safLinkCascade
                ' The <?> placeholder pairs with LinkProperty below, which maps the child's
                ' IDGBREGISTER3CAT to this record's ID.
                .LinkQuery = "IDGBREGISTER3CAT=<?>"
                With .LinkProperty
                    .Name = "IDGBREGISTER3CAT"
                    .Value = "ID"
                End With
            End With
            .Add(oField)

            ' The base query returns every column of GBREGISTER3CAT. Order and Filter are set
            ' separately through the pass-through properties.
            mData.Query = "SELECT * FROM GBREGISTER3CAT"
        End With
    End Sub

#End Region

#Region " ISAFObject Implementation "
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The generic object's own rules run first. Its error text is copied so this object's
            ' saoErrorDescription attribute returns it.
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription))
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF() Then
                ISAFObject_IsValid = True
                Exit Property
            End If

            ' Code must be neither DBNull nor empty. The two translated strings are joined with no
            ' separator.
            If IsDBNull(mData.Field("Code")) OrElse (mData.Field("Code") & "") = ("" & "") Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' Removes the last three characters of SAFType: "GBRegister3Cat" (14 chars) becomes
            ' "GBRegister3". The query therefore uses tables GBRegister3CatRel and GBRegister3Cat,
            ' with columns IDGBRegister3 and IDGBRegister3Cat. Changing SAFType changes these
            ' names.
            Dim RealType As String = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 3)

            Dim rsA As ISAFObject
            ' The duplicate check runs only when Category is not blank. Under Option Compare Text
            ' this comparison ignores case.
            If Trim(mData.Field("Category")) <> "" Then
                ' Takes every item linked to this category record and counts how many of its
                ' linked categories carry this Category name. For example, if item 7 is linked to
                ' this record and to another record, both with Category 'A', the count is 2 and a
                ' row is returned. Single quotes in the name are doubled before it is embedded as
                ' an N'' literal.
                rsA = mSAFConnect.Parent.InitObject("select top 1 A.ID" & RealType & ", B.Category" & vbCrLf & _
                                                "from " & RealType & "CatRel A with (nolock) inner join " & RealType & "Cat B with (nolock) on A.ID" & RealType & "Cat=B.ID" & vbCrLf & _
                                                "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                                                "      and A.ID" & RealType & " in (select ID" & RealType & " from " & RealType & "CatRel where ID" & RealType & "Cat=" & mData.Field("ID") & ")" & vbCrLf & _
                                                "group by A.ID" & RealType & ", B.Category" & vbCrLf & _
                                                "having Count(*)>1")
                ' Any returned row means some item would hold two categories with the same name.
                If Not rsA.EOF Then
                    mErrorDescription = _
                        mSAFConnect.Parent.Translate("Err_CatName") & " " & _
                        mSAFConnect.Parent.Translate("Err_CatRel")
                    ISAFObject_IsValid = False
                    Exit Property
                End If
            End If

            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' When no params are passed, a new set is created and, if pID is nonzero, pID is stored under
    ''' "ID". Because params is ByRef, the caller receives that new object. When params are
    ''' supplied, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' No command names are handled here; every name goes to mData.Execute.
        Select Case name
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' IsValid derives table names from this value, so it must keep ending in "Cat".
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GBRegister3Cat"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated by GetDXCode, and the user option is then not read.
        ' Otherwise, if the GDocument/UpdateRegisterXML option (default False) is on, DXCode is
        ' copied from Code.
        If mData.Field("DXCode") & "" = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' Clears bit 256 and keeps the other bits. For example, 260 becomes 4, and 3 stays 3.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (Not 256))

        'Check if the Cat & Cat is unique
        Dim ErrMsg As String = SAFServFunctions.CheckUniqueFields(mData)
        ' On a uniqueness failure the pending edits are discarded and the item is unblocked.
        ' The message is stored on the inner data object, and False is returned without calling
        ' mData.Update.
        If ErrMsg <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = ErrMsg
            mErrorDescription = ErrMsg
            ISAFObject_Update = False
            Exit Function
        End If

        ' Runs only after the uniqueness check passes and returns mData's own result.
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Also called by Update to discard the pending edits when the uniqueness check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation and cursor members from here through Bookmark forward unchanged to mData, so
    ''' position, BOF and EOF are those of the inner object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal MemberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal LocalQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(MemberQuery, deep, LocalQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter passes the name straight to mData, including any dot. Only the setter splits
    ''' dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings go through reference assignment. Strings and
            ' value types fall to the later branches.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The saoCrossObjectIndex attribute is set before the linked object is read from
                ' the field.
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                ' Splits at the first dot only. For "A.B", Pos is 2, so field "A" on mData must
                ' hold an ISAFObject, and "B" is set on it. Any further dots are passed to that
                ' object's own Field setter.
                Dim Pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim lo As ISAFObject = mData.Field(Left(pIndex, Pos - 1))
                lo.Field(Mid(pIndex, Pos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Six attributes are answered here and never reach mData; all others are read from mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the keys: ID is clustered and primary, and there are two single-column
                ' unique constraints, on DXCODE and CODE. These match the indDunique indexes in
                ' InitFields.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim oParams As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(oParams, "Clustered") = "ID"
                    ParamsValue(oParams, "Primary") = "ID"
                    ParamsValue(oParams, "U_GBRegister3Cat_DXCODE", "Unique") = True
                    ParamsValue(oParams, "U_GBRegister3Cat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(oParams, "U_GBRegister3Cat_CODE", "Unique") = True
                    ParamsValue(oParams, "U_GBRegister3Cat_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = oParams
                    Exit Property

                Case ISAFObjectAttributeEnum.saoCrossLinks
                    'Members:
                    Dim members(4, 2) As Object
                    members(0, 0) = "GBRegister3CatRel"
                    members(0, 1) = "IDGBREGISTER3CAT"
                    members(0, 2) = False
                    members(1, 0) = "BPBalance"
                    members(1, 1) = "IDGBREGISTER3CAT"
                    members(1, 2) = False
                    members(2, 0) = "BPDaybook"
                    members(2, 1) = "IDGBREGISTER3CAT"
                    members(2, 2) = False
                    members(3, 0) = "BPFlow"
                    members(3, 1) = "IDGBREGISTER3CAT"
                    members(3, 2) = False
                    members(4, 0) = "BPGLedger"
                    members(4, 1) = "IDGBREGISTER3CAT"
                    members(4, 2) = False
                    ISAFObject_Attributes = members
                    Exit Property

                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' Returns the text set by IsValid or Update, not mData's own.
                    ISAFObject_Attributes = mErrorDescription
                    Exit Property

                ' saoModified and saoLocked always read as False, whatever mData reports.
                Case ISAFObjectAttributeEnum.saoModified
                    ISAFObject_Attributes = False
                    Exit Property

                Case ISAFObjectAttributeEnum.saoLocked
                    ISAFObject_Attributes = False
                    Exit Property

                ' A fixed value, not taken from mData.
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ISAFObject_Attributes = 3019
                    Exit Property
            End Select

            ISAFObject_Attributes = mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Every set goes to mData, including saoErrorDescription. Setting that attribute
            ' therefore does not change what the getter returns, which comes from
            ' mErrorDescription.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' mData is created and given its schema only when it is still Nothing. A later
            ' connection replaces mSAFConnect, but mData keeps the connection it was first given.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Only stored here; nothing else in this class reads mParent.
            mParent = Value
        End Set
    End Property
#End Region

End Class 'GBRegister3Cat
