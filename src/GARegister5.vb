' Wraps the GARegister5 register as a COM-visible ISAFObject and passes nearly every call to an
' inner ISAFObject held in mData. Around that delegation it adds its own field schema, validation,
' filling of codes on save, record aggregation with an audit log entry, and fixed answers to some
' Attributes queries (index groupings, cross-links, error text). SAFConnect must be set first,
' because its setter creates mData, points mData's Parent back at this wrapper and builds the
' fields; members that use mData rely on that. IsValid and a failed Update write
' mErrorDescription, and Attributes(saoErrorDescription) reads it back. Execute handles
' "AggregateRecords" locally and sends every other command to mData.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients reach the object only through
''' ISAFObject, created under the ProgId given below.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("GARegister5_NET.GARegister5")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class GARegister5
	Implements ISAFObject
    ''' <summary>
    ''' Assigned through the SAFConnect property, whose first assignment also builds mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, in the SAFConnect setter, and never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; no other member here reads it.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Set by IsValid and a failed Update, and returned through Attributes(saoErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

	''' <summary>
	''' Checks run in order: the inner object's own rules, then an EOF short-circuit, then the Code
	''' rule. A recordset with no current row counts as valid.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's validation comes first, and its error text is copied so that
            ' Attributes(saoErrorDescription) returns it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If

            If mData.EOF Then
                Return True
            End If

            ' A DBNull Code and an empty Code both fail. The DBNull test comes first, so CStr
            ' never sees DBNull.
            If (IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = _
                    "") Then
                ' The message is the translated field name followed directly by the translated
                ' error text, with no separator added.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & _
                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                Return False
            End If

            Return True
        End Get
	End Property

	''' <summary>
	''' Returns True if AggrRec succeeds for at least one ID; otherwise rc stays Nothing rather than
	''' False.
	''' </summary>
	Public Function AggregateRecords(ByRef params As ISAFParams) As Object
        Dim rc As Object = Nothing
        Dim id As Integer

        ' Each child under "ID" is one record to aggregate. With children 5, 0 and 7, the 0 is
        ' skipped and 5 and 7 go to AggrRec together with the full params.
        For Each elem As ISAFParams In ParamsObject(params, "ID")
            id = ParamsValue(elem, "")
            ' AggrRec receives the inner object, not this wrapper.
            If id <> 0 AndAlso AggrRec(mData, id, params) Then rc = True
        Next

        ' The audit entry is written only when GetAudit returns sfAudEdit. A non-numeric TargetID becomes
        ' 0. Nothing is logged if the target row is not found.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
            Dim targetID As Integer = 0
            If IsNumeric(ParamsValue(params, "TargetID")) Then targetID = CInt(ParamsValue(params, "TargetID"))
            ' SAFType doubles as the table name. Only the Integer targetID is concatenated into
            ' the SQL, so a value such as "12" gives WHERE ID=12 and a non-numeric value gives
            ' WHERE ID=0.
            Dim rs As ISAFObject = mSAFConnect.Parent.InitObject( _
                "SELECT Code FROM " & SAFType & _
                " WHERE ID=" & targetID, "", "", "", SAFRecordSetType.srtReadOnly)
            ' The log records the raw TargetID parameter as given, together with the Code read
            ' from the row.
            If Not rs.EOF Then mSAFConnect.WriteLog(LogActionEnum.sloUpdate, SAFType, ParamsValue(params, "TargetID"), SAFType & " Aggregated/Updated", rs.Field("Code"), 0)
            rs = Nothing
        End If

        Return rc
    End Function

    ''' <summary>
    ''' params is ByRef, so a params object created here goes back to the caller.
    ''' </summary>
    Private Function ExecuteImpl(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A nonzero pID counts as True and is stored under "ID"/"1". That places it where
            ' AggregateRecords looks for IDs through ParamsObject(params, "ID").
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If

        ' Option Compare Text makes this Select Case case-insensitive, so "aggregaterecords" also
        ' matches.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Other commands get the possibly newly built params, which already hold pID, and
                ' a literal 0 as pID.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds the whole schema of mData, then sets its query. It is called only from
    ''' the SAFConnect setter, after mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields = mData.Fields
        Dim field As ISAFField

        fields.Clear()

        field = fields.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.safSystem) = True
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            ' ID is the unique key. The saoGroupings attribute also names it as the clustered and
            ' primary index.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.indUnique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdtText
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "RECORD_STATE"
            .FType = SAFDataType.sdtVarChar
            ' RECORD_STATE holds a single character.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "TS"
            .FType = SAFDataType.sdtTimeStamp
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        fields.Add(field)

        ' NAME, EXPORTCODE, DXCODE and CODE share the same shape: VarChar of 127, system-defined
        ' and read-only.
        field = fields.newField()
        With field
            .Name = "NAME"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "EXPORTCODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "DXCODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            ' The indDunique index on DXCODE and CODE corresponds to the U_GARegister5_DXCODE and
            ' U_GARegister5_CODE unique groupings returned by Attributes.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.indDunique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "CODE"
            .FType = SAFDataType.sdtVarChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
            .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.indDunique
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            ' Object field that exposes the related GAREGISTER5CATREL records. LinkQuery's <?>
            ' pairs with LinkProperty, which maps the child column IDGAREGISTER5 to this row's ID;
            ' the same table and column appear in saoCrossLinks.
            .Name = "GAREGISTER5CATREL"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GAREGISTER5CATREL"
            ' The two link flags are combined by adding them.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLinkToMember + SAFTypeLibNET.LinkAttributeEnum.safLinkedField
            .LinkQuery = "IDGAREGISTER5=<?>"
            With .LinkProperty
                .Name = "IDGAREGISTER5"
                .Value = "ID"
            End With
        End With
        fields.Add(field)
        ' Set after the fields are defined, so a later Requery reads the whole table into this
        ' schema.
        mData.Query = "SELECT * FROM GAREGISTER5"
    End Sub

    ''' <summary>
    ''' Also used as the table name in AggregateRecords' SQL and as the object key for GetAudit and
    ''' WriteLog.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GARegister5"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Before the save it fills DXCode, stamps TS, clears flag 256 in SYS_FLAGS and fills
    ''' ExportCode. It then checks uniqueness, and only if that passes is the save delegated.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is always generated. Only a non-empty one is overwritten with Code, and
        ' only when the UpdateRegisterXML user option is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            'set DXCode to Code
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now()

        ' x And (x Xor 256) clears bit 256 and keeps the others: 260 becomes 260 And 4 = 4, and 4
        ' stays 4 And 260 = 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' ExportCode is filled after DXCode, from the same GetDXCode call, and only when it is
        ' empty.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then mData.Field("ExportCode") = GetDXCode(mData, "")

        ' An empty string means every unique field passed.
        Dim Message As String = CheckUniqueFields(mData)
        If Message <> "" Then
            ' On a conflict the pending edit is cancelled and the item unblocked. The message is
            ' stored on mData and on this wrapper, so both Attributes paths return it.
            CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = Message
            mErrorDescription = Message
            Return False
        End If

        Return mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Navigation, Count, Requery, Find, ChangeStructure, LinkProperty, GetRows and Fields below
    ''' all pass straight through to mData with their arguments unchanged.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property IsolatedLinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property IsolatedFields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter passes even a dotted name unchanged to mData, while the setter splits a dotted
    ''' name itself.
    ''' </summary>
    Private Property IsolatedFieldProp(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is True for strings as well, so strings are excluded here. They go
            ' through let_Field along with value types, and only true object references use the
            ' Set-style assignment.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The saoCrossObjectIndex attribute is raised before the nested object is
                    ' fetched and written.
                    mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                    ' Only the first dot splits the name. For "LINK.CODE", dot is 5, Left gives
                    ' "LINK" and Mid gives "CODE". For "A.B.C", the rest "B.C" goes to the nested
                    ' object's Field.
                    Dim dot As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim fo As ISAFObject = mData.Field(Left(pIndex, dot - 1))
                    fo.Field(Mid(pIndex, dot + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property IsolatedOrder() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property IsolatedFilter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property IsolatedQuery() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property IsolatedBOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property IsolatedEOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property IsolatedBookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers some indexes itself and passes every other index to mData.
    ''' </summary>
    Private Property IsolatedAttributeProp(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saoGroupings
                    ' A new params object is built on each call, describing the clustered/primary
                    ' ID index and unique indexes on DXCODE and CODE.
                    Dim aux As ISAFParams = mSAFConnect.Parent.newISAFParams()

                    ParamsValue(aux, "Clustered") = "ID"
                    ParamsValue(aux, "Primary") = "ID"

                    ParamsValue(aux, "U_GARegister5_DXCODE", "Unique") = True
					ParamsValue(aux, "U_GARegister5_DXCODE", "Field_1") = "DXCODE"

					ParamsValue(aux, "U_GARegister5_CODE", "Unique") = True
					ParamsValue(aux, "U_GARegister5_CODE", "Field_1") = "CODE"


                    Return aux
            Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' Each row is an object type, the column in it that refers to a GARegister5
                    ' ID, and a Boolean flag. Some objects are listed twice, once for each of two
                    ' referencing columns.
                    Dim settings(,) As Object = { _
                        {"CADocRow", "IDRECEIVERGAREGISTER5", True}, _
                        {"CADocRow", "IDSENDERGAREGISTER5", True}, _
                        {"GRArtCompletion", "IDGAREGISTER5", True}, _
                        {"GRArtCompletionRow", "IDGAREGISTER5", True}, _
                        {"GARegister5CatRel", "IDGAREGISTER5", False}, _
                        {"GDDraftRow", "IDGAREGISTER5", True}, _
                        {"GUDocumentRow", "IDGAREGISTER5", True}, _
                        {"GDocument", "IDGAREGISTER5", True}, _
                        {"BBookingRow", "IDD_GAREGISTER5", True}, _
                        {"BBookingRow", "IDC_GAREGISTER5", True}, _
                        {"BDBookingORow", "IDD_GAREGISTER5", True}, _
                        {"BDBookingORow", "IDC_GAREGISTER5", True}, _
                        {"BTBookingRow", "IDD_GAREGISTER5", False}, _
                        {"BTBookingRow", "IDC_GAREGISTER5", False}, _
                        {"BPBookingRow", "IDC_GAREGISTER5", False}, _
                        {"BPBookingRow", "IDD_GAREGISTER5", False}, _
                        {"BQClosingRelation", "IDGAREGISTER5", True}, _
                        {"BQClosingRelationRow", "IDGAREGISTER5", True}, _
                        {"BPBalanceRow", "IDGAREGISTER5", False}, _
                        {"BPDaybookRow", "IDD_GAREGISTER5", False}, _
                        {"BPDaybookRow", "IDC_GAREGISTER5", False}, _
                        {"BPFlowRow", "IDGAREGISTER5", False}, _
                        {"BPGLedgerRow", "IDGAREGISTER5", False}, _
                        {"BPGLedgerRow", "IDCORRESPGAREGISTER5", False}, _
                        {"VDVoucherAddEntry", "IDD_GAREGISTER5", True}, _
                        {"VDVoucherAddEntry", "IDC_GAREGISTER5", True}, _
                        {"VDVoucherRow", "IDGAREGISTER5", True}, _
                        {"PDInvoiceRow", "IDGAREGISTER5", True}, _
                        {"PDOrderRow", "IDGAREGISTER5", True}, _
                        {"SDInvoiceRow", "IDGAREGISTER5", True}, _
                        {"SDOrderRow", "IDGAREGISTER5", True}, _
                        {"SDSupplyRow", "IDGAREGISTER5", True}, _
                        {"GDContract", "IDGAREGISTER5", True}, _
                        {"GDContractRow", "IDGAREGISTER5", True}, _
                        {"GPCReportRow", "IDGAREGISTER5", False}, _
                        {"DDStoreDRow", "IDGAREGISTER5", True}, _
                        {"WRPayAccount", "IDGAREGISTER5", True}, _
                        {"WRPayHoldback", "IDGAREGISTER5", True}, _
                        {"WRPerson", "IDGAREGISTER5", True}, _
                        {"WRPersonAccount", "IDGAREGISTER5", True}, _
                        {"WRPersonHoldback", "IDGAREGISTER5", True}, _
                        {"WDocumentRow", "IDGAREGISTER5", True}, _
                        {"WQReportRow", "IDGAREGISTER5", False}, _
                        {"WPStatementRow", "IDGAREGISTER5", False}, _
                        {"WPPersonRows", "IDGAREGISTER5", False}, _
                        {"WPPayrollTaxRow", "IDGAREGISTER5", False}, _
                        {"WPReportRow", "IDGAREGISTER5", False}, _
                        {"WRScheduleDoc", "IDGAREGISTER5", True}, _
                        {"WRScheduleRecRow", "IDGAREGISTER5", True}, _
                        {"WRShiftRow", "IDGAREGISTER5", True}}
                        Return settings
                    ' Returns only the wrapper's own text. An error that mData records but this
                    ' class does not copy is not returned here.
                    Case ISAFObjectAttributeEnum.saoErrorDescription
                        Return mErrorDescription
                    ' Modified and locked are reported as False whatever the state of mData.
                    Case ISAFObjectAttributeEnum.saoModified, ISAFObjectAttributeEnum.saoLocked
                        Return False
                    ' A fixed constant, not read from mData.
                    Case ISAFObjectAttributeEnum.saoTransactionID
                        Return 3040
                End Select

                Return mData.Attributes(index)
            End Get
            Set(ByVal Value As Object)
                ' Uses the same object-versus-scalar split as Field. Nothing is intercepted, so
                ' setting saoErrorDescription writes to mData while the getter keeps returning
                ' mErrorDescription.
                If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                    mData.Attributes(index) = Value
                Else
                    mData.let_Attributes(index, Value)
                End If
            End Set
        End Property

    Private Property IsolatedTag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment builds mData. A later assignment replaces mSAFConnect here, but
    ''' mData keeps the connection it was given.
    ''' </summary>
    Private Property IsolatedSAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            If mData Is Nothing Then
                ' Parent is set before SAFConnect, and InitFields runs last, once mData is
                ' connected.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property IsolatedParent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
