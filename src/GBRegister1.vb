' Implements a COM-visible business object for a register table. Its records carry an ID, flags, a
' timestamp, name, export, DX and code values, and a linked collection of category members. The
' class holds a generic engine object obtained from the connection and passes navigation, editing,
' querying and most attributes to it. On top of that it adds its own validation, update
' preparation, a merge command and some fixed attribute answers. SAFConnect must be set first: it
' creates the engine object once, makes this class its parent and defines the field list and base
' query, and every other member assumes that object exists. Option Compare Text makes the string
' comparisons below case-insensitive, including the command names in Execute.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, clients bound to that
''' interface reach the public AggregateRecords only through Execute.
''' </summary>
<ComVisible(True)>
<ProgIdAttribute("GBRegister1_NET.GBRegister1")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class GBRegister1
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter; also used for translation, audit,
    ''' logging, user options and creating parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Engine object that does the storage and navigation work. It is created on the first
    ''' SAFConnect assignment and is Nothing until then, so members called before that have no
    ''' object to work on.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Parent set by callers, kept apart from the engine object's parent, which is always this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text written by IsValid or by a rejected Update. Nothing resets it, so after a
    ''' later success it still holds the old message until another failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Reports whether the current record is acceptable; on failure the reason is left in
    ''' mErrorDescription for the saoErrorDescription attribute.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The engine's own check runs first, and its error text is copied so that callers
            ' reading saoErrorDescription from this object get it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If

            ' With no current record there is nothing to check, so an empty or exhausted set
            ' counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' Code is mandatory: both a database null and an empty string fail. The message joins
            ' the translated field name and the translated must-have-a-value text with no
            ' separator between them.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                Return False
            End If

            ISAFObject_IsValid = True

        End Get
    End Property

    ''' <summary>
    ''' Merges the records named by the ID entries of params into the current engine data via
    ''' AggrRec, then may write a log line for the target. The result is True if at least one merge
    ''' reported success and Nothing otherwise, never False, so callers should test for True.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams) As Object
        AggregateRecords = Nothing

        Dim lngTargetID As Integer
        Dim myTargetData As ISAFObject
        Dim mySAFParams As ISAFParams

        ' Each child entry under ID names one source record. An entry converting to 0 is skipped,
        ' so IDs 12, 0, 15 lead to two AggrRec calls.
        For Each mySAFParams In ServFunctions.SAFServFunctions.ParamsObject(params, "ID")
            lngTargetID = ServFunctions.SAFServFunctions.ParamsValue(mySAFParams, "")

            If lngTargetID = 0 Then
                'Do Nothing
            ElseIf ServFunctions.SAFServFunctions.AggrRec(mData, lngTargetID, params) Then
                ' Once set to True it stays True, even if later merges fail.
                AggregateRecords = True
            End If
        Next

        ' The audit entry is written only when the audit query returns sfAudEdit. It is written
        ' whether or not any merge succeeded.
        If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
            ' The target comes from the TargetID parameter, not from the ID list. Val takes the
            ' leading number of its text, so "15" gives 15 and a non-numeric value gives ID=0.
            myTargetData = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & _
                            " WHERE ID=" & CLng(Val(ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.srtReadOnly)

            ' The log line records the target's Code; if no row is found, nothing is logged.
            If Not myTargetData.EOF Then
                mSAFConnect.WriteLog(LogActionEnum.sloUpdate, ISAFObject_SAFType, ServFunctions.SAFServFunctions.ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", CStr(myTargetData.Field("Code")), 0)
            End If
            myTargetData = Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs a named command: AggregateRecords is handled here, and every other name is passed on to
    ''' the engine object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so when the caller passes nothing, the new parameter object is handed
        ' back to it too. pID is used only here: a nonzero pID becomes the first ID entry, the
        ' same shape AggregateRecords reads. When params is supplied, pID is ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer converts to Boolean, so any nonzero ID, negative ones included, is
            ' stored.
            If pID Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
        End Select
        ' Any pID has already been folded into params, so the engine receives 0.
        ISAFObject_Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the engine's field list from scratch and sets the base query; it is called once,
    ''' from the SAFConnect setter. Field names and index types here must stay in step with the
    ''' saoGroupings answer and with the fields that IsValid and Update read.
    ''' </summary>
    Private Sub InitFields()
        Dim objField As ISAFField

        With mData.Fields
            .Clear()

            ' ID is the unique key, marked system and no-copy; the link field at the end binds
            ' member rows to it.
            objField = .newField()
            With objField
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(objField)

            objField = .newField()
            With objField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(objField)

            objField = .newField()
            With objField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(objField)

            objField = .newField()
            With objField
                ' Timestamp column that Update stamps with the current local time on each save.
                .Name = "TS"
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(objField)

            ' NAME, EXPORTCODE, DXCODE and CODE share the same 127-character, read-only,
            ' system-defined shape. Update fills EXPORTCODE and DXCODE when they are empty.
            objField = .newField()
            With objField
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(objField)

            objField = .newField()
            With objField
                .Name = "EXPORTCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(objField)

            objField = .newField()
            With objField
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                ' The unique index here and on CODE must match the U_GBRegister1_DXCODE and
                ' U_GBRegister1_CODE entries returned for saoGroupings.
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(objField)

            objField = .newField()
            With objField
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(objField)

            ' Object-typed field holding the linked category relation rows. LinkQuery filters
            ' GBREGISTER1CATREL on IDGBREGISTER1, and LinkProperty pairs that member column with
            ' this object's ID field.
            objField = .newField()
            With objField
                .Name = "GBREGISTER1CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GBREGISTER1CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember + LinkAttributeEnum.safLinkedField
                .LinkQuery = "IDGBREGISTER1=<?>"
                With .LinkProperty
                    .Name = "IDGBREGISTER1"
                    .Value = "ID"
                End With
            End With
            .Add(objField)
        End With

        ' Base query covering every row of the table; callers can replace it through the Query
        ' property.
        mData.Query = "SELECT * FROM GBREGISTER1"
    End Sub

    ''' <summary>
    ''' Type name reported to the engine. AggregateRecords also uses it as the table name in its
    ''' SELECT and as the object type for audit and log entries.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GBRegister1"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init

        ISAFObject_Init = mData.Init()

    End Function

    ''' <summary>
    ''' AddNew and the navigation, editing and query members down to the Bookmark property pass
    ''' calls to the engine object unchanged.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    ''' <summary>
    ''' Prepares the current record and saves it. It fills derived codes, stamps the time and clears
    ''' a flag bit, then checks unique fields before handing the save to the engine. A uniqueness
    ''' failure cancels the pending edit and returns False, with the message readable through
    ''' saoErrorDescription.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim strMessage As String

        ' An empty DXCode is generated by GetDXCode. An existing one is overwritten with Code only
        ' when the UpdateRegisterXML user option is on; with the option on, an empty DXCode still
        ' gets the generated value, not Code.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")

        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now

        ' Clears the 256 bit and keeps all others. For flags 260, 260 Xor 256 = 4 and 260 And 4 =
        ' 4; for flags 4, 4 Xor 256 = 260 and 4 And 260 = 4.
        mData.Let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' ExportCode is filled only when empty and is never overwritten here.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        End If

        'Vérifier l'unicité des populations uniques
        strMessage = ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        ' Cancel runs first. Then the engine's blocked flag is cleared and the message is stored
        ' both on the engine and locally, because this class's saoErrorDescription getter reads
        ' only the local copy.
        If strMessage <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
            mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = strMessage
            mErrorDescription = strMessage
            ISAFObject_Update = False
            Exit Function
        End If
        Return mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate

        ISAFObject_CancelUpdate = mData.CancelUpdate

    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete

        ISAFObject_Delete = mData.Delete

    End Function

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

    Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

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
    ''' Get passes straight through; Set chooses among three assignment paths.
    ''' </summary>
    Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings go through the reference assignment. A name containing a
            ' dot is routed to a linked object, and any other value goes through Let_Field.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The cross-object flag is set on the engine before the nested assignment and is
                ' not cleared afterwards.
                mData.Let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                Dim lngPos As Integer
                lngPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The split is at the first dot: for "A.B.C", the field A is cast to ISAFObject
                ' and "B.C" is set on it.
                CType(mData.Field(Left(pIndex, lngPos - 1)), ISAFObject).Field(Mid(pIndex, lngPos + 1)) = value
            Else
                mData.Let_Field(pIndex, value)
            End If
        End Set
    End Property

    Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Property ISAFObject_Query() As String Implements ISAFObject.Query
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

    Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Answers some attributes itself and forwards the rest to the engine.
    ''' </summary>
    Public Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index

                ' Index description: ID is both clustered and primary, and DXCODE and CODE each
                ' get a single-field unique index, matching the index types set in InitFields.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim cParms As ISAFParams
                    cParms = mSAFConnect.Parent.newISAFParams()

                    ServFunctions.SAFServFunctions.ParamsValue(cParms, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(cParms, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(cParms, "U_GBRegister1_DXCODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(cParms, "U_GBRegister1_DXCODE", "Field_1") = "DXCODE"
                    ServFunctions.SAFServFunctions.ParamsValue(cParms, "U_GBRegister1_CODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(cParms, "U_GBRegister1_CODE", "Field_1") = "CODE"

                    Return cParms

                ' Table of other object types that refer to this record. Column 0 is the object
                ' type, column 1 the column holding this record's ID, and column 2 a Boolean per
                ' link. Both bounds are inclusive, giving 43 rows of 3 entries, so adding a link
                ' means raising the first bound. BPGLedgerRow appears twice because it refers to
                ' this record through two columns.
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    Dim varMember(42, 2) As Object
                    varMember(0, 0) = "CADocRow" : varMember(0, 1) = "IDRECEIVERGBREGISTER1" : varMember(0, 2) = True
                    varMember(1, 0) = "CADocRow" : varMember(1, 1) = "IDSENDERGBREGISTER1" : varMember(1, 2) = True
                    varMember(2, 0) = "GRArtCompletionRow" : varMember(2, 1) = "IDGBREGISTER1" : varMember(2, 2) = True
                    varMember(3, 0) = "GRArtCompletion" : varMember(3, 1) = "IDGBREGISTER1" : varMember(3, 2) = True
                    varMember(4, 0) = "GBRegister1CatRel" : varMember(4, 1) = "IDGBREGISTER1" : varMember(4, 2) = False
                    varMember(5, 0) = "GDDraftRow" : varMember(5, 1) = "IDGBREGISTER1" : varMember(5, 2) = True
                    varMember(6, 0) = "GUDocumentRow" : varMember(6, 1) = "IDGBREGISTER1" : varMember(6, 2) = True
                    varMember(7, 0) = "GDocument" : varMember(7, 1) = "IDGBREGISTER1" : varMember(7, 2) = True
                    varMember(8, 0) = "BBookingRow" : varMember(8, 1) = "IDGBREGISTER1" : varMember(8, 2) = True
                    varMember(9, 0) = "BDBookingORow" : varMember(9, 1) = "IDGBREGISTER1" : varMember(9, 2) = True
                    varMember(10, 0) = "BTBookingRow" : varMember(10, 1) = "IDGBREGISTER1" : varMember(10, 2) = False
                    varMember(11, 0) = "BPBookingRow" : varMember(11, 1) = "IDGBREGISTER1" : varMember(11, 2) = False
                    varMember(12, 0) = "BQClosingRelationRow" : varMember(12, 1) = "IDGBREGISTER1" : varMember(12, 2) = True
                    varMember(13, 0) = "BPBalanceRow" : varMember(13, 1) = "IDGBREGISTER1" : varMember(13, 2) = False
                    varMember(14, 0) = "BPDaybookRow" : varMember(14, 1) = "IDGBREGISTER1" : varMember(14, 2) = False
                    varMember(15, 0) = "BPFlowRow" : varMember(15, 1) = "IDGBREGISTER1" : varMember(15, 2) = False
                    varMember(16, 0) = "BPGLedgerRow" : varMember(16, 1) = "IDGBREGISTER1" : varMember(16, 2) = False
                    varMember(17, 0) = "BPGLedgerRow" : varMember(17, 1) = "IDCORRESPGBREGISTER1" : varMember(17, 2) = False
                    varMember(18, 0) = "VDVoucherRow" : varMember(18, 1) = "IDGBREGISTER1" : varMember(18, 2) = True
                    varMember(19, 0) = "VDVoucherAddEntry" : varMember(19, 1) = "IDGBREGISTER1" : varMember(19, 2) = True
                    varMember(20, 0) = "PDInvoiceRow" : varMember(20, 1) = "IDGBREGISTER1" : varMember(20, 2) = True
                    varMember(21, 0) = "PDOrderRow" : varMember(21, 1) = "IDGBREGISTER1" : varMember(21, 2) = True
                    varMember(22, 0) = "SDInvoiceRow" : varMember(22, 1) = "IDGBREGISTER1" : varMember(22, 2) = True
                    varMember(23, 0) = "SDOrderRow" : varMember(23, 1) = "IDGBREGISTER1" : varMember(23, 2) = True
                    varMember(24, 0) = "SDSupplyRow" : varMember(24, 1) = "IDGBREGISTER1" : varMember(24, 2) = True
                    varMember(25, 0) = "GDContract" : varMember(25, 1) = "IDGBREGISTER1" : varMember(25, 2) = True
                    varMember(26, 0) = "GDContractRow" : varMember(26, 1) = "IDGBREGISTER1" : varMember(26, 2) = True
                    varMember(27, 0) = "GPCReportRow" : varMember(27, 1) = "IDGBREGISTER1" : varMember(27, 2) = False
                    varMember(28, 0) = "DDStoreDRow" : varMember(28, 1) = "IDGBREGISTER1" : varMember(28, 2) = True
                    varMember(29, 0) = "WRPayAccount" : varMember(29, 1) = "IDGBREGISTER1" : varMember(29, 2) = True
                    varMember(30, 0) = "WRPayHoldback" : varMember(30, 1) = "IDGBREGISTER1" : varMember(30, 2) = True
                    varMember(31, 0) = "WRPerson" : varMember(31, 1) = "IDGBREGISTER1" : varMember(31, 2) = True
                    varMember(32, 0) = "WRPersonAccount" : varMember(32, 1) = "IDGBREGISTER1" : varMember(32, 2) = True
                    varMember(33, 0) = "WRPersonHoldback" : varMember(33, 1) = "IDGBREGISTER1" : varMember(33, 2) = True
                    varMember(34, 0) = "WDocumentRow" : varMember(34, 1) = "IDGBREGISTER1" : varMember(34, 2) = True
                    varMember(35, 0) = "WQReportRow" : varMember(35, 1) = "IDGBREGISTER1" : varMember(35, 2) = False
                    varMember(36, 0) = "WPStatementRow" : varMember(36, 1) = "IDGBREGISTER1" : varMember(36, 2) = False
                    varMember(37, 0) = "WPPersonRows" : varMember(37, 1) = "IDGBREGISTER1" : varMember(37, 2) = False
                    varMember(38, 0) = "WPPayrollTaxRow" : varMember(38, 1) = "IDGBREGISTER1" : varMember(38, 2) = False
                    varMember(39, 0) = "WPReportRow" : varMember(39, 1) = "IDGBREGISTER1" : varMember(39, 2) = False
                    varMember(40, 0) = "WRScheduleDoc" : varMember(40, 1) = "IDGBREGISTER1" : varMember(40, 2) = True
                    varMember(41, 0) = "WRScheduleRecRow" : varMember(41, 1) = "IDGBREGISTER1" : varMember(41, 2) = True
                    varMember(42, 0) = "WRShiftRow" : varMember(42, 1) = "IDGBREGISTER1" : varMember(42, 2) = True
                    Return varMember

                ' Returns the local copy filled by IsValid and Update, not the engine's value, so
                ' assigning this attribute through the setter below does not change what is read
                ' here.
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription

                ' saoModified and saoLocked are always reported False by this wrapper, whatever
                ' the engine holds.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False

                Case ISAFObjectAttributeEnum.saoLocked
                    Return False

                Case ISAFObjectAttributeEnum.saoTransactionID
                    Return 3042 'GBR1 transaction ID

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects take the reference assignment,
            ' while values and strings go through Let_Attributes.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.Let_Attributes(index, Value)

            End If

        End Set
    End Property

    ' Tags
    Public Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Set(ByVal val As Object)
            mData.Tag = val
        End Set
        Get
            ISAFObject_Tag = mData.Tag
        End Get
    End Property


    ''' <summary>
    ''' Assigning the connection is the initialization point for the whole object.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(pSAFConnect As ISAFConnect)
            mSAFConnect = pSAFConnect
            ' The engine object is created only on the first assignment. A later assignment
            ' replaces mSAFConnect here, but the existing engine keeps the connection it was first
            ' given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                'Initialiser la structure
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored only in mParent; it does not change the engine object's parent.
    ''' </summary>
    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(val As ISAFObject)
            mParent = val
        End Set
    End Property
End Class
