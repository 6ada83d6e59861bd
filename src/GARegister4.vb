' Exposes one register table to COM as a framework business object that wraps a generic inner
' object and passes most calls straight to it. Setting SAFConnect first creates that inner object
' and defines the table's fields and query, so every other member depends on that call having been
' made. The class adds its own rules on top: a required Code in IsValid, filling in codes and
' stamps before Update, record merging with an audit log entry, and fixed answers for index
' groupings, cross links and several attributes. Errors from validation or a failed unique check
' are kept in one field and returned through the error-description attribute.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ComVisible(True)>
<ProgId("GARegister4_NET.GARegister4")>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class GARegister4
    Implements ISAFObject
    ''' <summary>
    ''' Connection passed in through SAFConnect. It provides the inner object, translation, user
    ''' options, audit checks and logging, and it can be replaced later without rebuilding mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Generic inner object created by the connection. It holds the recordset and field
    ''' definitions, and nearly every interface member here forwards to it, so it must exist before
    ''' any of them is called.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent. The inner object's own Parent is set to this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned for saoErrorDescription. IsValid and a failed Update fill it.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Reports failure for the first of three checks that fails, in this order: the inner object's
    ''' state, an empty recordset, then an empty Code.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' A framework-level failure takes precedence, and its message is copied so that
            ' saoErrorDescription returns it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If
            ' With no current record there is no Code to check, so an empty or exhausted recordset
            ' counts as valid.
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If
            ' Null and empty Code are both rejected. The message is the translated field label
            ' followed by the translated must-have-a-value text.
            If IsDBNull(mData.Field("Code")) OrElse (CStr(mData.Field("Code")) = "") Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                Return False
            End If
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Merges records through AggrRec once for each nonzero ID listed under the "ID" parameter
    ''' branch. It returns True if at least one merge reported success; otherwise result is never
    ''' assigned and the function returns Nothing. For example, IDs 5, 0 and 7 give merges for 5 and
    ''' 7 only, and the result is True if either succeeds.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As SAFParamsTypeLib.ISAFParams)
        Dim result As Object, targetId As Integer
        Dim p As SAFParamsTypeLib.ISAFParams
        ' Each child of the "ID" branch holds one ID as its own unnamed value, which is why the
        ' next line reads it with an empty key.
        For Each p In SAFServFunctions.ParamsObject(params, "ID")
            targetId = SAFServFunctions.ParamsValue(p, "")
            If targetId <> 0 Then
                If SAFServFunctions.AggrRec(mData, targetId, params) Then result = True
            End If
        Next

        ' The audit entry is written whenever the audit level returned is sfAudEdit, whether or not
        ' any merge above succeeded. It is written only if the TargetID row still exists.
        If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
            ' TargetID is turned into text, parsed with Val and converted to Long before it goes
            ' into the query. Val reads only the leading number, so "42" gives 42 and text with no
            ' leading digits gives 0.
            Dim tObj As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CLng(Val(CStr(SAFServFunctions.ParamsValue(params, "TargetID")))), "", "", "", SAFRecordSetType.srtReadOnly)
            If Not tObj.EOF Then
                ' The log entry is filed under the raw TargetID value and carries that row's Code
                ' as its detail text.
                mSAFConnect.WriteLog(LogActionEnum.sloUpdate, Me.SAFType, SAFServFunctions.ParamsValue(params, "TargetID"), Me.SAFType & " Aggregated/Updated", tObj.Field("Code"), 0)
            End If
            tObj = Nothing
        End If

        AggregateRecords = result
    End Function

    ''' <summary>
    ''' Creates params when the caller passes none, so pID alone is enough to aggregate one record.
    ''' For example, Execute("AggregateRecords", Nothing, 42) stores 42 under ID/1, and
    ''' AggregateRecords then finds exactly one ID. Any other name is forwarded to the inner object
    ''' with a pID of 0, because the ID is already inside params.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A pID of 0 leaves params empty, so AggregateRecords reached this way merges nothing.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the field list from scratch and then sets the base query. It runs only once, when
    ''' SAFConnect first creates mData.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim f As ISAFField
            f = .newField()
            With f
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' ID is the unique key. The saoGroupings attribute also names it as the clustered
                ' and primary index.
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                ' SYS_FLAGS is stored as text, but Update reads it with CInt and writes it back as
                ' an integer.
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                ' RECORD_STATE holds one read-only character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "TS"
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                ' NAME, EXPORTCODE, DXCODE and CODE are all 127-character, system-defined,
                ' read-only text fields.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "EXPORTCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                ' DXCODE and CODE use the same index type, which matches the two unique indexes
                ' that saoGroupings reports for them.
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(f)
            f = .newField()
            With f
                .Name = "GAREGISTER4CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GAREGISTER4CATREL"
                ' Links to the GAREGISTER4CATREL object as a member collection. The <?> in
                ' LinkQuery is filled from the property below, which binds that object's
                ' IDGAREGISTER4 column to this record's ID.
                .LinkAttributes = LinkAttributeEnum.safLinkToMember + LinkAttributeEnum.safLinkedField
                .LinkQuery = "IDGAREGISTER4=<?>"
                With .LinkProperty
                    .Name = "IDGAREGISTER4"
                    .Value = "ID"
                End With
            End With
            .Add(f)

        End With

        ' Base query over the whole table. Order, Filter and Query set later through the interface
        ' go straight to mData.
        mData.Query = "SELECT * FROM GAREGISTER4"
    End Sub
    ''' <summary>
    ''' Also used as the table name in the AggregateRecords query and as the object name in its
    ''' audit check and log entry.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "GARegister4"
        End Get
    End Property
    ''' <summary>
    ''' The structural and navigation members from here down add no logic of their own. Their
    ''' results and side effects are exactly those of mData.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function
    ''' <summary>
    ''' Fills derived values, then checks uniqueness before the inner Update runs. A conflict
    ''' cancels the pending edit instead of saving it.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated. A DXCode that is already set is overwritten with Code only
        ' when the UpdateRegisterXML user option is on; otherwise it is kept.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' Clears only the bit with value 256: x And (x Xor 256) keeps every other bit. For
        ' example, 300 becomes 300 And 44 = 44, and 44 stays 44 And 300 = 44.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' ExportCode is filled only when it is empty, and never overwritten on later saves.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = SAFServFunctions.GetDXCode(mData, "")
        End If
        ' An empty string means no unique-field conflict. Any other text is the message to report.
        Dim uniqueError As String = SAFServFunctions.CheckUniqueFields(mData)
        If uniqueError <> "" Then
            ' The edit is cancelled before the blocked flag and the error are set, so those
            ' attribute writes are not undone by the cancel.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            ' This writes the message to mData and to mErrorDescription, which reading
            ' saoErrorDescription through this object returns.
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = uniqueError
            mErrorDescription = uniqueError
            ISAFObject_Update = False
        Else
            ISAFObject_Update = mData.Update
        End If
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function
    ''' <summary>
    ''' The start argument is passed through as given, including Nothing.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ' Count comes from the inner recordset, so it follows the current Query and Filter.
            ISAFObject_Count = mData.Count
        End Get
    End Property
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
                                        Optional ByVal deep As Boolean = False, _
                                        Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three options are forwarded unchanged, so their defaults here decide what a bare
        ' Requery call does.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, _
                                        Optional ByVal start As Object = Nothing, _
                                        Optional ByVal fields As Object = Nothing, _
                                        Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    ''' <summary>
    ''' Reads go straight to mData. Writes are sent either as an object assignment or as a plain
    ''' value, as decided below.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings go through property Set. Plain values and
            ' strings go through let_Field, which mirrors the COM split between Set and Let, since
            ' a .NET String is a reference but counts as a plain value.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name such as "A.B" writes field B of the object held in field A, after
                ' saoCrossObjectIndex is set. The name is split at the first dot only, so
                ' "A.B.C" passes "B.C" on to A.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                    Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' Field A must hold an ISAFObject, because its value is assigned straight to
                    ' that type before the rest of the name is written.
                    Dim o As ISAFObject = mData.Field(Left(pIndex, p - 1))
                    o.Field(Mid(pIndex, p + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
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
    ''' Four attributes get answers fixed by this class, and the error description comes from the
    ''' local field. Every other index is read from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saoGroupings
                    ' A new parameter set is built on every read, so callers may change the result
                    ' without affecting later reads.
                    Dim params As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ' Each unique index is a named branch holding a Unique flag and its column
                    ' under Field_1. The index names join the type name with the column name.
                    SAFServFunctions.ParamsValue(params, "U_GARegister4_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GARegister4_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_GARegister4_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GARegister4_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' Bounds of 49 and 2 give 50 rows of three columns. Each row holds an object
                    ' name, the column in that object that refers to this record's ID, and a
                    ' Boolean flag. Some objects appear twice because they have two such columns.
                    Dim t = New Object(49, 2) {}
                    t(0, 0) = "CADocRow"
                    t(0, 1) = "IDRECEIVERGAREGISTER4"
                    t(0, 2) = True
                    t(1, 0) = "CADocRow"
                    t(1, 1) = "IDSENDERGAREGISTER4"
                    t(1, 2) = True
                    t(2, 0) = "GRArtCompletion"
                    t(2, 1) = "IDGAREGISTER4"
                    t(2, 2) = True
                    t(3, 0) = "GRArtCompletionRow"
                    t(3, 1) = "IDGAREGISTER4"
                    t(3, 2) = True
                    t(4, 0) = "GARegister4CatRel"
                    t(4, 1) = "IDGAREGISTER4"
                    t(4, 2) = False
                    t(5, 0) = "GDDraftRow"
                    t(5, 1) = "IDGAREGISTER4"
                    t(5, 2) = True
                    t(6, 0) = "GUDocumentRow"
                    t(6, 1) = "IDGAREGISTER4"
                    t(6, 2) = True
                    t(7, 0) = "GDocument"
                    t(7, 1) = "IDGAREGISTER4"
                    t(7, 2) = True
                    t(8, 0) = "BBookingRow"
                    t(8, 1) = "IDD_GAREGISTER4"
                    t(8, 2) = True
                    t(9, 0) = "BBookingRow"
                    t(9, 1) = "IDC_GAREGISTER4"
                    t(9, 2) = True
                    t(10, 0) = "BDBookingORow"
                    t(10, 1) = "IDD_GAREGISTER4"
                    t(10, 2) = True
                    t(11, 0) = "BDBookingORow"
                    t(11, 1) = "IDC_GAREGISTER4"
                    t(11, 2) = True
                    t(12, 0) = "BTBookingRow"
                    t(12, 1) = "IDD_GAREGISTER4"
                    t(12, 2) = False
                    t(13, 0) = "BTBookingRow"
                    t(13, 1) = "IDC_GAREGISTER4"
                    t(13, 2) = False
                    t(14, 0) = "BPBookingRow"
                    t(14, 1) = "IDD_GAREGISTER4"
                    t(14, 2) = False
                    t(15, 0) = "BPBookingRow"
                    t(15, 1) = "IDC_GAREGISTER4"
                    t(15, 2) = False
                    t(16, 0) = "BQClosingRelation"
                    t(16, 1) = "IDGAREGISTER4"
                    t(16, 2) = True
                    t(17, 0) = "BQClosingRelationRow"
                    t(17, 1) = "IDGAREGISTER4"
                    t(17, 2) = True
                    t(18, 0) = "BPBalanceRow"
                    t(18, 1) = "IDGAREGISTER4"
                    t(18, 2) = False
                    t(19, 0) = "BPDaybookRow"
                    t(19, 1) = "IDD_GAREGISTER4"
                    t(19, 2) = False
                    t(20, 0) = "BPDaybookRow"
                    t(20, 1) = "IDC_GAREGISTER4"
                    t(20, 2) = False
                    t(21, 0) = "BPFlowRow"
                    t(21, 1) = "IDGAREGISTER4"
                    t(21, 2) = False
                    t(22, 0) = "BPGLedgerRow"
                    t(22, 1) = "IDGAREGISTER4"
                    t(22, 2) = False
                    t(23, 0) = "BPGLedgerRow"
                    t(23, 1) = "IDCORRESPGAREGISTER4"
                    t(23, 2) = False
                    t(24, 0) = "VDVoucherAddEntry"
                    t(24, 1) = "IDD_GAREGISTER4"
                    t(24, 2) = True
                    t(25, 0) = "VDVoucherAddEntry"
                    t(25, 1) = "IDC_GAREGISTER4"
                    t(25, 2) = True
                    t(26, 0) = "VDVoucherRow"
                    t(26, 1) = "IDGAREGISTER4"
                    t(26, 2) = True
                    t(27, 0) = "PDInvoiceRow"
                    t(27, 1) = "IDGAREGISTER4"
                    t(27, 2) = True
                    t(28, 0) = "PDOrderRow"
                    t(28, 1) = "IDGAREGISTER4"
                    t(28, 2) = True
                    t(29, 0) = "SDInvoiceRow"
                    t(29, 1) = "IDGAREGISTER4"
                    t(29, 2) = True
                    t(30, 0) = "SDOrderRow"
                    t(30, 1) = "IDGAREGISTER4"
                    t(30, 2) = True
                    t(31, 0) = "SDSupplyRow"
                    t(31, 1) = "IDGAREGISTER4"
                    t(31, 2) = True
                    t(32, 0) = "GDContract"
                    t(32, 1) = "IDGAREGISTER4"
                    t(32, 2) = True
                    t(33, 0) = "GDContractRow"
                    t(33, 1) = "IDGAREGISTER4"
                    t(33, 2) = True
                    t(34, 0) = "GPCReportRow"
                    t(34, 1) = "IDGAREGISTER4"
                    t(34, 2) = False
                    t(35, 0) = "DDStoreDRow"
                    t(35, 1) = "IDGAREGISTER4"
                    t(35, 2) = True
                    t(36, 0) = "WRPayAccount"
                    t(36, 1) = "IDGAREGISTER4"
                    t(36, 2) = True
                    t(37, 0) = "WRPayHoldback"
                    t(37, 1) = "IDGAREGISTER4"
                    t(37, 2) = True
                    t(38, 0) = "WRPerson"
                    t(38, 1) = "IDGAREGISTER4"
                    t(38, 2) = True
                    t(39, 0) = "WRPersonAccount"
                    t(39, 1) = "IDGAREGISTER4"
                    t(39, 2) = True
                    t(40, 0) = "WRPersonHoldback"
                    t(40, 1) = "IDGAREGISTER4"
                    t(40, 2) = True
                    t(41, 0) = "WDocumentRow"
                    t(41, 1) = "IDGAREGISTER4"
                    t(41, 2) = True
                    t(42, 0) = "WQReportRow"
                    t(42, 1) = "IDGAREGISTER4"
                    t(42, 2) = False
                    t(43, 0) = "WPStatementRow"
                    t(43, 1) = "IDGAREGISTER4"
                    t(43, 2) = False
                    t(44, 0) = "WPPersonRows"
                    t(44, 1) = "IDGAREGISTER4"
                    t(44, 2) = False
                    t(45, 0) = "WPPayrollTaxRow"
                    t(45, 1) = "IDGAREGISTER4"
                    t(45, 2) = False
                    t(46, 0) = "WPReportRow"
                    t(46, 1) = "IDGAREGISTER4"
                    t(46, 2) = False
                    t(47, 0) = "WRScheduleDoc"
                    t(47, 1) = "IDGAREGISTER4"
                    t(47, 2) = True
                    t(48, 0) = "WRScheduleRecRow"
                    t(48, 1) = "IDGAREGISTER4"
                    t(48, 2) = True
                    t(49, 0) = "WRShiftRow"
                    t(49, 1) = "IDGAREGISTER4"
                    t(49, 2) = True
                    ISAFObject_Attributes = t
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                ' Modified and Locked are always reported as False, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.saoModified
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saoLocked
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ' Fixed value returned for every record and every call.
                    ISAFObject_Attributes = 3038
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Uses the same Set or Let split as the Field setter, so string values reach the inner
            ' object through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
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
    ''' <summary>
    ''' The first assignment creates mData, makes this wrapper its parent, hands it the connection
    ''' and defines the fields. Later assignments replace only mSAFConnect, so mData keeps the
    ''' connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is set before the connection and before InitFields, so the inner object
                ' refers back to this wrapper while its fields are being built.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                'init here fields of specific object
                InitFields()
            End If
        End Set
    End Property
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' The value is only stored and handed back by the getter. It is not passed on to
            ' mData.
            mParent = Value
        End Set
    End Property

End Class
