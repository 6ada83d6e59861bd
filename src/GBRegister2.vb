' Wraps a generic data object obtained from the connection and exposes it through ISAFObject for
' the GBREGISTER2 table, adding register rules on top of plain delegation. The first assignment of
' SAFConnect creates that inner object, points its Parent back at this wrapper and builds its
' field list and base query in InitFields. Because most members dereference mData, SAFConnect must
' be assigned before any of them is used. Navigation, query and field members pass straight
' through, while IsValid, Update, the Field setter, Attributes and Execute add required-value
' checks, generated codes, dotted field paths, fixed metadata and the record-merge command. Option
' Compare Text makes the = comparisons and the Select Case on command names in this file
' case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("GBRegister2_NET.GBRegister2"), ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class GBRegister2
	Implements ISAFObject
	''' <summary>
	''' All data access is delegated to mData. mErrorDescription holds the validation and unique-check
	''' messages.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Created once, in the SAFConnect setter, and never replaced afterwards; every pass-through
	''' member reads or writes this object, so it is Nothing until a connection has been assigned.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Held only for the Parent property; the inner object's own Parent is set to this wrapper, not
	''' to this value.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Starts empty and is overwritten only on failure, by IsValid or by Update's unique check, so
	''' a later successful call leaves the previous message in place.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' The data object's own error is copied so that Attributes(saoErrorDescription) can return it.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
		Get
            ' The inner object's own validation runs first; when it fails, its error text is
            ' copied and the Code rule below is not checked at all.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            ' With no current record there is no Code to inspect, so an empty or exhausted set
            ' counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' OrElse keeps CStr from ever being applied to DBNull. The message is the translated
            ' field name joined directly to the translated error text, with no separator added.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If
            ISAFObject_IsValid = True
        End Get
	End Property

    ''' <summary>
    ''' Merges each listed record through AggrRec and reports whether at least one merge succeeded.
    ''' The result is True if any AggrRec call returned True; otherwise the Object return value
    ''' stays Nothing. Every call receives the whole params object as well as the single target ID.
    ''' </summary>
    Public Function AggregateRecords(ByRef [params] As SAFParamsTypeLib.ISAFParams) As Object
        Dim TargetID As Integer
        Dim AggrRecordset As ISAFObject
		Dim AggrParams As SAFParamsTypeLib.ISAFParams

        ' Each child of the "ID" group supplies one target; the value read with an empty name is
        ' converted to Integer on assignment.
        For Each AggrParams In ParamsObject([params], ("ID"))
            TargetID = ParamsValue(AggrParams, "")
            ' A zero ID tests False and is skipped: IDs 5, 0 and 9 lead to AggrRec calls for 5 and
            ' 9 only.
            If TargetID Then
                If AggrRec(mData, TargetID, [params]) Then
                    AggregateRecords = True
                End If
            End If
        Next
        ' The audit entry is written once after the loop, whether or not any merge succeeded, and
        ' only when the audit query returns sfAudEdit.
        If mSAFConnect.GetAudit(0, "REGISTER", Me.ISAFObject_SAFType, 0) = AuditActionEnum.sfAudEdit Then
            ' The record for the log is taken from the "TargetID" value, not from the loop IDs.
            ' Appending "" before Val means an empty value gives 0, so the query asks for ID=0; a
            ' value of "12" gives SELECT Code FROM GBRegister2 WHERE ID=12.
            AggrRecordset = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.ISAFObject_SAFType & " WHERE ID=" & CLng(Val(ParamsValue([params], ("TargetID")) & "")))
            If (Not AggrRecordset.EOF) Then
                ' A log line is written only when that record exists, and it carries the record's
                ' Code.
                mSAFConnect.WriteLog(LogActionEnum.sloUpdate, Me.ISAFObject_SAFType, ParamsValue([params], ("TargetID")), Me.ISAFObject_SAFType & " Aggregated/Updated", AggrRecordset.Field("Code"))
            End If
            AggrRecordset = Nothing
        End If
	End Function

	''' <summary>
	''' Only "AggregateRecords" is handled in this class; every other command name is passed to the
	''' inner object together with the same params.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String,  _
                     Optional ByRef [params] As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        ' A fresh params object is made only when none is passed, and because params is ByRef the
        ' caller's variable receives it. pID is used only in this case and only when nonzero,
        ' stored under the same "ID" name that AggregateRecords enumerates.
        If [params] Is Nothing Then
            [params] = mSAFConnect.Parent.newISAFParams
            If pID Then
                ParamsValue([params], ("ID"), "1") = pID
            End If
        End If
		Select Case name
            Case "AggregateRecords"
                Return AggregateRecords([params])
			Case Else
                Return mData.Execute(name, [params])
        End Select
	End Function

    ''' <summary>
    ''' Defines the table's field list on the inner object and then its base query. Clear runs
    ''' first, so the list holds exactly these nine fields. Each field is configured through
    ''' newField and only then added, so its settings are complete before Add.
    ''' </summary>
    Private Sub InitFields()
        Dim FLDS As ISAFFields
        Dim FLD As ISAFField

        FLDS = mData.Fields
        FLDS.Clear()

        ' ID is the system key: marked system and no-copy, with a unique index that saoGroupings
        ' also names as clustered and primary.
        FLD = FLDS.newField
        With FLD
            .Name = "ID"
            .FType = SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
            .IndexType = IndexTypeEnum.indUnique
        End With
        FLDS.Add(FLD)

        ' Update reads this text field as an integer and clears one bit in it before every save.
        FLD = FLDS.newField
        With FLD
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdtText
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        FLDS.Add(FLD)

        ' One-character, read-only state column.
        FLD = FLDS.newField
        With FLD
            .Name = "RECORD_STATE"
            .FType = SAFDataType.sdtVarChar
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        FLDS.Add(FLD)

        ' Overwritten with Now on every Update, and not copied.
        FLD = FLDS.newField
        With FLD
            .Name = "TS"
            .FType = SAFDataType.sdtTimeStamp
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        FLDS.Add(FLD)

        ' NAME, EXPORTCODE, DXCODE and CODE share the same size of 127 and the same
        ' system-defined, read-only settings.
        FLD = FLDS.newField
        With FLD
            .Name = "NAME"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        FLDS.Add(FLD)
        FLD = FLDS.newField
        With FLD
            .Name = "EXPORTCODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        FLDS.Add(FLD)

        ' Update fills DXCODE from GetDXCode when it is empty, or from CODE when the
        ' UpdateRegisterXML user option is on.
        FLD = FLDS.newField
        With FLD
            .Name = "DXCODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            ' DXCODE and CODE carry indexes here, and saoGroupings declares both as unique.
            .IndexType = IndexTypeEnum.indDunique
        End With
        FLDS.Add(FLD)

        FLD = FLDS.newField
        With FLD
            .Name = "CODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safReadOnly) = True
            .IndexType = IndexTypeEnum.indDunique
        End With
        FLDS.Add(FLD)

        ' Links each register row to its GBREGISTER2CATREL rows: LinkProperty pairs the child
        ' column IDGBREGISTER2 with this object's ID. Chr(63) is a question mark, so the link
        ' query text reads IDGBREGISTER2=<?>. The same child object and column appear in
        ' saoCrossLinks.
        FLD = FLDS.newField
        With FLD
            .Name = "GBREGISTER2CATREL"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER2CATREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField
            .LinkQuery = "IDGBREGISTER2=<" & Chr(63) & ">"
            With .LinkProperty
                .Name = "IDGBREGISTER2"
                .Value = "ID"
            End With
        End With
        FLDS.Add(FLD)

        ' The base query is assigned only after the field list is complete; the Query property can
        ' replace it later.
        mData.Query = "SELECT * FROM GBREGISTER2"
    End Sub
    ''' <summary>
    ''' This fixed name is also used as the table name in AggregateRecords' SQL and as the object
    ''' type in its audit and log calls.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GBRegister2"
        End Get
    End Property
    ''' <summary>
    ''' Initialisation, like AddNew below, is left wholly to the inner object.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function
	Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Fills generated codes, stamps the row and runs the unique check before saving. The codes are
    ''' set first, so CheckUniqueFields sees the values that would be saved. The inner Update runs,
    ''' and its result is returned, only when the check gives an empty string.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim strMessage As String

        ' An empty DXCode is generated. A filled DXCode is replaced by Code only when the
        ' UpdateRegisterXML user option is set; with the option off, an existing DXCode is kept.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, 0) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        mData.Field("TS") = Now
        ' x And (x Xor 256) clears the 256 bit and keeps every other bit: 300 gives 300 And 44 =
        ' 44, and 44 gives 44 And 300 = 44.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' ExportCode is filled after DXCode, also from GetDXCode, and only when it is empty; a
        ' filled ExportCode is left unchanged here.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = GetDXCode(mData)
        End If

        '---if the record is already existing in the db with different id it generates an error
        strMessage = CheckUniqueFields(mData)
        If strMessage <> "" Then
            ' The pending edit is cancelled first, then saoItemBlocked is cleared and the object
            ' is given the conflict text. mData.Update is never reached on this path.
            Call ISAFObject_CancelUpdate()
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription) = strMessage
            ' The message is stored here too, because Attributes(saoErrorDescription) on this
            ' wrapper is answered from this field and not from the inner object.
            mErrorDescription = strMessage
            Return False
        End If
        Return mData.Update
    End Function
	''' <summary>
	''' Called by callers directly and by Update when the unique check fails.
	''' </summary>
	Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
	Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function
    ''' <summary>
    ''' From here to Bookmark, navigation and record-set members pass through to the inner object
    ''' unchanged; the wrapper keeps no state of its own for them.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
	Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
	Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function
	Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
    End Property
    ''' <summary>
    ''' All three flags are forwarded as given, with the same defaults the interface declares.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    ''' <summary>
    ''' Replaces the inner object's structure; InitFields runs only from the SAFConnect setter, so
    ''' it is not rebuilt here.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property
	''' <summary>
	''' A rows value of -1 is passed through as the default.
	''' </summary>
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
	''' <summary>
	''' The getter passes pIndex through as written; only the setter splits a dotted name.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Reference values other than strings take an object assignment; strings and other
			' plain values use the two value paths below.
			If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then '---this is done for compatibility with vb5 REGDATA.Field("CATREGISTERS.CODE") = xxx
                ' saoCrossObjectIndex is set on the data object before the linked object is
                ' fetched and written.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                ' The name is split at its first dot: "CATREGISTERS.CODE" gives the linked field
                ' "CATREGISTERS" and the member field "CODE", and any later dot stays in the
                ' member part.
                Dim lpos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The left part must name a field whose value can be used as an ISAFObject, since
                ' the value is written through that object.
                Dim obj As ISAFObject = mData.Field(Left(pIndex, lpos - 1))
                obj.Field(Mid(pIndex, lpos + 1)) = Value
            Else
                ' Plain values with no dot are stored through let_Field.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
	Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
    End Property
    ''' <summary>
    ''' Setting Query replaces the SELECT that InitFields assigned.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property
	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
    End Property
    ''' <summary>
    ''' Bookmark values are opaque here and are handed back to the inner object as they came.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
	''' <summary>
	''' Several attributes are answered in this class and never reach the inner object; every other
	''' read, and every write, goes to mData.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
		Get
			Select Case index
                ' Built fresh on each read: ID is both clustered and primary, and the DXCODE and
                ' CODE groups each hold one field marked unique.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim res As SAFParamsTypeLib.ISAFParams
                    res = mSAFConnect.Parent.newISAFParams
                    ParamsValue(res, "Clustered") = "ID"
                    ParamsValue(res, "Primary") = "ID"
                    ParamsValue(res, "U_GBRegister2_DXCODE", "Unique") = True
                    ParamsValue(res, "U_GBRegister2_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(res, "U_GBRegister2_CODE", "Unique") = True
                    ParamsValue(res, "U_GBRegister2_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = res
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' Bounds of 42 and 2 give 43 rows of three columns: the object name, its
                    ' column that refers to this register, and a Boolean flag. Adding an entry
                    ' means raising the first bound. An object may appear in more than one row
                    ' with different columns, as CADocRow and BPGLedgerRow do.
                    Dim res(42, 2) As Object
                    res(0, 0) = "CADocRow"
                    res(0, 1) = "IDRECEIVERGBREGISTER2"
                    res(0, 2) = True
                    res(1, 0) = "CADocRow"
                    res(1, 1) = "IDSENDERGBREGISTER2"
                    res(1, 2) = True
                    res(2, 0) = "GRArtCompletionRow"
                    res(2, 1) = "IDGBREGISTER2"
                    res(2, 2) = True
                    res(3, 0) = "GRArtCompletion"
                    res(3, 1) = "IDGBREGISTER2"
                    res(3, 2) = True
                    res(4, 0) = "GBRegister2CatRel"
                    res(4, 1) = "IDGBREGISTER2"
                    res(4, 2) = False
                    res(5, 0) = "GDDraftRow"
                    res(5, 1) = "IDGBREGISTER2"
                    res(5, 2) = True
                    res(6, 0) = "GUDocumentRow"
                    res(6, 1) = "IDGBREGISTER2"
                    res(6, 2) = True
                    res(7, 0) = "GDocument"
                    res(7, 1) = "IDGBREGISTER2"
                    res(7, 2) = True
                    res(8, 0) = "BBookingRow"
                    res(8, 1) = "IDGBREGISTER2"
                    res(8, 2) = True
                    res(9, 0) = "BDBookingORow"
                    res(9, 1) = "IDGBREGISTER2"
                    res(9, 2) = True
                    res(10, 0) = "BTBookingRow"
                    res(10, 1) = "IDGBREGISTER2"
                    res(10, 2) = False
                    res(11, 0) = "BPBookingRow"
                    res(11, 1) = "IDGBREGISTER2"
                    res(11, 2) = False
                    res(12, 0) = "BQClosingRelationRow"
                    res(12, 1) = "IDGBREGISTER2"
                    res(12, 2) = True
                    res(13, 0) = "BPBalanceRow"
                    res(13, 1) = "IDGBREGISTER2"
                    res(13, 2) = False
                    res(14, 0) = "BPDaybookRow"
                    res(14, 1) = "IDGBREGISTER2"
                    res(14, 2) = False
                    res(15, 0) = "BPFlowRow"
                    res(15, 1) = "IDGBREGISTER2"
                    res(15, 2) = False
                    res(16, 0) = "BPGLedgerRow"
                    res(16, 1) = "IDGBREGISTER2"
                    res(16, 2) = False
                    res(17, 0) = "BPGLedgerRow"
                    res(17, 1) = "IDCORRESPGBREGISTER2"
                    res(17, 2) = False
                    res(18, 0) = "VDVoucherRow"
                    res(18, 1) = "IDGBREGISTER2"
                    res(18, 2) = True
                    res(19, 0) = "VDVoucherAddEntry"
                    res(19, 1) = "IDGBREGISTER2"
                    res(19, 2) = True
                    res(20, 0) = "PDInvoiceRow"
                    res(20, 1) = "IDGBREGISTER2"
                    res(20, 2) = True
                    res(21, 0) = "PDOrderRow"
                    res(21, 1) = "IDGBREGISTER2"
                    res(21, 2) = True
                    res(22, 0) = "SDInvoiceRow"
                    res(22, 1) = "IDGBREGISTER2"
                    res(22, 2) = True
                    res(23, 0) = "SDOrderRow"
                    res(23, 1) = "IDGBREGISTER2"
                    res(23, 2) = True
                    res(24, 0) = "SDSupplyRow"
                    res(24, 1) = "IDGBREGISTER2"
                    res(24, 2) = True
                    res(25, 0) = "GDContract"
                    res(25, 1) = "IDGBREGISTER2"
                    res(25, 2) = True
                    res(26, 0) = "GDContractRow"
                    res(26, 1) = "IDGBREGISTER2"
                    res(26, 2) = True
                    res(27, 0) = "GPCReportRow"
                    res(27, 1) = "IDGBREGISTER2"
                    res(27, 2) = False
                    res(28, 0) = "DDStoreDRow"
                    res(28, 1) = "IDGBREGISTER2"
                    res(28, 2) = True
                    res(29, 0) = "WRPayAccount"
                    res(29, 1) = "IDGBREGISTER2"
                    res(29, 2) = True
                    res(30, 0) = "WRPayHoldback"
                    res(30, 1) = "IDGBREGISTER2"
                    res(30, 2) = True
                    res(31, 0) = "WRPerson"
                    res(31, 1) = "IDGBREGISTER2"
                    res(31, 2) = True
                    res(32, 0) = "WRPersonAccount"
                    res(32, 1) = "IDGBREGISTER2"
                    res(32, 2) = True
                    res(33, 0) = "WRPersonHoldback"
                    res(33, 1) = "IDGBREGISTER2"
                    res(33, 2) = True
                    res(34, 0) = "WDocumentRow"
                    res(34, 1) = "IDGBREGISTER2"
                    res(34, 2) = True
                    res(35, 0) = "WQReportRow"
                    res(35, 1) = "IDGBREGISTER2"
                    res(35, 2) = False
                    res(36, 0) = "WPStatementRow"
                    res(36, 1) = "IDGBREGISTER2"
                    res(36, 2) = False
                    res(37, 0) = "WPPersonRows"
                    res(37, 1) = "IDGBREGISTER2"
                    res(37, 2) = False
                    res(38, 0) = "WPPayrollTaxRow"
                    res(38, 1) = "IDGBREGISTER2"
                    res(38, 2) = False
                    res(39, 0) = "WPReportRow"
                    res(39, 1) = "IDGBREGISTER2"
                    res(39, 2) = False
                    res(40, 0) = "WRScheduleDoc"
                    res(40, 1) = "IDGBREGISTER2"
                    res(40, 2) = True
                    res(41, 0) = "WRScheduleRecRow"
                    res(41, 1) = "IDGBREGISTER2"
                    res(41, 2) = True
                    res(42, 0) = "WRShiftRow"
                    res(42, 1) = "IDGBREGISTER2"
                    res(42, 2) = True
                    ISAFObject_Attributes = res
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' Returns the text last set by IsValid or Update, not the inner object's own
                    ' description.
                    Return mErrorDescription
                ' These attributes always report False here and are not passed on to the data
                ' object.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                ' A fixed number is returned instead of the inner object's value.
                Case ISAFObjectAttributeEnum.saoTransactionID
                    Return 3046
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
		Set(ByVal Value As Object)
            ' Writes use the same split as the Field setter: non-string references take an object
            ' assignment, everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, so it shares that object's lifetime.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    ''' <summary>
    ''' The first assignment creates the inner object, points its Parent at this wrapper, passes on
    ''' the connection and builds the fields. Later assignments only change mSAFConnect, and the
    ''' inner object keeps the connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only stored and returned here; nothing else in this class reads mParent.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
