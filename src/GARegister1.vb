' Wraps an inner record object, mData, and passes nearly every ISAFObject member straight through
' to it, adding register-specific rules on top. The SAFConnect setter must run before anything
' else: the first time it is set, it creates mData from the connection, links mData back to this
' object and defines its fields and base query. Every other member uses mData, so calling one
' before that step fails on a Nothing reference. Own logic lives in IsValid (Code required),
' Update (fills DXCode, TS, SYS_FLAGS and ExportCode, then checks uniqueness), Execute (routes
' AggregateRecords) and the Attributes getter. IsValid and Update share mErrorDescription with
' that getter.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None means no class interface is generated for COM, so COM clients created
''' through the ProgId see only ISAFObject, the default interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject)), _
ComVisible(True), _
ProgId("GARegister1_NET.GARegister1")> _
Public Class GARegister1
  Implements ISAFObject
  '
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Stays Nothing until the SAFConnect setter runs; after that it is never replaced, even if the
  ''' connection is set again.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Only stored and returned by the Parent property; mData's parent is set to Me, not to this
  ''' value.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Returned by the saoErrorDescription attribute getter in place of mData's own value, so it is
  ''' only as current as the last IsValid or Update call that set it.
  ''' </summary>
  Private mErrorDescription As String = ""
  '------------------------------------------------------------------------------------
  '  ISAFObject_IsValid
  '
  '------------------------------------------------------------------------------------
  '|Start of Manual Edit Block 
  '|     This block is used to maintain validations
  '|     To stop block manipulation change the text 'Start of Manual Edit Block'
  Private ReadOnly Property _
          ISAFObject_IsValid() As Boolean _
          Implements ISAFObject.IsValid
      Get
          '|     to the text 'End of Manual Edit Block'
          If Not mData.IsValid Then
              ' Copies the inner object's message into mErrorDescription, because the Attributes
              ' getter reports saoErrorDescription from that field and never from mData.
              mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
              Return False
          End If
          '||Test for Eof
          If mData.EOF Then
              ' With no current record there is no field to check, so an empty or exhausted set
              ' counts as valid.
              Return True
          End If
          '||Test if Code Is Empty
          If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
              ' Joins the translated field name and the translated error text directly, with no
              ' separator, both translated from the system language into the user's language.
              mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
              Return False
          End If
          ' A successful check leaves mErrorDescription as it was, so an earlier message can still
          ' be read afterwards.
          Return True
      End Get
      '|End of Manual Edit Block 
  End Property
  '------------------------------------------------------------------------------------
  '------------------------------------------------------------------------------------
  'AggregateRecords
  '
  '------------------------------------------------------------------------------------
  Public Function AggregateRecords(ByRef params As ISAFParams) As Object
      '
      Dim result As Object = Nothing
      ' Each ID read below is converted to Integer on assignment, so the value under each entry
      ' must be numeric.
      Dim targetId As Integer
      Dim l As ISAFObject
      Dim p As ISAFParams
      '
      '|Start of Manual Edit Block 
      '|     This block is used to maintain
      '|     To stop block manipulation change the text 'Start of Manual Edit Block'
      '|     to the text 'End of Manual Edit Block'
      For Each p In SAFServFunctions.ParamsObject(params, "ID")
          ' Reads the value of one entry in the ID group; with several entries, each is tried in
          ' turn against the same params.
          targetId = SAFServFunctions.ParamsValue(p, "")
          ' An Integer in an If is True when non-zero, so entries with ID 0 are skipped and never
          ' passed to AggrRec.
          If targetId Then
              ' result turns True as soon as any AggrRec call succeeds and is never reset; if none
              ' succeed, the function returns Nothing rather than False.
              If SAFServFunctions.AggrRec(mData, targetId, params) Then
                  result = True
              End If
          End If
      Next p
      '|End of Manual Edit Block
      '|**************************************************************************************************
      '|DoNotCustomise
      'Audit
      If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, AuditActionEnum.sfAudEdit) = AuditActionEnum.sfAudEdit Then
          ' The audit entry is written only when GetAudit returns sfAudEdit. Val turns non-numeric
          ' TargetID text into 0, so only a number is joined into this SQL. The type name
          ' doubles as the table name.
          l = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & Val(CStr(SAFServFunctions.ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.srtReadOnly)
          ' The log entry is written only when the TargetID query found a row. For example,
          ' TargetID "12" selects ID=12, and if it exists, the entry is logged under ID 12 with
          ' that row's Code as the text.
          If Not l.EOF Then mSAFConnect.WriteLog(LogActionEnum.sloUpdate, ISAFObject_SAFType, CInt(SAFServFunctions.ParamsValue(params, "TargetID")), ISAFObject_SAFType & " Aggregated/Updated", CStr(l.Field("Code")), 0)
          ' Releases the read-only lookup object once the log line has been written or skipped.
          l = Nothing
      End If
      '|**************************************************************************************************
      '
      AggregateRecords = result
      '
  End Function
  '------------------------------------------------------------------------------------
  '------------------------------------------------------------------------------------
  '  ISAFObject_Execute
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_Execute(ByVal name As String, _
                         Optional ByRef params As ISAFParams = Nothing, _
                         Optional ByVal pID As Integer = 0) As Object _
      Implements ISAFObject.Execute
      'Branch as required to custom methods
      '
      If params Is Nothing Then
          ' params is ByRef, so when the caller passes nothing, the new params object also reaches
          ' the caller's variable. When the caller supplies params, pID is ignored.
          params = mSAFConnect.Parent.newISAFParams
          ' Stores a non-zero pID in the ID group under key 1, the group that AggregateRecords
          ' loops over, so Execute("AggregateRecords", , 5) aggregates record 5.
          If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
      End If
      '
      Select Case name
          ' Option Compare Text makes this match case-insensitive, so "aggregaterecords" is routed
          ' here too.
          Case "AggregateRecords"
              ISAFObject_Execute = AggregateRecords(params)
              ' Leaving here keeps mData.Execute from running and replacing the result; every
              ' other name goes to the inner object's standard methods.
              Exit Function
      End Select
      '
      'Run Standard Methods Code
      ISAFObject_Execute = mData.Execute(name, params, 0)
      '
  End Function
  '------------------------------------------------------------------------------------
  Private Sub InitFields()
      'Fields
      Dim f As ISAFField
      '
      With mData.Fields
          ' Clearing first means the field list holds only the definitions below. This routine
          ' runs only when the SAFConnect setter has just created mData.
          .Clear()
          '
          f = .newField
          With f
              ' The record key: system-managed, skipped when copying, and uniquely indexed; the
              ' link query of GAREGISTER1CATREL reads its value.
              .Name = "ID"
              .FType = SAFDataType.sdtInteger
              .Attributes(ISAFFieldAttributeEnum.safSystem) = True
              .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
              .IndexType = IndexTypeEnum.indUnique
          End With
          .Add(f)
          '
          f = .newField
          With f
              ' Update reads this as an integer and clears bit 256 on every save, so the stored
              ' text must convert with CInt.
              .Name = "SYS_FLAGS"
              .FType = SAFDataType.sdtText
              .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
          End With
          .Add(f)
          '
          f = .newField
          With f
              ' One character wide and read-only.
              .Name = "RECORD_STATE"
              .FType = SAFDataType.sdtVarChar
              .Size = 1
              .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
          End With
          .Add(f)
          '
          f = .newField
          With f
              ' Update overwrites this with Now on every save, so the value a caller sets is not
              ' kept.
              .Name = "TS"
              .FType = SAFDataType.sdtTimeStamp
              .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
          End With
          .Add(f)
          '
          f = .newField
          With f
              ' System-defined and read-only, like EXPORTCODE, DXCODE and CODE below.
              .Name = "NAME"
              .FType = SAFDataType.sdtVarChar
              .Size = 127
              .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
              .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
          End With
          .Add(f)
          '
          f = .newField
          With f
              ' Update fills this from GetDXCode when it is null or empty; otherwise it is left as
              ' it is.
              .Name = "EXPORTCODE"
              .FType = SAFDataType.sdtVarChar
              .Size = 127
              .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
              .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
          End With
          .Add(f)
          '
          f = .newField
          With f
              .Name = "DXCODE"
              .FType = SAFDataType.sdtVarChar
              .Size = 127
              .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
              .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
              ' The same index type as CODE; the Attributes getter declares a matching unique
              ' grouping, U_GARegister1_DXCODE, over this column.
              .IndexType = IndexTypeEnum.indDunique
          End With
          .Add(f)
          '
          f = .newField
          With f
              .Name = "CODE"
              .FType = SAFDataType.sdtVarChar
              .Size = 127
              .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
              .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
              ' IsValid rejects a row where this is null or empty, and the U_GARegister1_CODE
              ' grouping declares it unique.
              .IndexType = IndexTypeEnum.indDunique
          End With
          .Add(f)
          '
          f = .newField
          With f
              .Name = "GAREGISTER1CATREL"
              ' An object-valued field rather than a column: it links to GAREGISTER1CATREL rows
              ' through the query below.
              .FType = SAFDataType.sdtObject
              .LinkObject = "GAREGISTER1CATREL"
              .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField
              ' The <?> placeholder goes with the link property below, which names IDGAREGISTER1
              ' and takes its value from this record's ID field.
              .LinkQuery = "IDGAREGISTER1=<?>"
              With .LinkProperty
                  .Name = "IDGAREGISTER1"
                  .Value = "ID"
              End With
          End With
          ' After the last field is added, the base query selects every column of the GAREGISTER1
          ' table; a caller can replace it through the Query property.
          .Add(f)
      End With
      'Query
      mData.Query = "SELECT * FROM GAREGISTER1"
  End Sub
  '
  '------------------------------------------------------------------------------------
  'Generated code
  '
  '------------------------------------------------------------------------------------
  '  ISAFObject_SAFType
  '
  '------------------------------------------------------------------------------------
  Private ReadOnly Property _
          ISAFObject_SAFType() As String _
          Implements ISAFObject.SAFType
      Get
          ' This string also serves as the table name in the audit lookup in AggregateRecords and
          ' as the object type in its log entry.
          ISAFObject_SAFType = "GARegister1"
      End Get
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Init
  '
  '------------------------------------------------------------------------------------
  Private Function _
          ISAFObject_Init() As Boolean _
          Implements ISAFObject.Init
      ' Relies on InitFields having already run through the SAFConnect setter, so the connection
      ' must be set before Init.
      Return mData.Init()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_AddNew
  '
  '------------------------------------------------------------------------------------
  Private Function _
          ISAFObject_AddNew() As Boolean _
          Implements ISAFObject.AddNew
      '|Start of Manual Edit Bloc 
      '|     This block is used to maintain AddNew add-on functionality 
      '|     To stop block manipulation change the text 'Start of Manual Edit Block'
      Return mData.AddNew
      '|     to the text 'End of Manual Edit Block'
      '|End of Manual Edit Block 
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_Update
  '
  '------------------------------------------------------------------------------------
  Private Function _
          ISAFObject_Update() As Boolean _
          Implements ISAFObject.Update
      ' Order matters in this method. DXCode, TS, SYS_FLAGS and ExportCode are filled in first,
      ' then the unique check runs on those filled-in values, and only then is mData.Update
      ' called. The SYS_FLAGS step computes x And (x Xor 256), which clears only bit 256. For
      ' example, 259 becomes 259 And 3 = 3, while 3 stays 3 And 259 = 3.
      '|Start of Manual Edit Bloc       This block is used to maintain Update add-on functionality 
      '|     To stop block manipulation change the text 'Start of Manual Edit Block'
      '|     to the text 'End of Manual Edit Block'
      'get default DXCode (register has no default DXCode on attribute)
      If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
          ' A null or empty DXCode gets a generated value. An existing DXCode is overwritten with
          ' Code on each save only when the user option UpdateRegisterXML is true; otherwise it is
          ' kept.
          mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
      ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
          'update register DXCode each time default DXCode is updated
          mData.Field("DXCode") = mData.Field("Code")
      End If
      '
      mData.Field("TS") = Now
      ' remove register creation state
      mData.let_Field("SYS_FLAGS", _
          CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
      'generate exportcode
      If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then _
          mData.Field("ExportCode") = SAFServFunctions.GetDXCode(mData, "")
      '|End of Manual Edit Block 
      Dim uniqueError As String = SAFServFunctions.CheckUniqueFields(mData)
      ' Any non-empty message from CheckUniqueFields stops the save before mData.Update runs.
      If uniqueError <> "" Then
          ' Discards the pending edit, including the DXCode, TS, SYS_FLAGS and ExportCode values
          ' filled in above.
          ISAFObject_CancelUpdate()
          ' Clears the blocked flag on the inner object so the record is not left marked blocked
          ' after the failed save.
          mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
          mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = uniqueError
          ' Storing the message on both mData and this object means it is returned whether it is
          ' read from the inner object or through this object's Attributes getter.
          mErrorDescription = uniqueError
          Return False
      Else
          ' The inner object performs the actual save, and its result is returned unchanged.
          Return mData.Update
      End If
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_CancelUpdate
  '
  '------------------------------------------------------------------------------------
  Private Function _
          ISAFObject_CancelUpdate() As Boolean _
          Implements ISAFObject.CancelUpdate
      ' Update also calls this when the unique check fails, to undo the pending edit.
      Return mData.CancelUpdate()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_Delete
  '
  '------------------------------------------------------------------------------------
  Private Function _
          ISAFObject_Delete() As Boolean _
          Implements ISAFObject.Delete
      ' Deletion is passed straight to the inner object, with no checks added here.
      Return mData.Delete()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_Move
  '
  '------------------------------------------------------------------------------------
  Private Function _
          ISAFObject_Move(ByVal off As Integer, _
                          Optional ByVal start As Object = Nothing) _
                          As Boolean Implements ISAFObject.Move
      ' start is passed through as given and is Nothing when the caller omits it.
      Return mData.Move(off, start)
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_FirstRec
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_FirstRec() As Boolean _
          Implements ISAFObject.FirstRec
      Return mData.FirstRec()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_LastRec
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_LastRec() As Boolean _
          Implements ISAFObject.LastRec
      Return mData.LastRec()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_PrevRec
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_PrevRec() As Boolean _
          Implements ISAFObject.PrevRec
      Return mData.PrevRec()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_NextRec
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_NextRec() As Boolean _
          Implements ISAFObject.NextRec
      Return mData.NextRec()
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_Count
  '
  '------------------------------------------------------------------------------------
  Private ReadOnly _
      Property ISAFObject_Count() _
          As Integer _
          Implements ISAFObject.Count
      Get
          ' The count comes from the inner object's current set, so it follows any Filter or Query
          ' set on it.
          Return mData.Count
      End Get
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Requery
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
                         Optional ByVal deep As Boolean = False, _
                         Optional ByVal localQuery As Boolean = False) _
                         As Boolean Implements ISAFObject.Requery
      ' The defaults are passed through, so a bare Requery runs with memberQuery True, deep False
      ' and localQuery False.
      Return mData.Requery(memberQuery, deep, localQuery)
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_Find
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_Find(ByVal vFind As String, _
                      Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) _
                      As Boolean Implements ISAFObject.Find
      ' Searches forward unless a direction is given.
      Return mData.Find(vFind, direction)
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_ChangeStructure
  '
  '------------------------------------------------------------------------------------
  Private Function _
      ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) _
          As Boolean _
          Implements ISAFObject.ChangeStructure
      ' The new field set replaces the structure on the inner object, which also holds the
      ' definitions made in InitFields.
      Return mData.ChangeStructure(newFields)
  End Function
  '------------------------------------------------------------------------------------
  '  ISAFObject_LinkProperty
  '
  '------------------------------------------------------------------------------------
  Private ReadOnly Property _
      ISAFObject_LinkProperty() As ISAFProperty _
          Implements ISAFObject.LinkProperty
      Get
          ' This is the inner object's link property, not one kept by this class.
          Return mData.LinkProperty
      End Get
  End Property
  Private Function _
      ISAFObject_GetRows(Optional ByVal rows As Integer = -1, _
                         Optional ByVal start As Object = Nothing, _
                         Optional ByVal fields As Object = Nothing, _
                         Optional ByVal includeBookmarks As Boolean = True) _
                         As Object Implements ISAFObject.GetRows
      ' The defaults (rows -1, no start, no field list, bookmarks included) are passed through
      ' unchanged.
      Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  '------------------------------------------------------------------------------------
  '  ISAFObject_Fields
  '
  '------------------------------------------------------------------------------------
  Private ReadOnly _
      Property ISAFObject_Fields() _
          As ISAFFields _
          Implements ISAFObject.Fields
      Get
          ' Returns the inner collection itself, so changes made through it affect the fields
          ' defined in InitFields.
          Return mData.Fields
      End Get
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Field
  '
  '------------------------------------------------------------------------------------
  Private _
      Property ISAFObject_Field(ByVal pIndex As String) _
          As Object _
          Implements ISAFObject.Field
      Get
          ' The getter does not split dotted names; only the setter below handles them.
          Return mData.Field(pIndex)
      End Get
      Set(ByVal Value As Object)
          ' Object references other than String are assigned with a property set; strings and
          ' plain values go through the let path below.
          If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
              mData.Field(pIndex) = Value
          Else
              'really check dotted index
              If InStr(1, pIndex, ".") > 0 Then
                  'sub object
                  mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                  ' Splits at the first dot. For "GAREGISTER1CATREL.NAME", InStr returns 18, Left
                  ' takes the 17 characters "GAREGISTER1CATREL", and Mid from 19 gives "NAME". Any
                  ' later dots stay in the remainder that is passed on.
                  Dim i As Integer = InStr(1, pIndex, ".")
                  ' The field named before the dot must hold an ISAFObject; any other value fails
                  ' the implicit conversion.
                  Dim o As ISAFObject = mData.Field(Left(pIndex, i - 1))
                  o.Field(Mid(pIndex, i + 1)) = Value
              Else
                  ' A name without a dot is set on this object's own inner record.
                  mData.let_Field(pIndex, Value)
              End If
          End If
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Order
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_Order() As String _
          Implements ISAFObject.Order
      Get
          ' Sort order is kept on the inner object only.
          Return mData.Order
      End Get
      Set(ByVal Value As String)
          mData.Order = Value
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Filter
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_Filter() As String _
          Implements ISAFObject.Filter
      Get
          ' Filter is kept on the inner object only, so it affects Count, navigation and EOF.
          Return mData.Filter
      End Get
      Set(ByVal Value As String)
          mData.Filter = Value
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Query
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_Query() As String _
          Implements ISAFObject.Query
      Get
          ' Before a caller sets another query, this returns the one set in InitFields.
          Return mData.Query
      End Get
      Set(ByVal Value As String)
          mData.Query = Value
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_BOF
  '
  '------------------------------------------------------------------------------------
  Private ReadOnly Property _
      ISAFObject_BOF() As Boolean _
          Implements ISAFObject.BOF
      Get
          ' Comes directly from the inner object's cursor.
          Return mData.BOF
      End Get
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_EOF
  '
  '------------------------------------------------------------------------------------
  Private ReadOnly Property _
      ISAFObject_EOF() As Boolean _
          Implements ISAFObject.EOF
      Get
          ' IsValid reads the inner object's EOF directly, giving the same value as this property.
          Return mData.EOF
      End Get
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Bookmark
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_Bookmark() As Object _
          Implements ISAFObject.Bookmark
      Get
          ' Bookmarks belong to the inner object, so they stay valid for Move and GetRows, which
          ' also go to it.
          Return mData.Bookmark
      End Get
      Set(ByVal Value As Object)
          mData.Bookmark = Value
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Attributes
  '
  '------------------------------------------------------------------------------------
  Private _
      Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) _
          As Object _
          Implements ISAFObject.Attributes
      Get
          '|Start of Manual Edit Block 
          '|     This block is used to maintain Attributes
          '|     To stop block manipulation change the text 'Start of Manual Edit Block'
          Select Case index
              ' Builds a new params object on each read. ID is both the clustered and the primary
              ' key, and DXCODE and CODE each get their own unique grouping, matching the index
              ' types set in InitFields.
              Case ISAFObjectAttributeEnum.saoGroupings
                  Dim l As ISAFParams = mSAFConnect.Parent.newISAFParams
                  SAFServFunctions.ParamsValue(l, "Clustered") = "ID"
                  SAFServFunctions.ParamsValue(l, "Primary") = "ID"
                  '|
                  SAFServFunctions.ParamsValue(l, "U_GARegister1_DXCODE", "Unique") = True
                  SAFServFunctions.ParamsValue(l, "U_GARegister1_DXCODE", "Field_1") = "DXCODE"
                  '|
                  SAFServFunctions.ParamsValue(l, "U_GARegister1_CODE", "Unique") = True
                  SAFServFunctions.ParamsValue(l, "U_GARegister1_CODE", "Field_1") = "CODE"
                  '|
                  ISAFObject_Attributes = l
              ' A new 50-row table (rows 0 to 49) is built on each read; each row holds an object
              ' type name, the field in that type that refers to this register, and a Boolean.
              ' Some types, such as BBookingRow, appear twice, once for each field.
              Case ISAFObjectAttributeEnum.saoCrossLinks
                  Dim da(49, 2) As Object
                  da(0, 0) = "CADocRow" : da(0, 1) = "IDRECEIVERGAREGISTER1" : da(0, 2) = True
                  da(1, 0) = "CADocRow" : da(1, 1) = "IDSENDERGAREGISTER1" : da(1, 2) = True
                  da(2, 0) = "GRArtCompletion" : da(2, 1) = "IDGAREGISTER1" : da(2, 2) = True
                  da(3, 0) = "GRArtCompletionRow" : da(3, 1) = "IDGAREGISTER1" : da(3, 2) = True
                  da(4, 0) = "GARegister1CatRel" : da(4, 1) = "IDGAREGISTER1" : da(4, 2) = False
                  da(5, 0) = "GDDraftRow" : da(5, 1) = "IDGAREGISTER1" : da(5, 2) = True
                  da(6, 0) = "GUDocumentRow" : da(6, 1) = "IDGAREGISTER1" : da(6, 2) = True
                  da(7, 0) = "GDocument" : da(7, 1) = "IDGAREGISTER1" : da(7, 2) = True
                  da(8, 0) = "BBookingRow" : da(8, 1) = "IDD_GAREGISTER1" : da(8, 2) = True
                  da(9, 0) = "BBookingRow" : da(9, 1) = "IDC_GAREGISTER1" : da(9, 2) = True
                  da(10, 0) = "BDBookingORow" : da(10, 1) = "IDD_GAREGISTER1" : da(10, 2) = True
                  da(11, 0) = "BDBookingORow" : da(11, 1) = "IDC_GAREGISTER1" : da(11, 2) = True
                  da(12, 0) = "BTBookingRow" : da(12, 1) = "IDD_GAREGISTER1" : da(12, 2) = False
                  da(13, 0) = "BTBookingRow" : da(13, 1) = "IDC_GAREGISTER1" : da(13, 2) = False
                  da(14, 0) = "BPBookingRow" : da(14, 1) = "IDD_GAREGISTER1" : da(14, 2) = False
                  da(15, 0) = "BPBookingRow" : da(15, 1) = "IDC_GAREGISTER1" : da(15, 2) = False
                  da(16, 0) = "BQClosingRelation" : da(16, 1) = "IDGAREGISTER1" : da(16, 2) = True
                  da(17, 0) = "BQClosingRelationRow" : da(17, 1) = "IDGAREGISTER1" : da(17, 2) = True
                  da(18, 0) = "BPBalanceRow" : da(18, 1) = "IDGAREGISTER1" : da(18, 2) = False
                  da(19, 0) = "BPDaybookRow" : da(19, 1) = "IDD_GAREGISTER1" : da(19, 2) = False
                  da(20, 0) = "BPDaybookRow" : da(20, 1) = "IDC_GAREGISTER1" : da(20, 2) = False
                  da(21, 0) = "BPFlowRow" : da(21, 1) = "IDGAREGISTER1" : da(21, 2) = False
                  da(22, 0) = "BPGLedgerRow" : da(22, 1) = "IDGAREGISTER1" : da(22, 2) = False
                  da(23, 0) = "BPGLedgerRow" : da(23, 1) = "IDCORRESPGAREGISTER1" : da(23, 2) = False
                  da(24, 0) = "VDVoucherRow" : da(24, 1) = "IDGAREGISTER1" : da(24, 2) = True
                  da(25, 0) = "VDVoucherAddEntry" : da(25, 1) = "IDD_GAREGISTER1" : da(25, 2) = True
                  da(26, 0) = "VDVoucherAddEntry" : da(26, 1) = "IDC_GAREGISTER1" : da(26, 2) = True
                  da(27, 0) = "PDInvoiceRow" : da(27, 1) = "IDGAREGISTER1" : da(27, 2) = True
                  da(28, 0) = "PDOrderRow" : da(28, 1) = "IDGAREGISTER1" : da(28, 2) = True
                  da(29, 0) = "SDInvoiceRow" : da(29, 1) = "IDGAREGISTER1" : da(29, 2) = True
                  da(30, 0) = "SDOrderRow" : da(30, 1) = "IDGAREGISTER1" : da(30, 2) = True
                  da(31, 0) = "SDSupplyRow" : da(31, 1) = "IDGAREGISTER1" : da(31, 2) = True
                  da(32, 0) = "GDContract" : da(32, 1) = "IDGAREGISTER1" : da(32, 2) = True
                  da(33, 0) = "GDContractRow" : da(33, 1) = "IDGAREGISTER1" : da(33, 2) = True
                  da(34, 0) = "GPCReportRow" : da(34, 1) = "IDGAREGISTER1" : da(34, 2) = False
                  da(35, 0) = "DDStoreDRow" : da(35, 1) = "IDGAREGISTER1" : da(35, 2) = True
                  da(36, 0) = "WRPayAccount" : da(36, 1) = "IDGAREGISTER1" : da(36, 2) = True
                  da(37, 0) = "WRPayHoldback" : da(37, 1) = "IDGAREGISTER1" : da(37, 2) = True
                  da(38, 0) = "WRPerson" : da(38, 1) = "IDGAREGISTER1" : da(38, 2) = True
                  da(39, 0) = "WRPersonAccount" : da(39, 1) = "IDGAREGISTER1" : da(39, 2) = True
                  da(40, 0) = "WRPersonHoldback" : da(40, 1) = "IDGAREGISTER1" : da(40, 2) = True
                  da(41, 0) = "WDocumentRow" : da(41, 1) = "IDGAREGISTER1" : da(41, 2) = True
                  da(42, 0) = "WQReportRow" : da(42, 1) = "IDGAREGISTER1" : da(42, 2) = False
                  da(43, 0) = "WPStatementRow" : da(43, 1) = "IDGAREGISTER1" : da(43, 2) = False
                  da(44, 0) = "WPPersonRows" : da(44, 1) = "IDGAREGISTER1" : da(44, 2) = False
                  da(45, 0) = "WPPayrollTaxRow" : da(45, 1) = "IDGAREGISTER1" : da(45, 2) = False
                  da(46, 0) = "WPReportRow" : da(46, 1) = "IDGAREGISTER1" : da(46, 2) = False
                  da(47, 0) = "WRScheduleDoc" : da(47, 1) = "IDGAREGISTER1" : da(47, 2) = True
                  da(48, 0) = "WRScheduleRecRow" : da(48, 1) = "IDGAREGISTER1" : da(48, 2) = True
                  da(49, 0) = "WRShiftRow" : da(49, 1) = "IDGAREGISTER1" : da(49, 2) = True
                  ISAFObject_Attributes = da
              ' Setting saoErrorDescription through the setter below writes to mData instead, so
              ' that value is not returned here.
              Case ISAFObjectAttributeEnum.saoErrorDescription
                  ' This returns this object's own message, set by IsValid or Update, not mData's.
                  Return mErrorDescription
              ' These two attributes always report False here, whatever the inner object holds.
              Case ISAFObjectAttributeEnum.saoModified
                  Return False
              Case ISAFObjectAttributeEnum.saoLocked
                  Return False
              ' A fixed value is returned for this attribute, not the inner object's.
              Case ISAFObjectAttributeEnum.saoTransactionID
                  Return 3033
              ' Every attribute not listed above is read from the inner object.
              Case Else
                  Return mData.Attributes(index)
          End Select
          '|     To stop block manipulation change the text 'End of Manual Edit Block'
          '|End of Manual Edit Block
      End Get
      Set(ByVal Value As Object)
          ' The same split as in the Field setter: non-string references are assigned with a
          ' property set, everything else through let_Attributes; all writes go to mData.
          If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
              mData.Attributes(index) = Value
          Else
              mData.let_Attributes(index, Value)
          End If
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Tag
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_Tag() As Object _
          Implements ISAFObject.Tag
      Get
          ' The tag is stored on the inner object, not in this class.
          Return mData.Tag
      End Get
      Set(ByVal Value As Object)
          mData.Tag = Value
      End Set
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_SAFConnect
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_SAFConnect() As ISAFConnect _
          Implements ISAFObject.SAFConnect
      Set(ByVal Value As ISAFConnect)
          ' The connection is replaced on every assignment, but mData is created and set up only
          ' on the first one, so a later connection never reaches mData.
          mSAFConnect = Value
          If mData Is Nothing Then
              ' The parent and connection are set on mData before InitFields, so the inner object
              ' is fully linked before its fields are defined.
              mData = mSAFConnect.GetISAFObjectImpl()
              mData.Parent = Me
              mData.SAFConnect = mSAFConnect
              InitFields()
          End If
      End Set
      Get
          Return mSAFConnect
      End Get
  End Property
  '------------------------------------------------------------------------------------
  '  ISAFObject_Parent
  '
  '------------------------------------------------------------------------------------
  Private Property _
      ISAFObject_Parent() As ISAFObject _
          Implements ISAFObject.Parent
      Set(ByVal Value As ISAFObject)
          ' Stored only for the Parent getter; nothing else in this class reads it.
          mParent = Value
      End Set
      Get
          Return mParent
      End Get
  End Property
End Class
