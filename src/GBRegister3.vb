' Wraps an inner ISAFObject (mData) as a COM-visible ISAFObject for the GBRegister3 table,
' forwarding most members to it unchanged. On top of that it defines the field schema, checks that
' a current row has a Code, fills codes and clears a flag bit before saving, and rejects
' duplicates. It also adds a merge command and reports fixed index groupings and a table of
' cross-links from other object types. SAFConnect must be set first, because that setter creates
' mData and builds its fields; every other member reads mData. IsValid and Update record failure
' text in mErrorDescription, which the Attributes getter returns for saoErrorDescription. Under
' Option Compare Text, the Code checks and the command-name match in Execute ignore case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None gives COM clients no class interface, so they reach the object through
''' ISAFObject, its default interface. Late-bound clients create it through the ProgId.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ProgId("GBRegister3_NET.GBRegister3")> _
<System.Runtime.InteropServices.ClassInterface( _
	Runtime.InteropServices.ClassInterfaceType.None)> Public Class GBRegister3
    Implements ISAFObject

    ''' <summary>
    ''' The SAFConnect setter assigns this. The first assignment also creates mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' This stays Nothing until SAFConnect is first set. After that it receives nearly every call.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' The wrapper only stores and returns this. mData's own Parent is set to this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the text of the most recent failure from IsValid or Update. Successful calls leave it
    ''' unchanged.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements  ISAFObject.IsValid
        Get
            ' The inner object's own failure is checked first, and its error text is copied so the
            ' saoErrorDescription attribute can report it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                ' A null Code and an empty Code both fail. A Code of only spaces is not equal to
                ' "" and passes. The message joins the translated label "Code" with the translated
                ' "must have a value" text.
                If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                    Return False
                End If
                ' Assigning the property name sets the return value, the same as Return True.
                IsValid = True
            End If
        End Get
    End Property

#Region "Legacy Methods"
    ''' <summary>
    ''' Gets each sub-entry under the "ID" parameter and passes the non-zero IDs, together with the
    ''' whole params set, to AggrRec. Result starts as Nothing and becomes True once any AggrRec
    ''' call succeeds, so the function returns True or Nothing and never False. For example, IDs 5,
    ''' 0 and 7 where only 7 merges give True, and 0 is skipped without a call.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams) As Object
        Dim ID As Integer
        Dim Result As Object = Nothing
        For Each p As ISAFParams In ParamsObject(params, "ID")
            ID = CInt(ParamsValue(p, ""))
            If ID <> 0 Then
                If AggrRec(mData, ID, params) Then
                    Result = True
                End If
            End If
        Next
        ' The audit entry is written whenever the audit level is sfAudEdit, whether or not any record
        ' was merged. It uses the Code of the target record.
        If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
            ' Val reads the leading digits of TargetID, and CLng makes it a whole number, so
            ' "12abc" becomes 12 and plain text becomes 0. ISAFObject_SAFType supplies the table
            ' name, and the recordset is opened read-only.
            Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CLng(Val(ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.srtReadOnly)
            ' If no row matches the target ID, no log entry is written.
            If Not rs.EOF Then
                ' The entry uses the TargetID text from the parameters as the key, a fixed message
                ' built from the type name, and the target row's Code.
                mSAFConnect.WriteLog(LogActionEnum.sloUpdate, ISAFObject_SAFType, ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", rs.Field("Code"), 0)
            End If
            rs = Nothing
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Handles the "AggregateRecords" command itself and sends every other command to mData. Option
    ''' Compare Text makes the name match ignore case. Because params is ByRef, a params set created
    ''' here is returned to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, _
                            Optional ByRef params As ISAFParams = Nothing, _
                            Optional pID As Integer = 0) As Object Implements  ISAFObject.Execute
        ' pID is used only when no params set was passed in. A caller that passes both params and
        ' pID has pID ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' Stores the ID under "ID" with sub-key "1", which is the shape AggregateRecords loops
            ' over. A pID of 0 leaves "ID" empty, so nothing would be merged.
            If (pID <> 0) Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
        End Select
        ' The ID has already been placed in params, so pID goes to the inner object as 0.
        Return mData.Execute(name, params, 0)
    End Function

#Region "Interface representation"
#Region "Init Fields"
    ''' <summary>
    ''' Clears the inner field list and rebuilds it in a fixed order, then sets the base query. It
    ''' is called from the SAFConnect setter only when mData is first created.
    ''' </summary>
    Private Sub InitFields()
        Dim f As ISAFField
        Dim ff As ISAFFields = mData.Fields
        With ff
            .Clear()
            f = .NewField
            With f
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                ' ID is marked as a system field, is left out of copies, and carries a unique
                ' index. It is also the clustered and primary key named under saoGroupings.
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(f)
            f = .NewField
            With f
                ' The field is declared as text, but Update reads and writes it as an integer bit
                ' mask through CInt.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(f)
            f = .NewField
            With f
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .NewField
            With f
                ' Update overwrites this with the current time on every save.
                .Name = "TS"
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(f)
            f = .NewField
            With f
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .NewField
            With f
                .Name = "EXPORTCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(f)
            f = .NewField
            With f
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                ' DXCODE and CODE carry indDunique indexes. These match the unique constraints
                ' listed under saoGroupings, so the two places must change together.
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(f)
            f = .NewField
            With f
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(f)
            f = .NewField
            With f
                ' A linked member collection of GBREGISTER3CATREL rows, filtered by IDGBREGISTER3.
                ' The link property pairs the child's IDGBREGISTER3 column with this record's ID
                ' field.
                .Name = "GBREGISTER3CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GBREGISTER3CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField
                .LinkQuery = "IDGBREGISTER3=<?>"
                With .LinkProperty
                    .Name = "IDGBREGISTER3"
                    .Value = "ID"
                End With
            End With
            .Add(f)
        End With
        ' Selects every column, so columns that are not declared above still come back from the
        ' table.
        mData.Query = "SELECT * FROM GBREGISTER3"
    End Sub

#End Region
    ''' <summary>
    ''' This name is also used as the table name in the AggregateRecords SQL and as the object type
    ''' in the audit check and the log entry.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements  ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GBRegister3"
        End Get
    End Property

#Region "Not Customized Methods"
    ''' <summary>
    ''' Init and the members below it forward to mData and return its result unchanged. They add no
    ''' checks of their own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements  ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements  ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares the current row before saving. It fills a missing DXCode, or copies Code into
    ''' DXCode when the user option is on, stamps TS, clears bit 256 of SYS_FLAGS, and fills a
    ''' missing ExportCode. Only then does it check for duplicates and save.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements  ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")  ' Code passed as argument is ""
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' The expression x And (x Xor 256) always clears bit 256 and keeps every other bit. For x
        ' = 260, x Xor 256 is 4 and 260 And 4 is 4. For x = 4, x Xor 256 is 260 and 4 And 260 is
        ' still 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then mData.Field("ExportCode") = GetDXCode(mData, "")
        ' Runs after the codes are filled, so it checks the values that would be written. An empty
        ' string is the only result treated as no conflict.
        Dim strMessage As String = CheckUniqueFields(mData)
        ' A duplicate code cancels the pending edit and clears saoItemBlocked. The message is stored
        ' on the inner object, and Update returns False without writing.
        If strMessage <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = strMessage
            mErrorDescription = strMessage
            Return False
        End If
        ' The result of the inner save is returned as is.
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements  ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements  ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Passes both the offset and the optional start point to mData. When start is omitted, Nothing
    ''' is passed through.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements  ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements  ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements  ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements  ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements  ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements  ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
                                        Optional ByVal deep As Boolean = False, _
                                        Optional ByVal localQuery As Boolean = False) As Boolean Implements  ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements  ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements  ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' The default rows value of -1 and the other defaults are passed to mData unchanged, so the
    ''' inner object decides what they mean.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements  ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements  ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements  ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads straight from mData. The setter chooses one of three paths, in this order:
    ''' object values, then dotted names, then plain values.
    ''' </summary>
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements  ISAFObject.Field
        Get
            ISAFObject_Item = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string object values are assigned as references, even when the name has a dot.
            ' Strings count as plain values.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                Dim ind As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim obj As ISAFObject = mData.Field(Left(pIndex, ind - 1))
                obj.Field(Mid(pIndex, ind + 1)) = Value
            Else
                ' Plain values, strings included, go through let_Field.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements  ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements  ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements  ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements  ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements  ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements  ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers some attributes itself and asks mData for all the rest. The setter
    ''' forwards every attribute, splitting object values from plain ones the same way as the Field
    ''' setter.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements  ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim links(,) As Object
            Select Case index
                ' Returns a new params set on each call. ID is both the clustered and the primary
                ' key, and there are two single-column unique constraints, on DXCODE and on CODE.
                Case ISAFObjectAttributeEnum.saoGroupings
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "U_GBRegister3_DXCODE", "Unique") = True
                    ParamsValue(params, "U_GBRegister3_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_GBRegister3_CODE", "Unique") = True
                    ParamsValue(params, "U_GBRegister3_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' The upper bounds are inclusive, so the array holds 43 rows of three columns
                    ' each: the object type, the column in that type that refers to this record's
                    ' ID, and a Boolean flag. A new row needs the first bound raised. BPGLedgerRow
                    ' appears twice, once for each of its two referring columns.
                    ReDim links(42, 2)
                    links(0, 0) = "CADocRow"
                    links(0, 1) = "IDRECEIVERGBREGISTER3"
                    links(0, 2) = True
                    links(1, 0) = "CADocRow"
                    links(1, 1) = "IDSENDERGBREGISTER3"
                    links(1, 2) = True
                    links(2, 0) = "GRArtCompletionRow"
                    links(2, 1) = "IDGBREGISTER3"
                    links(2, 2) = True
                    links(3, 0) = "GRArtCompletion"
                    links(3, 1) = "IDGBREGISTER3"
                    links(3, 2) = True
                    links(4, 0) = "GBRegister3CatRel"
                    links(4, 1) = "IDGBREGISTER3"
                    links(4, 2) = False
                    links(5, 0) = "GDDraftRow"
                    links(5, 1) = "IDGBREGISTER3"
                    links(5, 2) = True
                    links(6, 0) = "GUDocumentRow"
                    links(6, 1) = "IDGBREGISTER3"
                    links(6, 2) = True
                    links(7, 0) = "GDocument"
                    links(7, 1) = "IDGBREGISTER3"
                    links(7, 2) = True
                    links(8, 0) = "BBookingRow"
                    links(8, 1) = "IDGBREGISTER3"
                    links(8, 2) = True
                    links(9, 0) = "BDBookingORow"
                    links(9, 1) = "IDGBREGISTER3"
                    links(9, 2) = True
                    links(10, 0) = "BTBookingRow"
                    links(10, 1) = "IDGBREGISTER3"
                    links(10, 2) = False
                    links(11, 0) = "BPBookingRow"
                    links(11, 1) = "IDGBREGISTER3"
                    links(11, 2) = False
                    links(12, 0) = "BQClosingRelationRow"
                    links(12, 1) = "IDGBREGISTER3"
                    links(12, 2) = True
                    links(13, 0) = "BPBalanceRow"
                    links(13, 1) = "IDGBREGISTER3"
                    links(13, 2) = False
                    links(14, 0) = "BPDaybookRow"
                    links(14, 1) = "IDGBREGISTER3"
                    links(14, 2) = False
                    links(15, 0) = "BPFlowRow"
                    links(15, 1) = "IDGBREGISTER3"
                    links(15, 2) = False
                    links(16, 0) = "BPGLedgerRow"
                    links(16, 1) = "IDGBREGISTER3"
                    links(16, 2) = False
                    links(17, 0) = "BPGLedgerRow"
                    links(17, 1) = "IDCORRESPGBREGISTER3"
                    links(17, 2) = False
                    links(18, 0) = "VDVoucherRow"
                    links(18, 1) = "IDGBREGISTER3"
                    links(18, 2) = True
                    links(19, 0) = "VDVoucherAddEntry"
                    links(19, 1) = "IDGBREGISTER3"
                    links(19, 2) = True
                    links(20, 0) = "PDInvoiceRow"
                    links(20, 1) = "IDGBREGISTER3"
                    links(20, 2) = True
                    links(21, 0) = "PDOrderRow"
                    links(21, 1) = "IDGBREGISTER3"
                    links(21, 2) = True
                    links(22, 0) = "SDInvoiceRow"
                    links(22, 1) = "IDGBREGISTER3"
                    links(22, 2) = True
                    links(23, 0) = "SDOrderRow"
                    links(23, 1) = "IDGBREGISTER3"
                    links(23, 2) = True
                    links(24, 0) = "SDSupplyRow"
                    links(24, 1) = "IDGBREGISTER3"
                    links(24, 2) = True
                    links(25, 0) = "GDContract"
                    links(25, 1) = "IDGBREGISTER3"
                    links(25, 2) = True
                    links(26, 0) = "GDContractRow"
                    links(26, 1) = "IDGBREGISTER3"
                    links(26, 2) = True
                    links(27, 0) = "GPCReportRow"
                    links(27, 1) = "IDGBREGISTER3"
                    links(27, 2) = False
                    links(28, 0) = "DDStoreDRow"
                    links(28, 1) = "IDGBREGISTER3"
                    links(28, 2) = True
                    links(29, 0) = "WRPayAccount"
                    links(29, 1) = "IDGBREGISTER3"
                    links(29, 2) = True
                    links(30, 0) = "WRPayHoldback"
                    links(30, 1) = "IDGBREGISTER3"
                    links(30, 2) = True
                    links(31, 0) = "WRPerson"
                    links(31, 1) = "IDGBREGISTER3"
                    links(31, 2) = True
                    links(32, 0) = "WRPersonAccount"
                    links(32, 1) = "IDGBREGISTER3"
                    links(32, 2) = True
                    links(33, 0) = "WRPersonHoldback"
                    links(33, 1) = "IDGBREGISTER3"
                    links(33, 2) = True
                    links(34, 0) = "WDocumentRow"
                    links(34, 1) = "IDGBREGISTER3"
                    links(34, 2) = True
                    links(35, 0) = "WQReportRow"
                    links(35, 1) = "IDGBREGISTER3"
                    links(35, 2) = False
                    links(36, 0) = "WPStatementRow"
                    links(36, 1) = "IDGBREGISTER3"
                    links(36, 2) = False
                    links(37, 0) = "WPPersonRows"
                    links(37, 1) = "IDGBREGISTER3"
                    links(37, 2) = False
                    links(38, 0) = "WPPayrollTaxRow"
                    links(38, 1) = "IDGBREGISTER3"
                    links(38, 2) = False
                    links(39, 0) = "WPReportRow"
                    links(39, 1) = "IDGBREGISTER3"
                    links(39, 2) = False
                    links(40, 0) = "WRScheduleDoc"
                    links(40, 1) = "IDGBREGISTER3"
                    links(40, 2) = True
                    links(41, 0) = "WRScheduleRecRow"
                    links(41, 1) = "IDGBREGISTER3"
                    links(41, 2) = True
                    links(42, 0) = "WRShiftRow"
                    links(42, 1) = "IDGBREGISTER3"
                    links(42, 2) = True
                    ISAFObject_Attributes = links
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' This returns the text saved by IsValid or Update, not the inner object's
                    ' own.
                    ISAFObject_Attributes = mErrorDescription
                ' These two attributes are always False here, whatever the inner object's state.
                Case ISAFObjectAttributeEnum.saoModified
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saoLocked
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ' A fixed value that does not depend on any state.
                    ISAFObject_Attributes = 3049
                Case Else
                    ' Every attribute not handled above, including saoItemBlocked and
                    ' saoCrossObjectIndex, is read from mData.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Non-string object values go to the property assignment, and strings and other plain
            ' values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
#End Region
#End Region

#Region "Class not customized properties"
    ''' <summary>
    ''' Tag is stored on the inner object, so the wrapper and mData share one value.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements  ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the connection is what starts the object. The first assignment creates mData from
    ''' the connection, gives it this wrapper as its parent and the same connection, and builds its
    ''' fields.
    ''' </summary>
    Private Property ISAFObject_SAFconnect() As ISAFConnect Implements  ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Later assignments replace only mSAFConnect. mData keeps the connection it received
            ' the first time.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is kept only in mParent and is not passed on to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements  ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region
#End Region
End Class
