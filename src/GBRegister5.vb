' GBRegister5 is a COM-visible ISAFObject that wraps an inner ISAFObject (mData), defines that
' object's field layout and forwards most calls to it. Assigning SAFConnect must come first: that
' setter creates mData, points its Parent at this wrapper and builds the fields, and almost every
' other member dereferences mData or mSAFConnect. Validation, saving, merging and a few attributes
' are handled here before or instead of delegating, and messages from IsValid and Update are kept
' in mErrorDescription. Option Compare Text makes the plain string comparisons here
' case-insensitive, so Execute matches "aggregaterecords" as well as "AggregateRecords".
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib


''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through ISAFObject, so the
''' public AggregateRecords method is reached by COM callers through Execute rather than as a direct
''' COM member.
''' </summary>
<ComVisible(True), ProgId("GBRegister5_NET.GBRegister5"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)> _
Public Class GBRegister5
    Implements ISAFObject

    ''' <summary>
    ''' Set only by the SAFConnect setter. It is used for translations, audit settings, user
    ''' options, logging and new params objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, on the first SAFConnect assignment. Until then any member that touches it
    ''' fails with a null reference.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned. The inner object's Parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid and by a failed Update. A later successful call does not reset it,
    ''' so it keeps the last failure message.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Does no setup; the object cannot be used until SAFConnect is assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "MainFunctions"

    ''' <summary>
    ''' The checks run in order: the inner object's own validity, then an empty recordset counts as
    ''' valid, then Code must be present. For example, an empty Code sets the message to the
    ''' translated "Code" text followed directly by the translated "Err_MustHaveAValue" text, with
    ''' no separator added.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' The inner object's message is copied so that saoErrorDescription on this object
                ' returns it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            ' With no current record there is no Code to check, so an empty result set passes.
            If mData.EOF Then Return True

            ' OrElse stops CStr from running on DBNull, which would throw an InvalidCastException
            ' instead of returning False.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reads each entry under the "ID" parameter as a record ID and hands it, with mData and the
    ''' full params, to AggrRec. The result is True if at least one AggrRec call returned True, and
    ''' Nothing otherwise, never False.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As SAFParamsTypeLib.ISAFParams) As Object
        ' This stays Nothing rather than False when nothing is merged, so callers must test for
        ' Nothing.
        Dim aggregated As Object = Nothing
        Dim Id As Integer
        For Each prms As SAFParamsTypeLib.ISAFParams In ParamsObject(params, "ID")
            ' The value is converted implicitly to Integer, so a fractional value is rounded by
            ' the conversion.
            Id = ParamsValue(prms, "")
            ' A zero ID converts to False and is skipped. Any other value, negative included, is
            ' passed to AggrRec.
            If Id Then
                If AggrRec(mData, Id, params) Then
                    aggregated = True
                End If
            End If
        Next

        ' The log entry is written once for the target record, not once per merged ID. It is
        ' written even when no record was merged, and only when auditing for this register is set
        ' to sfAudEdit.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType) = AuditActionEnum.sfAudEdit Then
            Dim auditData As ISAFObject

            ' CInt turns the TargetID value into an integer before it is joined into the SQL text.
            ' SAFType supplies the table name "GBRegister5".
            auditData = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CInt(ParamsValue(params, "TargetID")))
            ' If the target row does not exist, no log entry is written.
            If Not auditData.EOF Then
                ' The target's Code is written into the log entry so the entry names the record
                ' that absorbed the others.
                mSAFConnect.WriteLog(LogActionEnum.sloUpdate, SAFType, ParamsValue(params, "TargetID"), SAFType & " Aggregated/Updated", auditData.Field("Code"))
            End If
            auditData = Nothing
        End If

        Return aggregated
    End Function

    ''' <summary>
    ''' When params is Nothing, a fresh params object is created and, for a nonzero pID, stored as
    ''' ID/"1". For example, Execute("AggregateRecords", , 17) yields one ID entry, so
    ''' AggregateRecords loops once with 17. Because params is ByRef, the caller's variable receives
    ''' the new object. pID reaches mData.Execute only through params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AggregateRecords"
                Return Me.AggregateRecords(params)
            Case Else
                ' Every other command goes to the inner object with the same params. This wrapper
                ' adds no checks for those commands.
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds the inner field list, then sets the base query. It is called only from
    ''' the SAFConnect setter, on the first assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()
            fld = .newField
            With fld
                ' The unique index on ID matches the "Primary" and "Clustered" entries returned
                ' for saoGroupings.
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Although typed as text, Update reads this through CInt and writes back an
                ' integer with bit &H100 cleared.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Update overwrites this with Now on every save attempt.
                .Name = "TS"
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Update fills this with a generated code whenever it is null or empty.
                .Name = "EXPORTCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Its indDunique index pairs with the U_GBRegister5_DXCODE unique grouping. Update
                ' generates a value when it is empty.
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' IsValid requires a value here. Its indDunique index pairs with the
                ' U_GBRegister5_CODE unique grouping.
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' This object field holds the GBREGISTER5CATREL child rows. The link query filters
                ' them on IDGBREGISTER5, and LinkProperty pairs that column with this record's ID.
                .Name = "GBREGISTER5CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GBREGISTER5CATREL"
                ' The GBREGISTER5CATREL rows are linked as members through a linked field.
                .LinkAttributes = LinkAttributeEnum.safLinkToMember + LinkAttributeEnum.safLinkedField
                .LinkQuery = "IDGBREGISTER5=<?>"
                With .LinkProperty
                    .Name = "IDGBREGISTER5"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

        End With
        ' The query is set after the fields are defined. A later assignment through the Query
        ' property replaces it.
        mData.Query = "SELECT * FROM GBREGISTER5"
    End Sub

    ''' <summary>
    ''' Also used by AggregateRecords as both the table name in its SQL and the log object type.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "GBRegister5"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    ''' <summary>
    ''' Before delegating, this fills DXCode, stamps TS, clears one flag bit, fills ExportCode and
    ''' checks uniqueness in that order, so the uniqueness check sees the generated codes.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        Else
            ' When the DXCode already has a value, it is overwritten with Code only if this user
            ' option reads as true. Otherwise it is left unchanged.
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        ' x And (x Xor &H100) clears only bit &H100. For example, &H105 Xor &H100 is &H005, and
        ' &H105 And &H005 gives &H005. If the bit is already clear, &H005 Xor &H100 is &H105, and
        ' &H005 And &H105 leaves &H005 unchanged.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))

        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then mData.Field("ExportCode") = SAFServFunctions.GetDXCode(mData)

        Dim UniqueFields As String

        ' A non-empty result is treated as a uniqueness conflict and becomes the error message. An
        ' empty result lets the save proceed.
        UniqueFields = SAFServFunctions.CheckUniqueFields(mData)
        If UniqueFields <> "" Then
            ' Cancelling discards the pending edit, including TS and any codes generated above.
            ' saoItemBlocked and the message are set after it, and mData.Update is never reached.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = UniqueFields
            mErrorDescription = UniqueFields
            Return False
        End If

        ' Returns the inner object's result; mErrorDescription is not updated on this path.
        Return mData.Update()
    End Function

    ''' <summary>
    ''' CancelUpdate, Delete, navigation, Count, Requery, Find, ChangeStructure, LinkProperty,
    ''' GetRows and Fields pass straight to mData with their arguments unchanged.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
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

    ''' <summary>
    ''' The defaults given here override any defaults the inner object declares, because they are
    ''' always passed explicitly.
    ''' </summary>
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
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' The getter passes straight through. The setter sends non-string object values through the
    ''' property setter. Strings and other values go through let_Field, unless the name contains a
    ''' dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' For a dotted name, everything before the first dot names an object field of
                ' mData, and the rest is set on that object. For example, "A.B.C" sets "B.C" on
                ' object A, after saoCrossObjectIndex is set on mData. Object values with dotted
                ' names skip this split.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                    Dim cc As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim Obj As ISAFObject = mData.Field(Left(pIndex, cc - 1))
                    Obj.Field(Mid(pIndex, cc + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Order, Filter, Query, BOF, EOF, Bookmark and Tag are kept entirely by mData, so reads return
    ''' whatever the inner object holds.
    ''' </summary>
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
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Several attributes are answered here instead of by mData; every other index falls through to
    ''' the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params object is built on each read. The unique constraints listed here
                ' must match the indDunique fields on DXCODE and CODE in InitFields.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim prms As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(prms, "Clustered") = "ID"
                    ParamsValue(prms, "Primary") = "ID"
                    ParamsValue(prms, "U_GBRegister5_DXCODE", "Unique") = True
                    ParamsValue(prms, "U_GBRegister5_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(prms, "U_GBRegister5_CODE", "Unique") = True
                    ParamsValue(prms, "U_GBRegister5_CODE", "Field_1") = "CODE"
                    Return prms
                ' Each row lists an object type and the column on it that refers to this
                ' register's ID. The third column holds a per-row Boolean whose meaning the code
                ' here does not show. The bounds (42, 2) are inclusive, giving 43 rows of 3
                ' columns, so a new row needs the first bound raised. BPGLedgerRow appears twice,
                ' once for each of its two referring columns.
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    Dim rc(,) As Object = New Object(42, 2) {}
                    rc(0, 0) = "CADocRow"
                    rc(0, 1) = "IDRECEIVERGBREGISTER5"
                    rc(0, 2) = True
                    rc(1, 0) = "CADocRow"
                    rc(1, 1) = "IDSENDERGBREGISTER5"
                    rc(1, 2) = True
                    rc(2, 0) = "GRArtCompletionRow"
                    rc(2, 1) = "IDGBREGISTER5"
                    rc(2, 2) = True
                    rc(3, 0) = "GRArtCompletion"
                    rc(3, 1) = "IDGBREGISTER5"
                    rc(3, 2) = True
                    rc(4, 0) = "GBRegister5CatRel"
                    rc(4, 1) = "IDGBREGISTER5"
                    rc(4, 2) = False
                    rc(5, 0) = "GDDraftRow"
                    rc(5, 1) = "IDGBREGISTER5"
                    rc(5, 2) = True
                    rc(6, 0) = "GUDocumentRow"
                    rc(6, 1) = "IDGBREGISTER5"
                    rc(6, 2) = True
                    rc(7, 0) = "GDocument"
                    rc(7, 1) = "IDGBREGISTER5"
                    rc(7, 2) = True
                    rc(8, 0) = "BBookingRow"
                    rc(8, 1) = "IDGBREGISTER5"
                    rc(8, 2) = True
                    rc(9, 0) = "BDBookingORow"
                    rc(9, 1) = "IDGBREGISTER5"
                    rc(9, 2) = True
                    rc(10, 0) = "BTBookingRow"
                    rc(10, 1) = "IDGBREGISTER5"
                    rc(10, 2) = False
                    rc(11, 0) = "BPBookingRow"
                    rc(11, 1) = "IDGBREGISTER5"
                    rc(11, 2) = False
                    rc(12, 0) = "BQClosingRelationRow"
                    rc(12, 1) = "IDGBREGISTER5"
                    rc(12, 2) = True
                    rc(13, 0) = "BPBalanceRow"
                    rc(13, 1) = "IDGBREGISTER5"
                    rc(13, 2) = False
                    rc(14, 0) = "BPDaybookRow"
                    rc(14, 1) = "IDGBREGISTER5"
                    rc(14, 2) = False
                    rc(15, 0) = "BPFlowRow"
                    rc(15, 1) = "IDGBREGISTER5"
                    rc(15, 2) = False
                    rc(16, 0) = "BPGLedgerRow"
                    rc(16, 1) = "IDGBREGISTER5"
                    rc(16, 2) = False
                    rc(17, 0) = "BPGLedgerRow"
                    rc(17, 1) = "IDCORRESPGBREGISTER5"
                    rc(17, 2) = False
                    rc(18, 0) = "VDVoucherRow"
                    rc(18, 1) = "IDGBREGISTER5"
                    rc(18, 2) = True
                    rc(19, 0) = "VDVoucherAddEntry"
                    rc(19, 1) = "IDGBREGISTER5"
                    rc(19, 2) = True
                    rc(20, 0) = "PDInvoiceRow"
                    rc(20, 1) = "IDGBREGISTER5"
                    rc(20, 2) = True
                    rc(21, 0) = "PDOrderRow"
                    rc(21, 1) = "IDGBREGISTER5"
                    rc(21, 2) = True
                    rc(22, 0) = "SDInvoiceRow"
                    rc(22, 1) = "IDGBREGISTER5"
                    rc(22, 2) = True
                    rc(23, 0) = "SDOrderRow"
                    rc(23, 1) = "IDGBREGISTER5"
                    rc(23, 2) = True
                    rc(24, 0) = "SDSupplyRow"
                    rc(24, 1) = "IDGBREGISTER5"
                    rc(24, 2) = True
                    rc(25, 0) = "GDContract"
                    rc(25, 1) = "IDGBREGISTER5"
                    rc(25, 2) = True
                    rc(26, 0) = "GDContractRow"
                    rc(26, 1) = "IDGBREGISTER5"
                    rc(26, 2) = True
                    rc(27, 0) = "GPCReportRow"
                    rc(27, 1) = "IDGBREGISTER5"
                    rc(27, 2) = False
                    rc(28, 0) = "DDStoreDRow"
                    rc(28, 1) = "IDGBREGISTER5"
                    rc(28, 2) = True
                    rc(29, 0) = "WRPayAccount"
                    rc(29, 1) = "IDGBREGISTER5"
                    rc(29, 2) = True
                    rc(30, 0) = "WRPayHoldback"
                    rc(30, 1) = "IDGBREGISTER5"
                    rc(30, 2) = True
                    rc(31, 0) = "WRPerson"
                    rc(31, 1) = "IDGBREGISTER5"
                    rc(31, 2) = True
                    rc(32, 0) = "WRPersonAccount"
                    rc(32, 1) = "IDGBREGISTER5"
                    rc(32, 2) = True
                    rc(33, 0) = "WRPersonHoldback"
                    rc(33, 1) = "IDGBREGISTER5"
                    rc(33, 2) = True
                    rc(34, 0) = "WDocumentRow"
                    rc(34, 1) = "IDGBREGISTER5"
                    rc(34, 2) = True
                    rc(35, 0) = "WQReportRow"
                    rc(35, 1) = "IDGBREGISTER5"
                    rc(35, 2) = False
                    rc(36, 0) = "WPStatementRow"
                    rc(36, 1) = "IDGBREGISTER5"
                    rc(36, 2) = False
                    rc(37, 0) = "WPPersonRows"
                    rc(37, 1) = "IDGBREGISTER5"
                    rc(37, 2) = False
                    rc(38, 0) = "WPPayrollTaxRow"
                    rc(38, 1) = "IDGBREGISTER5"
                    rc(38, 2) = False
                    rc(39, 0) = "WPReportRow"
                    rc(39, 1) = "IDGBREGISTER5"
                    rc(39, 2) = False
                    rc(40, 0) = "WRScheduleDoc"
                    rc(40, 1) = "IDGBREGISTER5"
                    rc(40, 2) = True
                    rc(41, 0) = "WRScheduleRecRow"
                    rc(41, 1) = "IDGBREGISTER5"
                    rc(41, 2) = True
                    rc(42, 0) = "WRShiftRow"
                    rc(42, 1) = "IDGBREGISTER5"
                    rc(42, 2) = True
                    Return rc
                ' This returns the text kept by IsValid or Update, not mData's description.
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                ' saoModified, saoLocked and saoTransactionID return fixed values, whatever the
                ' inner object would report.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    Return 3002
                Case Else
                    ' This includes saoItemBlocked, which Update sets on mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Like the Field setter, non-string objects use the property setter and other values
            ' use let_Attributes. Every write goes to mData, so writing saoErrorDescription does
            ' not change what the getter returns for it.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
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

    ''' <summary>
    ''' The first assignment creates mData from the connection, sets its Parent to this wrapper and
    ''' its connection, then runs InitFields. Later assignments replace only mSAFConnect, and mData
    ''' keeps the connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only; nothing in this class reads it apart from this getter.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

#End Region

End Class
