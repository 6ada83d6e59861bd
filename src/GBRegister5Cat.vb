' Wraps a generic SAF data object, obtained from the connection, as the category record type
' GBRegister5Cat and exposes it to COM through ISAFObject. Setting SAFConnect first creates the
' inner object, points its Parent back at this wrapper and defines the record's fields and base
' query. Every other member reads mData, so that assignment must come first. Most members pass
' straight through to mData, while IsValid, Update, the Field and Attributes setters and several
' attribute getters add checks, derived values or fixed answers. mErrorDescription is shared
' between IsValid, Update and the saoErrorDescription getter.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ClassInterface None with ISAFObject as default interface means COM clients reach this class only
''' through ISAFObject under the given ProgId; every member below is Private and callable only
''' through that interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("GBRegister5Cat_NET.GBRegister5Cat")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
Public Class GBRegister5Cat
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection supplied by the SAFConnect setter; its Parent provides translations, new
    ''' parameter objects and the ad hoc query used by IsValid.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the rows and does the real work; it is Nothing until the
    ''' first SAFConnect assignment creates it.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; it is not passed on to mData, whose Parent is this
    ''' wrapper.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Set by IsValid and a failed Update. The saoErrorDescription attribute reads it from
    ''' here instead of from mData.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in order and stop at the first failure, each setting mErrorDescription: the inner
    ''' object's own validity (its error text is copied), then a non-empty Code, then the
    ''' category-name check. With no current record (EOF) only the first check applies.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            ' Code counts as missing when it is DBNull or exactly empty; it is not trimmed, so a
            ' value of spaces passes this test.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                Return False
            End If

            Dim pRS As Mellaria.SAF.SAFTypeLibNET.ISAFObject
            ' Drops the last three characters of the type name: "GBRegister5Cat" has 14, leaving
            ' "GBRegister5", which builds the tables GBRegister5Cat and GBRegister5CatRel and the
            ' columns IDGBRegister5 and IDGBRegister5Cat.
            Dim Radix As String = Left(SAFType, Len(SAFType) - 3)

            ' A blank or all-space Category skips the query. Otherwise it looks for any item
            ' related to this category's ID that is linked, through the relation table, to two or
            ' more category rows stored under this Category name. Single quotes are doubled for
            ' the N'' literal.
            If Trim(mData.Field("Category")) <> "" Then
                pRS = mSAFConnect.Parent.InitObject("select top 1 A.ID" & Radix & ", B.Category" & vbCrLf & _
                                           "from " & Radix & "CatRel A with (nolock) inner join " & Radix & "Cat B with (nolock) on A.ID" & Radix & "Cat=B.ID" & vbCrLf & _
                                           "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                                           "      and A.ID" & Radix & " in (select ID" & Radix & " from " & Radix & "CatRel where ID" & Radix & "Cat=" & CStr(mData.Field("ID")) & ")" & _
                                           vbCrLf & "group by A.ID" & Radix & ", B.Category" & vbCrLf & "having Count(*)>1", "", "", "", SAFRecordSetType.srtForwardOnly)
                ' One returned row is enough to fail, so the query asks for top 1 and only EOF is
                ' tested.
                If Not pRS.EOF() Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & " " & mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' With no params given, a new params object is created and, if pID is non-zero, pID is stored
    ''' under "ID" and "1"; because params is ByRef, the caller's variable receives that new object.
    ''' Supplied params pass unchanged and pID is then ignored. mData.Execute always gets 0, so the
    ''' ID travels only inside params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If Not pID = 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Clears and rebuilds the field list in a fixed order, then sets the base query. Called only
    ''' from the first SAFConnect assignment, so later calls to ChangeStructure are not undone by
    ''' this class.
    ''' </summary>
    Private Sub InitFields()
        Dim mFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields = mData.Fields
        mFields.Clear()

        Dim mField As Mellaria.SAF.SAFTypeLibNET.ISAFField = mFields.newField
        With mField
            .Name = "ID"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.safSystem) = True
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            ' The index types on ID, DXCODE and CODE must match the definitions returned for
            ' saoGroupings.
            .IndexType = IndexTypeEnum.indUnique
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdtText
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.sdtVarChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "TS"
            .FType = SAFDataType.sdtTimeStamp
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "NAME"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "DXCODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            .IndexType = IndexTypeEnum.indDunique
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "CODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            .IndexType = IndexTypeEnum.indDunique
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "CATEGORY"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            ' Object field exposing the related GBREGISTER5CATREL rows: LinkQuery selects them by
            ' IDGBREGISTER5CAT, and LinkProperty below ties that column to this record's ID field.
            .Name = "GBREGISTER5CATREL"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER5CATREL"
            .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField Or LinkAttributeEnum.safLinkCascade
            .LinkQuery = "IDGBREGISTER5CAT=<?>"
            With .LinkProperty
                .Name = "IDGBREGISTER5CAT"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)

        ' Base query for the record set; the Query property reads and writes the same mData.Query,
        ' so a caller can replace it later.
        mData.Query = "SELECT * FROM GBREGISTER5CAT"

    End Sub

    ''' <summary>
    ''' IsValid derives table and column names from this value, so changing it changes those
    ''' queries.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "GBRegister5Cat"
        End Get
    End Property
    Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function
    Private Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function
    ''' <summary>
    ''' Before saving, it fills DXCode, stamps TS and clears bit 256 of SYS_FLAGS, then runs
    ''' CheckUniqueFields. A non-empty message aborts the save with False; otherwise the result of
    ''' mData.Update is returned.
    ''' </summary>
    Private Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        'On Update we'll set DXCode.

        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            ' An empty or DBNull DXCode is generated by GetDXCode. A present one is overwritten
            ' with Code only when the user option UpdateRegisterXML under GDocument is on.
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps the rest: 259 Xor 256 = 3 and 259 And 3 = 3;
        ' for 3, 3 Xor 256 = 259 and 3 And 259 = 3.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        Dim message As String = CheckUniqueFields(mData)
        If message <> "" Then
            ' Cancelling discards the DXCode, TS and flag edits made above. The message is stored
            ' on mData's attributes and in mErrorDescription.
            CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = message
            mErrorDescription = message
            Update = False
            Exit Function
        End If

        Return mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation and record-set members from here on delegate to mData unchanged; the record they
    ''' make current is the one IsValid, Update and Field then act on.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    Private Function LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Arguments pass through with the interface defaults: member query on, not deep, not local.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Get reads mData directly and does not split a dotted name here; only the value branch of Set
    ''' does.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned as references. Strings and plain
            ' values go through let_Field or, for a dotted name, to the linked object.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                Dim mPtr As Integer
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' saoCrossObjectIndex is turned on before the linked object in the first segment
                    ' is fetched and written to.
                    mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                    ' Splits at the first dot only. For "GBREGISTER5CATREL.IDGBREGISTER5CAT" the
                    ' dot is at position 18, so the object field "GBREGISTER5CATREL" is fetched
                    ' and "IDGBREGISTER5CAT" is written on it; any further dots are left to that
                    ' object.
                    mPtr = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim pObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                    pObject = mData.Field(Left(pIndex, mPtr - 1))
                    pObject.Field(Mid(pIndex, mPtr + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private Property Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Set uses the same reference-versus-value split as the Field setter. Get answers
    ''' saoGroupings, saoCrossLinks, saoErrorDescription, saoModified, saoLocked and
    ''' saoTransactionID here; every other index is read from mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Set(ByVal Value As Object)
            If (IsReference(Value) AndAlso Not TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
        Get
            Select Case index
                ' Builds a fresh params object on each read: ID as the clustered and primary key,
                ' plus the unique indexes U_GBRegister5Cat_DXCODE and U_GBRegister5Cat_CODE on one
                ' field each.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim res As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                    res = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(res, "Clustered") = "ID"

                    ParamsValue(res, "Primary") = "ID"

                    ParamsValue(res, "U_GBRegister5Cat_DXCODE", "Unique") = True
                    ParamsValue(res, "U_GBRegister5Cat_DXCODE", "Field_1") = "DXCODE"

                    ParamsValue(res, "U_GBRegister5Cat_CODE", "Unique") = True
                    ParamsValue(res, "U_GBRegister5Cat_CODE", "Field_1") = "CODE"

                    Return res
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' Upper bounds 4 and 2 give 5 rows by 3 columns. Each row holds a linked
                    ' object type, its column that refers to this record, and False.
                    Dim vlist(,) As Object = New Object(4, 2) {}
                    vlist(0, 0) = "GBRegister5CatRel"
                    vlist(0, 1) = "IDGBREGISTER5CAT"
                    vlist(0, 2) = False
                    vlist(1, 0) = "BPBalance"
                    vlist(1, 1) = "IDGBREGISTER5CAT"
                    vlist(1, 2) = False
                    vlist(2, 0) = "BPDaybook"
                    vlist(2, 1) = "IDGBREGISTER5CAT"
                    vlist(2, 2) = False
                    vlist(3, 0) = "BPFlow"
                    vlist(3, 1) = "IDGBREGISTER5CAT"
                    vlist(3, 2) = False
                    vlist(4, 0) = "BPGLedger"
                    vlist(4, 1) = "IDGBREGISTER5CAT"
                    vlist(4, 2) = False

                    Return vlist
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saoModified
                    ' These attributes return fixed values and never read mData, whatever was set
                    ' on it, including the saoCrossObjectIndex flag set in the Field setter.
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    Return 3013
            End Select
            Return mData.Attributes(index)
        End Get
    End Property

    Private Property Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates mData, wires its Parent to this wrapper and its
            ' connection, and then defines the fields. Later assignments replace mSAFConnect
            ' alone, and mData keeps the connection it was first given.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' Kept only for the Parent getter; nothing else in this class reads it.
            mParent = Value
        End Set
    End Property


End Class
