' Wraps a generic record object taken from the connection and exposes it over COM as one register
' table, with its own columns, index groupings and cross links to other tables. SAFConnect must be
' set first: that creates the inner object, points its Parent back at this wrapper and builds the
' field list, and every other member reads from or forwards to that inner object. Most navigation
' and property members pass straight through. Validation, saving, attribute queries and the
' AggregateRecords command add checks or fixed answers of their own. Error text from validation
' and saving is kept in one field and read back through the saoErrorDescription attribute.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only the
''' ISAFObject members, so public members such as AggregateRecords are reached from COM through
''' Execute.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("GARegister3_NET.GARegister3"), ComDefaultInterface(GetType(ISAFObject))>
Public Class GARegister3
    Implements ISAFObject 'CR 8447
    ''' <summary>
    ''' Set through the SAFConnect property and also used for translations, parameter sets, audit
    ''' checks and log entries.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner record object that holds the data and does the real work. It stays Nothing until
    ''' SAFConnect is set, so any other member called before then fails on a null reference.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not handed on to mData.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text left by IsValid or by an Update rejected for uniqueness.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks the inner object first and copies its error text when it fails. Otherwise the current
    ''' row needs a Code that is neither null nor empty.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                IsValid = False
            ElseIf mData.EOF() Then
                IsValid = True
            ElseIf IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message joins the translated field name and the translated error text with
                ' no separator between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                IsValid = False
            Else
                IsValid = True
            End If
            Return IsValid
        End Get
    End Property

    ''' <summary>
    ''' For each entry under the "ID" key of params, calls AggrRec with the inner object, that ID
    ''' and the full params. An entry whose value is 0 is skipped, because If I_ID treats 0 as
    ''' False. After the loop a log entry for the target record may be written, whether or not any
    ''' AggrRec call succeeded.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams)
        Dim result As Object
        Dim param As ISAFParams
        Dim I_ID As Integer
        Dim aObj As ISAFObject

        For Each param In ParamsObject(params, "ID")
            I_ID = ParamsValue(param, "")
            If I_ID Then
                If AggrRec(mData, I_ID, params) Then
                    result = True
                End If
            End If
        Next

        With mSAFConnect
            ' The log entry is written only when GetAudit answers with sfAudEdit for this table.
            If .GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
                ' TargetID goes through Val before CInt, so a value such as "42abc" becomes 42 and
                ' a non-numeric value becomes 0, and the SQL text always gets a number. A target
                ' ID with no matching row leaves aObj at EOF, so nothing is logged.
                aObj = .Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CInt(Val(CStr(ParamsValue(params, "TargetID")))), "", "", "", SAFRecordSetType.srtReadOnly)
                If Not aObj.EOF Then
                    ' The log stores the TargetID value as passed, plus the target row's Code.
                    .WriteLog(LogActionEnum.sloUpdate, ISAFObject_SAFType, ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", aObj.Field("Code"), 0)
                End If
                aObj = Nothing
            End If
        End With
        ' This is True if at least one AggrRec call succeeded. Otherwise result was never assigned
        ' and the result is Nothing, not False.
        AggregateRecords = result
    End Function

    ''' <summary>
    ''' Handles AggregateRecords itself and forwards every other command name to the inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When no params are passed, a fresh set is created so the callee always receives one.
        ' Because params is ByRef, the caller's variable receives it as well.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The ID is stored as child "1" under "ID", which is the shape AggregateRecords loops
            ' over.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ' pID is not forwarded. It is only used above when params was Nothing, so a
                ' nonzero pID passed along with caller-supplied params has no effect.
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Builds the column list of the inner object, then sets its base query. It is called only from
    ''' the SAFConnect setter, when that setter first creates mData.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            'ID
            .Clear()
            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' ID has a unique index at field level, and saoGroupings also makes it the primary
                ' and clustered key.
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(fld)
            'Flags
            fld = .newField
            With fld
                ' SYS_FLAGS is declared as text, but Update converts it with CInt and clears its
                ' 256 bit, so it is expected to hold a number.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)
            'Record State
            fld = .newField
            With fld
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)
            'Time Stamp
            fld = .newField
            With fld
                .Name = "TS"
                ' Update overwrites TS with Now on every save.
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)
            'Fields
            fld = .newField
            ' NAME, EXPORTCODE, DXCODE and CODE are all 127-character read-only columns. Update
            ' fills EXPORTCODE and DXCODE when they are blank.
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
                .Name = "EXPORTCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True 'CR 30640
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                ' CODE and DXCODE are the only fields that also get unique indexes in
                ' saoGroupings. NAME and EXPORTCODE rely only on this field attribute.
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(fld)
            'Link Fields
            fld = .newField
            With fld
                ' Object-typed link field. LinkProperty pairs the linked column IDGAREGISTER3 with
                ' this object's ID field, and LinkQuery filters the linked rows on that column.
                ' The Field setter reaches this object through dotted names.
                .Name = "GAREGISTER3CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GAREGISTER3CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField
                .LinkQuery = "IDGAREGISTER3=<?>"
                With .LinkProperty
                    .Name = "IDGAREGISTER3"
                    .Value = "ID"
                End With
            End With
                .Add(fld)
        End With ' Fields
        mData.Query = "SELECT * FROM GAREGISTER3"
    End Sub

    ''' <summary>
    ''' The same string is used as the table name in the SQL built by AggregateRecords and as the
    ''' object name in its log entry.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GARegister3"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Fills in missing codes, stamps the time, clears a flag bit and checks uniqueness before
    ''' saving. A failed check cancels the pending edit and returns False without calling
    ''' mData.Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' A blank DXCode is generated by GetDXCode. A DXCode that is already present is
        ' overwritten from Code only when the user option UpdateRegisterXML is on.
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then 'CR 22792
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' x And (x Xor 256) clears the 256 bit and keeps every other bit. For example, 257 gives
        ' 257 And 1 = 1, and 1 gives 1 And 257 = 1.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)
        If IsDBNull(mData.Field("ExportCode")) OrElse mData.Field("ExportCode") = "" Then mData.Field("ExportCode") = GetDXCode(mData, "")
        Dim UniqueCheck As String
        ' This runs after the codes are filled in, so generated DXCode and ExportCode values are
        ' part of the check. A non-empty result is the error text.
        UniqueCheck = CheckUniqueFields(mData)
        If UniqueCheck <> "" Then
            ' Cancelling discards the pending changes, including the TS and flag values set above,
            ' before the error is recorded.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            ' The error text goes both to mData's attribute and to mErrorDescription, and
            ' mErrorDescription is what this wrapper returns for saoErrorDescription.
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = UniqueCheck
            mErrorDescription = UniqueCheck
            ISAFObject_Update = False
            Exit Function
        End If
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Update also calls this to drop an edit that fails the uniqueness check.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Navigation, counting, search and structure members from here on forward their arguments
    ''' unchanged to mData.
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
            ISAFObject_Count = mData.Count
        End Get
    End Property


    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always come from mData. Writes are routed by the kind of value and by whether the name
    ''' contains a dot.
    ''' </summary>
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Item = mData.Field(pIndex) 'Field default property
        End Get
        Set(ByVal Value As Object)
            ' Reference values other than strings go straight to mData, even when the name
            ' contains a dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                    mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then 'If pIndex is a link field....
                ' Set before the linked object is touched.
                mData.Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex) = True
                Dim R As Integer
                Dim aObj As ISAFObject
                ' A name such as "GAREGISTER3CATREL.NAME" splits at its first dot: R = 18, the
                ' left 17 characters name the link field on mData, and the text from position 19,
                ' "NAME", is set on the linked object. Any later dots stay inside the inner name.
                R = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The field named before the dot must return an ISAFObject, or this assignment
                ' fails.
                aObj = mData.Field(Left(pIndex, R - 1))
                aObj.Field(Mid(pIndex, R + 1)) = Value
            Else
                mData.Field(pIndex) = Value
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

    Private Property ISAFObject_Filter() As String Implements ISAFObject.filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the base query that InitFields assigned.
    ''' </summary>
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
    ''' Answers a few attribute keys itself and forwards all other keys to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds the index definitions: ID as clustered and primary key, plus two named
                ' unique indexes that each list their column as Field_1.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "U_GARegister3_DXCODE", "Unique") = True
                    ParamsValue(params, "U_GARegister3_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_GARegister3_CODE", "Unique") = True
                    ParamsValue(params, "U_GARegister3_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' The array has 50 rows of three columns (indexes 0 to 49 and 0 to 2). Each
                    ' row holds the name of an object that refers to this register, the column in
                    ' it that holds this record's ID, and a Boolean flag. Some objects appear
                    ' twice with different columns. Adding a link means enlarging the first
                    ' dimension and filling in the new row.
                    Dim linkobj(49, 2) As Object
                    linkobj(0, 0) = "CADocRow" : linkobj(0, 1) = "IDRECEIVERGAREGISTER3" : linkobj(0, 2) = True
                    linkobj(1, 0) = "CADocRow" : linkobj(1, 1) = "IDSENDERGAREGISTER3" : linkobj(1, 2) = True 'CR 24461
                    linkobj(2, 0) = "GRArtCompletion" : linkobj(2, 1) = "IDGAREGISTER3" : linkobj(2, 2) = True
                    linkobj(3, 0) = "GRArtCompletionRow" : linkobj(3, 1) = "IDGAREGISTER3" : linkobj(3, 2) = True
                    linkobj(4, 0) = "GARegister3CatRel" : linkobj(4, 1) = "IDGAREGISTER3" : linkobj(4, 2) = False
                    linkobj(5, 0) = "GDDraftRow" : linkobj(5, 1) = "IDGAREGISTER3" : linkobj(5, 2) = True
                    linkobj(6, 0) = "GUDocumentRow" : linkobj(6, 1) = "IDGAREGISTER3" : linkobj(6, 2) = True
                    linkobj(7, 0) = "GDocument" : linkobj(7, 1) = "IDGAREGISTER3" : linkobj(7, 2) = True
                    linkobj(8, 0) = "BBookingRow" : linkobj(8, 1) = "IDD_GAREGISTER3" : linkobj(8, 2) = True
                    linkobj(9, 0) = "BBookingRow" : linkobj(9, 1) = "IDC_GAREGISTER3" : linkobj(9, 2) = True
                    linkobj(10, 0) = "BDBookingORow" : linkobj(10, 1) = "IDD_GAREGISTER3" : linkobj(10, 2) = True
                    linkobj(11, 0) = "BDBookingORow" : linkobj(11, 1) = "IDC_GAREGISTER3" : linkobj(11, 2) = True
                    linkobj(12, 0) = "BTBookingRow" : linkobj(12, 1) = "IDD_GAREGISTER3" : linkobj(12, 2) = False
                    linkobj(13, 0) = "BTBookingRow" : linkobj(13, 1) = "IDC_GAREGISTER3" : linkobj(13, 2) = False
                    linkobj(14, 0) = "BPBookingRow" : linkobj(14, 1) = "IDD_GAREGISTER3" : linkobj(14, 2) = False
                    linkobj(15, 0) = "BPBookingRow" : linkobj(15, 1) = "IDC_GAREGISTER3" : linkobj(15, 2) = False
                    linkobj(16, 0) = "BQClosingRelation" : linkobj(16, 1) = "IDGAREGISTER3" : linkobj(16, 2) = True 'CR 19204
                    linkobj(17, 0) = "BQClosingRelationRow" : linkobj(17, 1) = "IDGAREGISTER3" : linkobj(17, 2) = True 'CR 19204
                    linkobj(18, 0) = "BPBalanceRow" : linkobj(18, 1) = "IDGAREGISTER3" : linkobj(18, 2) = False
                    linkobj(19, 0) = "BPDaybookRow" : linkobj(19, 1) = "IDD_GAREGISTER3" : linkobj(19, 2) = False
                    linkobj(20, 0) = "BPDaybookRow" : linkobj(20, 1) = "IDC_GAREGISTER3" : linkobj(20, 2) = False
                    linkobj(21, 0) = "BPFlowRow" : linkobj(21, 1) = "IDGAREGISTER3" : linkobj(21, 2) = False
                    linkobj(22, 0) = "BPGLedgerRow" : linkobj(22, 1) = "IDGAREGISTER3" : linkobj(22, 2) = False
                    linkobj(23, 0) = "BPGLedgerRow" : linkobj(23, 1) = "IDCORRESPGAREGISTER3" : linkobj(23, 2) = False
                    linkobj(24, 0) = "VDVoucherAddEntry" : linkobj(24, 1) = "IDD_GAREGISTER3" : linkobj(24, 2) = True
                    linkobj(25, 0) = "VDVoucherAddEntry" : linkobj(25, 1) = "IDC_GAREGISTER3" : linkobj(25, 2) = True
                    linkobj(26, 0) = "VDVoucherRow" : linkobj(26, 1) = "IDGAREGISTER3" : linkobj(26, 2) = True
                    linkobj(27, 0) = "PDInvoiceRow" : linkobj(27, 1) = "IDGAREGISTER3" : linkobj(27, 2) = True
                    linkobj(28, 0) = "PDOrderRow" : linkobj(28, 1) = "IDGAREGISTER3" : linkobj(28, 2) = True
                    linkobj(29, 0) = "SDInvoiceRow" : linkobj(29, 1) = "IDGAREGISTER3" : linkobj(29, 2) = True
                    linkobj(30, 0) = "SDOrderRow" : linkobj(30, 1) = "IDGAREGISTER3" : linkobj(30, 2) = True
                    linkobj(31, 0) = "SDSupplyRow" : linkobj(31, 1) = "IDGAREGISTER3" : linkobj(31, 2) = True
                    linkobj(32, 0) = "GDContract" : linkobj(32, 1) = "IDGAREGISTER3" : linkobj(32, 2) = True
                    linkobj(33, 0) = "GDContractRow" : linkobj(33, 1) = "IDGAREGISTER3" : linkobj(33, 2) = True
                    linkobj(34, 0) = "GPCReportRow" : linkobj(34, 1) = "IDGAREGISTER3" : linkobj(34, 2) = False 'CR 44344
                    linkobj(35, 0) = "DDStoreDRow" : linkobj(35, 1) = "IDGAREGISTER3" : linkobj(35, 2) = True
                    linkobj(36, 0) = "WRPayAccount" : linkobj(36, 1) = "IDGAREGISTER3" : linkobj(36, 2) = True
                    linkobj(37, 0) = "WRPayHoldback" : linkobj(37, 1) = "IDGAREGISTER3" : linkobj(37, 2) = True
                    linkobj(38, 0) = "WRPerson" : linkobj(38, 1) = "IDGAREGISTER3" : linkobj(38, 2) = True
                    linkobj(39, 0) = "WRPersonAccount" : linkobj(39, 1) = "IDGAREGISTER3" : linkobj(39, 2) = True 'CR 22016
                    linkobj(40, 0) = "WRPersonHoldback" : linkobj(40, 1) = "IDGAREGISTER3" : linkobj(40, 2) = True 'CR 22016
                    linkobj(41, 0) = "WDocumentRow" : linkobj(41, 1) = "IDGAREGISTER3" : linkobj(41, 2) = True
                    linkobj(42, 0) = "WQReportRow" : linkobj(42, 1) = "IDGAREGISTER3" : linkobj(42, 2) = False
                    linkobj(43, 0) = "WPStatementRow" : linkobj(43, 1) = "IDGAREGISTER3" : linkobj(43, 2) = False
                    linkobj(44, 0) = "WPPersonRows" : linkobj(44, 1) = "IDGAREGISTER3" : linkobj(44, 2) = False
                    linkobj(45, 0) = "WPPayrollTaxRow" : linkobj(45, 1) = "IDGAREGISTER3" : linkobj(45, 2) = False
                    linkobj(46, 0) = "WPReportRow" : linkobj(46, 1) = "IDGAREGISTER3" : linkobj(46, 2) = False 'CR 35200
                    linkobj(47, 0) = "WRScheduleDoc" : linkobj(47, 1) = "IDGAREGISTER3" : linkobj(47, 2) = True
                    linkobj(48, 0) = "WRScheduleRecRow" : linkobj(48, 1) = "IDGAREGISTER3" : linkobj(48, 2) = True
                    linkobj(49, 0) = "WRShiftRow" : linkobj(49, 1) = "IDGAREGISTER3" : linkobj(49, 2) = True 'CR 43201
                    ISAFObject_Attributes = linkobj
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' Returns the message left by the last failed IsValid or Update. A later
                    ' successful check does not clear it.
                    ISAFObject_Attributes = mErrorDescription
                    Exit Property
                Case ISAFObjectAttributeEnum.saoModified
                    ' Always False for this object, whatever mData reports.
                    ISAFObject_Attributes = False
                    Exit Property 'CR 16353
                ' saoLocked is always reported as False and saoTransactionID as a fixed number.
                ' Neither consults mData.
                Case ISAFObjectAttributeEnum.saoLocked
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ISAFObject_Attributes = 3036
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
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
            ' Later assignments replace mSAFConnect but not mData, which keeps the connection it
            ' was first given.
            mSAFConnect = Value

            ' The inner object is built only once, on the first assignment.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and the connection are set on the inner object before InitFields fills
                ' its field list.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                'Fields initialization

                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Only stored here; the inner object's Parent stays set to this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
