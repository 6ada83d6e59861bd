' Presents the GARegister2 record type as an ISAFObject by passing nearly every member to an inner
' object, mData, supplied by the connection. Setting SAFConnect creates mData and gives it its
' field layout and query, so it must happen before any member that reads mData. Own logic appears
' in only a few places: IsValid requires a non-empty Code, Update fills codes, clears a flag bit
' and checks unique fields before saving, Execute routes AggregateRecords to a local service, and
' Attributes answers groupings, cross links and a few flags itself. Failure text from IsValid and
' Update is kept in mErrorDescription and read back through saoErrorDescription. Option Compare
' Text makes string comparisons here case-insensitive, including the Select Case on service names.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients see only
''' ISAFObject members, so the Public AggregateRecords is reached from COM through Execute.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId("GARegister2_NET.GARegister2")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ComVisible(True)> Public Class GARegister2
  Implements ISAFObject
  ''' <summary>
  ''' mData stays Nothing until SAFConnect is first set, and almost every member dereferences it, so
  ''' using the object before that raises a NullReferenceException.
  ''' </summary>
  Dim mSAFConnect As ISAFConnect, mData As ISAFObject, mParent As ISAFObject
  ''' <summary>
  ''' Written only by the failing branches of IsValid and Update.
  ''' </summary>
  Dim mErrorDescription As String = ""

  ''' <summary>
  ''' The checks run in order: inner validity, then no current record (valid), then the Code check.
  ''' Example: a null Code gives the translated "Code" followed directly by the translated
  ''' "Err_MustHaveAValue", and False.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
    Get
      ' The inner object's own error text is copied so that saoErrorDescription on this object
      ' returns it.
      If Not mData.IsValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
        Return False
      End If
      ' With no current record there is no Code to read, so the record counts as valid.
      If mData.EOF Then
        Return True
      End If
      ' OrElse stops before the string comparison when Code is DBNull.
      If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
        mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
        Return False
      End If
      Return True
    End Get
  End Property

#Region "CONCRETE_SERVICES"
  ''' <summary>
  ''' Has no return type, so it returns Object: True once any AggrRec call returns True, otherwise
  ''' Nothing. The audit step below runs whether or not any ID was processed.
  ''' </summary>
  Public Function AggregateRecords(ByRef params As ISAFParams)
#End Region
    Dim id As Integer

#Region "BEGIN_PARAM_LOOP"
    'Loop thru all records to process
    Dim tmpParams As ISAFParams
    For Each tmpParams In params.ParamsObject("ID")
      ' Each entry under the ID group holds one record ID as its unnamed value.
      id = tmpParams.ParamsValue("")
#End Region
      ' Entries whose value converts to 0 are skipped without calling AggrRec.
      If id <> 0 Then

' BEGIN AGGREGATE CODE
        If AggrRec(mData, id, params) Then
          ' Once set, the result stays True; later calls returning False do not reset it.
          AggregateRecords = True
        End If
' END AGGREGATE CODE
#Region "END_PARAM_LOOP"
      End If
    Next tmpParams
#End Region

    ' One audit entry is written after the whole loop, and only when GetAudit returns sfAudEdit
    ' for this type.
    If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
      Dim iObj As ISAFObject
      Dim targetID As Integer
      ' A missing or non-numeric TargetID leaves targetID at 0, so the lookup searches for ID=0.
      ' Being an Integer, targetID puts only a number into the WHERE clause.
      Integer.TryParse(CStr(params.ParamsValue("TargetID")), targetID)
      iObj = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & targetID, "", "", "", SAFRecordSetType.srtReadOnly)
      ' The log entry is written only when the target row exists. It carries the raw TargetID
      ' value and that row's Code.
      If Not iObj.EOF Then
        mSAFConnect.WriteLog(LogActionEnum.sloUpdate, SAFType, params.ParamsValue("TargetID"), SAFType & " Aggregated/Updated", iObj.Field("Code"), 0)
      End If
      iObj = Nothing
    End If

  End Function

#Region "SERVICES"
  ''' <summary>
  ''' Example: Execute("AggregateRecords", Nothing, 42) builds new params with 42 under ID/"1", the
  ''' group AggregateRecords loops over, and so leads to one AggrRec call for ID 42. Because Select
  ''' Case compares text, "aggregaterecords" matches too.
  ''' </summary>
  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object _
  Implements ISAFObject.Execute
#End Region
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      If pID <> 0 Then
        params.ParamsValue("ID", "1") = pID
      End If
    End If
    Select Case name
#Region "CONCRETE_SERVICE_CALL"
      Case "AggregateRecords"
        Return AggregateRecords(params)
#End Region
      Case Else
        ' pID goes on as 0. When the caller gave pID without params, the ID reaches the inner
        ' object only inside the params built above.
        Return mData.Execute(name, params, 0)
    End Select
  End Function

  ''' <summary>
  ''' Called once, from the SAFConnect setter. It clears any existing fields, then adds each field
  ''' in turn, and sets the query last.
  ''' </summary>
  Private Sub InitFields()
    Dim fields As ISAFFields, fld As ISAFField
    fields = mData.Fields
    fields.Clear()
    ' ID is the system key: unique index, and never copied when a record is duplicated.
    fld = fields.newField
    With fld
      .Name = "ID"
      .FType = SAFDataType.sdtInteger
      .Attributes(ISAFFieldAttributeEnum.safSystem) = True
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
      .IndexType = IndexTypeEnum.indUnique
    End With
    fields.Add(fld)

    ' Update reads this field through CInt, so its stored value must convert to an integer, or
    ' Update throws.
    fld = fields.newField
    With fld
      .Name = "SYS_FLAGS"
      .FType = SAFDataType.sdtText
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
    End With
    fields.Add(fld)

    ' A one-character, read-only state marker.
    fld = fields.newField
    With fld
      .Name = "RECORD_STATE"
      .FType = SAFDataType.sdtVarChar
      .Size = 1
      .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
    End With
    fields.Add(fld)

    ' Update overwrites TS with Now() on every save.
    fld = fields.newField
    With fld
      .Name = "TS"
      .FType = SAFDataType.sdtTimeStamp
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
    End With
    fields.Add(fld)

    fld = fields.newField
    With fld
      .Name = "NAME"
      .FType = SAFDataType.sdtVarChar
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
      .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
    End With
    fields.Add(fld)

    fld = fields.newField
    With fld
      .Name = "EXPORTCODE"
      .FType = SAFDataType.sdtVarChar
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
      .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
    End With
    fields.Add(fld)

    fld = fields.newField
    With fld
      .Name = "DXCODE"
      .FType = SAFDataType.sdtVarChar
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
      .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
      ' DXCODE and CODE carry this index type here and are declared unique under
      ' saoGroupings. Keep both places in step.
      .IndexType = IndexTypeEnum.indDunique
    End With
    fields.Add(fld)

    fld = fields.newField
    With fld
      .Name = "CODE"
      .FType = SAFDataType.sdtVarChar
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
      .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
      .IndexType = IndexTypeEnum.indDunique
    End With
    fields.Add(fld)

    ' An object field holding the GAREGISTER2CATREL member records. The LinkProperty pairs the
    ' child's IDGAREGISTER2 with this record's ID, the column the LinkQuery filters on. The same
    ' pair appears as cross-link row 4.
    fld = fields.newField
    With fld
      .Name = "GAREGISTER2CATREL"
      .FType = SAFDataType.sdtObject
      .LinkObject = "GAREGISTER2CATREL"
      .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField
      .LinkQuery = "IDGAREGISTER2=<?>"
      With .LinkProperty
        .Name = "IDGAREGISTER2"
        .Value = "ID"
      End With
    End With
    fields.Add(fld)

    ' Set after the fields so the inner object queries the layout just defined.
    mData.Query = "SELECT * FROM GAREGISTER2"
  End Sub

  Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
    Get
      ' Used in the audit lookup, as the table name in AggregateRecords' SQL, and in log entries.
      Return "GARegister2"
    End Get
  End Property

  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    ' Fields and query were already set by the SAFConnect setter, so Init must come after
    ' SAFConnect is assigned.
    ISAFObject_Init = mData.Init()
  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    Return mData.AddNew
  End Function

  ''' <summary>
  ''' Codes are filled before CheckUniqueFields, so generated DXCode and ExportCode values are
  ''' checked for uniqueness along with CODE.
  ''' </summary>
  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
      mData.Field("DXCode") = GetDXCode(mData, "")
    Else
      ' When DXCode already has a value, it is replaced by Code only if the user option
      ' UpdateRegisterXML is on (default False).
      If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
        mData.Field("DXCode") = mData.Field("Code")
      End If
    End If
    mData.Field("TS") = Now()
    ' x And (x Xor 256) clears bit 256 and keeps the others. Example: 260 Xor 256 = 4, and 260 And
    ' 4 = 4; for 4 the bit is already clear, since 4 Xor 256 = 260 and 4 And 260 = 4.
    mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
    ' ExportCode is filled only when empty. Unlike DXCode, no user option ever overwrites it.
    If IsDBNull(mData.Field("ExportCode")) OrElse mData.Field("ExportCode") = "" Then
      mData.Field("ExportCode") = GetDXCode(mData, "")
    End If
    Dim sError As String

    sError = CheckUniqueFields(mData)
    ' Comparing with vbNullString also treats an empty string as no error.
    If sError <> vbNullString Then
      ' The pending edit is cancelled before the error is stored, and mData.Update is never called
      ' on this path.
      ISAFObject_CancelUpdate()
      ' The error text is put on the inner object as well as kept here, since this class's
      ' saoErrorDescription returns only mErrorDescription.
      mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
      mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = sError
      mErrorDescription = sError
      Return False
    End If

    ISAFObject_Update = mData.Update
  End Function

  ''' <summary>
  ''' This member and the ones down to GetRows pass straight to mData with no added logic.
  ''' </summary>
  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete()
  End Function

  Private Function ISAFObject_Move(ByVal off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function

  Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function

  Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function

  Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function

  Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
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

  Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

  Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' The getter passes straight through. The setter writes object references (other than strings)
  ''' by reference assignment, and writes plain values with let_Field.
  ''' </summary>
  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(value As Object)
      If IsReference(value) AndAlso Not TypeOf (value) Is String Then
        mData.Field(pIndex) = value
      Else
        ' For a plain value, a dot makes the name a path. Example: "GAREGISTER2CATREL.NAME" splits
        ' at the first dot into the object field "GAREGISTER2CATREL" and "NAME", which is set on
        ' that sub-object. With "A.B.C", "B.C" is handed to A's object unchanged.
        If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
          ' saoCrossObjectIndex is switched on before mData.Field returns the sub-object.
          mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
          Dim vPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
          ' vPos - 1 drops the dot from the left part, and vPos + 1 starts the right part just
          ' after it.
          Dim iObj As ISAFObject = mData.Field(Left(pIndex, vPos - 1))
          iObj.Field(Mid(pIndex, vPos + 1)) = value
        Else
          mData.let_Field(pIndex, value)
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Order, Filter, Query, BOF, EOF and Bookmark all pass to mData unchanged.
  ''' </summary>
  Private Property ISAFObject_Order As String Implements ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(value As String)
      mData.Order = value
    End Set
  End Property

  Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(value As String)
      mData.Filter = value
    End Set
  End Property

  Private Property ISAFObject_Query As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(value As String)
      mData.Query = value
    End Set
  End Property

  Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(value As Object)
      mData.Bookmark = value
    End Set
  End Property

  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Dim params As ISAFParams, aDepend(,) As Object
      Select Case index
        ' ID is both the clustered and the primary key. DXCODE and CODE each get a one-field
        ' unique index, matching the indDunique index type given to those fields in InitFields.
        Case ISAFObjectAttributeEnum.saoGroupings
          params = mSAFConnect.Parent.newISAFParams
          params.ParamsValue("Clustered") = "ID"
          params.ParamsValue("Primary") = "ID"
          params.ParamsValue("U_GARegister2_DXCODE", "Unique") = True
          params.ParamsValue("U_GARegister2_DXCODE", "Field_1") = "DXCODE"
          params.ParamsValue("U_GARegister2_CODE", "Unique") = True
          params.ParamsValue("U_GARegister2_CODE", "Field_1") = "CODE"
          Return params

        Case ISAFObjectAttributeEnum.saoCrossLinks
          ' BEGIN DEPEND CODE
          'List of 2-dimensional array
          'whose 0 position is a SAFTypeName pointing to
          'the affected object((Alias). and the 1 position is the name of the
          'field to be updated, and 2 position True if updated field is required sub col
          aDepend = New Object(49, 2) {}
          aDepend(0, 0) = "CADocRow"
          aDepend(0, 1) = "IDRECEIVERGAREGISTER2"
          aDepend(0, 2) = True
          aDepend(1, 0) = "CADocRow"
          aDepend(1, 1) = "IDSENDERGAREGISTER2"
          aDepend(1, 2) = True
          aDepend(2, 0) = "GRArtCompletion"
          aDepend(2, 1) = "IDGAREGISTER2"
          aDepend(2, 2) = True
          aDepend(3, 0) = "GRArtCompletionRow"
          aDepend(3, 1) = "IDGAREGISTER2"
          aDepend(3, 2) = True
          aDepend(4, 0) = "GARegister2CatRel"
          aDepend(4, 1) = "IDGAREGISTER2"
          aDepend(4, 2) = False
          aDepend(5, 0) = "GDDraftRow"
          aDepend(5, 1) = "IDGAREGISTER2"
          aDepend(5, 2) = True
          aDepend(6, 0) = "GUDocumentRow"
          aDepend(6, 1) = "IDGAREGISTER2"
          aDepend(6, 2) = True
          aDepend(7, 0) = "GDocument"
          aDepend(7, 1) = "IDGAREGISTER2"
          aDepend(7, 2) = True
          aDepend(8, 0) = "BBookingRow"
          aDepend(8, 1) = "IDD_GAREGISTER2"
          aDepend(8, 2) = True
          aDepend(9, 0) = "BBookingRow"
          aDepend(9, 1) = "IDC_GAREGISTER2"
          aDepend(9, 2) = True
          aDepend(10, 0) = "BDBookingORow"
          aDepend(10, 1) = "IDD_GAREGISTER2"
          aDepend(10, 2) = True
          aDepend(11, 0) = "BDBookingORow"
          aDepend(11, 1) = "IDC_GAREGISTER2"
          aDepend(11, 2) = True
          aDepend(12, 0) = "BTBookingRow"
          aDepend(12, 1) = "IDD_GAREGISTER2"
          aDepend(12, 2) = False
          aDepend(13, 0) = "BTBookingRow"
          aDepend(13, 1) = "IDC_GAREGISTER2"
          aDepend(13, 2) = False
          aDepend(14, 0) = "BPBookingRow"
          aDepend(14, 1) = "IDD_GAREGISTER2"
          aDepend(14, 2) = False
          aDepend(15, 0) = "BPBookingRow"
          aDepend(15, 1) = "IDC_GAREGISTER2"
          aDepend(15, 2) = False
          aDepend(16, 0) = "BQClosingRelation"
          aDepend(16, 1) = "IDGAREGISTER2"
          aDepend(16, 2) = True
          aDepend(17, 0) = "BQClosingRelationRow"
          aDepend(17, 1) = "IDGAREGISTER2"
          aDepend(17, 2) = True
          aDepend(18, 0) = "BPBalanceRow"
          aDepend(18, 1) = "IDGAREGISTER2"
          aDepend(18, 2) = False
          aDepend(19, 0) = "BPDaybookRow"
          aDepend(19, 1) = "IDD_GAREGISTER2"
          aDepend(19, 2) = False
          aDepend(20, 0) = "BPDaybookRow"
          aDepend(20, 1) = "IDC_GAREGISTER2"
          aDepend(20, 2) = False
          aDepend(21, 0) = "BPFlowRow"
          aDepend(21, 1) = "IDGAREGISTER2"
          aDepend(21, 2) = False
          aDepend(22, 0) = "BPGLedgerRow"
          aDepend(22, 1) = "IDGAREGISTER2"
          aDepend(22, 2) = False
          aDepend(23, 0) = "BPGLedgerRow"
          aDepend(23, 1) = "IDCORRESPGAREGISTER2"
          aDepend(23, 2) = False
          aDepend(24, 0) = "VDVoucherAddEntry"
          aDepend(24, 1) = "IDD_GAREGISTER2"
          aDepend(24, 2) = True
          aDepend(25, 0) = "VDVoucherAddEntry"
          aDepend(25, 1) = "IDC_GAREGISTER2"
          aDepend(25, 2) = True
          aDepend(26, 0) = "VDVoucherRow"
          aDepend(26, 1) = "IDGAREGISTER2"
          aDepend(26, 2) = True
          aDepend(27, 0) = "PDInvoiceRow"
          aDepend(27, 1) = "IDGAREGISTER2"
          aDepend(27, 2) = True
          aDepend(28, 0) = "PDOrderRow"
          aDepend(28, 1) = "IDGAREGISTER2"
          aDepend(28, 2) = True
          aDepend(29, 0) = "SDInvoiceRow"
          aDepend(29, 1) = "IDGAREGISTER2"
          aDepend(29, 2) = True
          aDepend(30, 0) = "SDOrderRow"
          aDepend(30, 1) = "IDGAREGISTER2"
          aDepend(30, 2) = True
          aDepend(31, 0) = "SDSupplyRow"
          aDepend(31, 1) = "IDGAREGISTER2"
          aDepend(31, 2) = True
          aDepend(32, 0) = "GDContract"
          aDepend(32, 1) = "IDGAREGISTER2"
          aDepend(32, 2) = True
          aDepend(33, 0) = "GDContractRow"
          aDepend(33, 1) = "IDGAREGISTER2"
          aDepend(33, 2) = True
          aDepend(34, 0) = "GPCReportRow"
          aDepend(34, 1) = "IDGAREGISTER2"
          aDepend(34, 2) = False
          aDepend(35, 0) = "DDStoreDRow"
          aDepend(35, 1) = "IDGAREGISTER2"
          aDepend(35, 2) = True
          aDepend(36, 0) = "WRPayAccount"
          aDepend(36, 1) = "IDGAREGISTER2"
          aDepend(36, 2) = True
          aDepend(37, 0) = "WRPayHoldback"
          aDepend(37, 1) = "IDGAREGISTER2"
          aDepend(37, 2) = True
          aDepend(38, 0) = "WRPerson"
          aDepend(38, 1) = "IDGAREGISTER2"
          aDepend(38, 2) = True
          aDepend(39, 0) = "WRPersonAccount"
          aDepend(39, 1) = "IDGAREGISTER2"
          aDepend(39, 2) = True
          aDepend(40, 0) = "WRPersonHoldback"
          aDepend(40, 1) = "IDGAREGISTER2"
          aDepend(40, 2) = True
          aDepend(41, 0) = "WDocumentRow"
          aDepend(41, 1) = "IDGAREGISTER2"
          aDepend(41, 2) = True
          aDepend(42, 0) = "WQReportRow"
          aDepend(42, 1) = "IDGAREGISTER2"
          aDepend(42, 2) = False
          aDepend(43, 0) = "WPStatementRow"
          aDepend(43, 1) = "IDGAREGISTER2"
          aDepend(43, 2) = False
          aDepend(44, 0) = "WPPersonRows"
          aDepend(44, 1) = "IDGAREGISTER2"
          aDepend(44, 2) = False
          aDepend(45, 0) = "WPPayrollTaxRow"
          aDepend(45, 1) = "IDGAREGISTER2"
          aDepend(45, 2) = False
          aDepend(46, 0) = "WPReportRow"
          aDepend(46, 1) = "IDGAREGISTER2"
          aDepend(46, 2) = False
          aDepend(47, 0) = "WRScheduleDoc"
          aDepend(47, 1) = "IDGAREGISTER2"
          aDepend(47, 2) = True
          aDepend(48, 0) = "WRScheduleRecRow"
          aDepend(48, 1) = "IDGAREGISTER2"
          aDepend(48, 2) = True
          aDepend(49, 0) = "WRShiftRow"
          aDepend(49, 1) = "IDGAREGISTER2"
          aDepend(49, 2) = True
          Return aDepend
          ' END DEPEND CODE
        Case ISAFObjectAttributeEnum.saoErrorDescription
          ' This returns the text set by IsValid or Update, not the inner object's error.
          Return mErrorDescription
        ' This object always reports itself as unmodified and unlocked, and returns a fixed
        ' transaction ID, whatever mData holds.
        Case ISAFObjectAttributeEnum.saoModified
          Return False
        Case ISAFObjectAttributeEnum.saoLocked
          Return False
        Case ISAFObjectAttributeEnum.saoTransactionID
          Return 3034
        Case Else
          ' Every other attribute comes from the inner object.
          Return mData.Attributes(index)
      End Select
    End Get
    Set(value As Object)
      ' The same reference-versus-value split as the Field setter: object references are assigned,
      ' and plain values and strings go through let_Attributes.
      If IsReference(value) AndAlso Not TypeOf (value) Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
      End If
    End Set
  End Property

  Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(value As Object)
      mData.Tag = value
    End Set
  End Property

  Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(value As ISAFConnect)
      ' Only the first assignment creates mData, sets its parent to this wrapper and builds the
      ' fields. Later assignments change mSAFConnect here but leave mData with the connection it
      ' got first.
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(value As ISAFObject)
      ' Kept here only and not passed to mData, whose parent stays this wrapper.
      mParent = value
    End Set
  End Property


End Class
