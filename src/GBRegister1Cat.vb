' Wraps an inner record object, obtained from the connection, as a COM-visible category register
' that defines its own schema, validation and save rules. Setting SAFConnect must come first: the
' first assignment creates mData, sets its parent and connection, and builds the field list, and
' nearly every other member forwards to mData, so it fails while mData is Nothing. IsValid and
' Update add checks around the inner object's own work, and Attributes answers a few keys itself
' and forwards the rest. Option Compare Text makes the = and <> string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<ProgId("GBRegister1Cat_NET.GBRegister1Cat")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class GBRegister1Cat
   Implements ISAFObject

   ''' <summary>
   ''' Assigned only through the SAFConnect setter. Its Parent supplies Translate, InitObject and
   ''' newISAFParams, which IsValid, Execute and Attributes use.
   ''' </summary>
   Private mSAFConnect As ISAFConnect
   ''' <summary>
   ''' Created once, on the first SAFConnect assignment. All record navigation, editing and field
   ''' storage go through it.
   ''' </summary>
   Private mData As ISAFObject
   ''' <summary>
   ''' Kept only on this wrapper and not passed to mData, whose Parent is set to Me instead.
   ''' </summary>
   Private mParent As ISAFObject
   ''' <summary>
   ''' Set by IsValid and a failed Update. For saoErrorDescription, the Attributes getter
   ''' returns this value rather than the inner object's.
   ''' </summary>
   Private mErrorDescription As String = ""
   Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
      Get
         Return mParent
      End Get
      Set(value As ISAFObject)
         mParent = value
      End Set
   End Property

   ''' <summary>
   ''' The checks run in a fixed order, and the first failure wins. An invalid inner object copies
   ''' its own message, a record at EOF passes with nothing to check, an empty Code fails, and a
   ''' non-blank Category is checked for duplicate names across relations.
   ''' </summary>
   Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
      Get
         If Not mData.IsValid Then
            mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
            Return False
         End If
         If mData.EOF Then
            Return True
         End If
         ' Under Option Compare Text, a value of only spaces is not equal to "", so this check
         ' does not reject it.
         If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
            mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
            Return False
         End If
         Dim o As ISAFObject
         Dim lCat As String
         ' Strips the trailing "Cat" from the type name. "GBRegister1Cat" has 14 characters, 14 -
         ' 3 = 11, so lCat is "GBRegister1". The query then uses the tables GBRegister1CatRel and
         ' GBRegister1Cat and the columns IDGBRegister1 and IDGBRegister1Cat.
         lCat = Left(Me.ISAFObject_SAFType, Len(Me.ISAFObject_SAFType) - 3)
         If Trim(mData.Field("Category")) <> "" Then
            ' Among the items that are related to this category's ID, the query finds any item
            ' related to more than one category row with this category name. Single quotes in the
            ' name are doubled so the value stays inside the N'...' literal.
            o = mSAFConnect.Parent.InitObject("select top 1 A.ID" & lCat & ", B.Category" & vbNewLine &
                      "from " & lCat & "CatRel A with (nolock) inner join " & lCat & "Cat B with (nolock) on A.ID" & lCat & "Cat=B.ID" & vbNewLine &
                          "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbNewLine &
                          "      and A.ID" & lCat & " in (select ID" & lCat & " from " & lCat & "CatRel where ID" & lCat & "Cat=" & mData.Field("ID") & ")" & vbNewLine &
                      "group by A.ID" & lCat & ", B.Category" & vbNewLine &
                      "having Count(*)>1")
            ' One returned row is enough to reject the record. The message joins two translated
            ' texts with a space.
            If Not o.EOF Then
               mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName") & " " & mSAFConnect.Parent.Translate("Err_CatRel")
               Return False
            End If
         End If
         Return True
      End Get
   End Property

   ''' <summary>
   ''' When no params are passed, a new set is built, and pID goes under the path {"ID","1"} only
   ''' when it is nonzero. Because params is ByRef, the caller gets the created object back.
   ''' </summary>
   Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
      If params Is Nothing Then
         params = mSAFConnect.Parent.newISAFParams
         If pID <> 0 Then
            SAFServFunctions.ParamsValue(params, {"ID", "1"}) = pID
         End If
      End If
      Return mData.Execute(name, params)
   End Function

   ''' <summary>
   ''' Clears the inner field list and rebuilds it in a fixed order, then sets the base query. It
   ''' runs only from the SAFConnect setter, once mData has its connection.
   ''' </summary>
   Private Sub InitFields()
      Dim fields As ISAFFields = mData.Fields
      Dim field As ISAFField
      fields.Clear()
      field = fields.newField
      With field
         .Name = "ID"
         .FType = SAFDataType.sdtInteger
         ' ID is a system field, is not copied, and carries the unique index that saoGroupings
         ' also names as primary and clustered.
         .Attributes(ISAFFieldAttributeEnum.safSystem) = True
         .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
         .IndexType = IndexTypeEnum.indUnique
      End With
      fields.Add(field)
      field = fields.newField
      With field
         .Name = "SYS_FLAGS"
         .FType = SAFDataType.sdtText
         .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
      End With
      fields.Add(field)
      field = fields.newField
      With field
         .Name = "RECORD_STATE"
         .FType = SAFDataType.sdtVarChar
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
      field = fields.newField
      With field
         .Name = "NAME"
         .FType = SAFDataType.sdtVarChar
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
         .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
      End With
      fields.Add(field)
      field = fields.newField
      With field
         .Name = "DXCODE"
         .FType = SAFDataType.sdtVarChar
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
         .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
         ' DXCODE and CODE use the same index type. The saoGroupings params below declare a separate
         ' unique index for each.
         .IndexType = IndexTypeEnum.indDunique
      End With
      fields.Add(field)
      field = fields.newField
      With field
         .Name = "CODE"
         .FType = SAFDataType.sdtVarChar
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
         .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
         .IndexType = IndexTypeEnum.indDunique
      End With
      fields.Add(field)
      field = fields.newField
      With field
         .Name = "CATEGORY"
         .FType = SAFDataType.sdtVarChar
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
         .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
      End With
      fields.Add(field)
      field = fields.newField
      With field
         ' An object field that links to GBREGISTER1CATREL rows. LinkProperty pairs the child
         ' column IDGBREGISTER1CAT with this record's ID, which matches the LinkQuery filter. The
         ' link flags include cascade.
         .Name = "GBREGISTER1CATREL"
         .FType = SAFDataType.sdtObject
         .LinkObject = "GBREGISTER1CATREL"
         .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField Or LinkAttributeEnum.safLinkCascade
         .LinkQuery = "IDGBREGISTER1CAT=<?>"
         With .LinkProperty
            .Name = "IDGBREGISTER1CAT"
            .Value = "ID"
         End With
      End With
      fields.Add(field)
      ' Set after the fields so that the query applies to the finished structure.
      mData.Query = "SELECT * FROM GBREGISTER1CAT"
   End Sub

   ''' <summary>
   ''' IsValid also derives table and column names from this value, so changing it changes the SQL
   ''' that IsValid builds.
   ''' </summary>
   Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
      Get
         Return "GBRegister1Cat"
      End Get
   End Property

   Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
      Return mData.Init
   End Function

   Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
      Return mData.AddNew
   End Function

   ''' <summary>
   ''' Before writing, it fills DXCode, stamps TS, clears flag bit 256 in SYS_FLAGS, and checks the
   ''' unique fields. Only then is the inner Update called.
   ''' </summary>
   Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
      ' An empty DXCode gets a generated value. A DXCode that is already set is overwritten with
      ' Code only when the user option UpdateRegisterXML is on.
      If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
         mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
      ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0) Then
         mData.Field("DXCode") = mData.Field("Code")
      End If
      mData.Field("TS") = Now
      ' X And (X Xor 256) clears bit 256 and keeps every other bit. For 263 (256 + 7), 263 Xor 256
      ' = 7 and 263 And 7 = 7. For 5, 5 Xor 256 = 261 and 5 And 261 = 5, so the value is
      ' unchanged. The field must convert to an Integer.
      mData.Field("SYS_FLAGS") = (CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
      Dim ret As String
      ' Uniqueness is checked before writing. On failure the edit is cancelled, the record is
      ' unblocked and the message is stored on the inner object.
      ret = SAFServFunctions.CheckUniqueFields(mData)
      If ret <> "" Then
         ISAFObject_CancelUpdate()
         mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
         mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = ret
         mErrorDescription = ret
         Return False
      End If
      ' The result comes straight from the inner object. Any failure message there stays on mData
      ' and is not copied to mErrorDescription.
      Return mData.Update
   End Function

   Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
      Return mData.CancelUpdate
   End Function

   Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
      Return mData.Delete
   End Function

   Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

   Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
      Return mData.Requery(memberQuery, deep, localQuery)
   End Function

   Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
      Return mData.Find(vFind, direction)
   End Function

   Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
      Return mData.ChangeStructure(newFields)
   End Function

   Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
      Get
         Return mData.LinkProperty
      End Get
   End Property

   Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      Return mData.GetRows(rows, start, fields, includeBookmarks)
   End Function

   Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
      Get
         Return mData.Fields
      End Get
   End Property

   Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
      Get
         Return mData.Field(pIndex)
      End Get
      Set(value As Object)
         ' A non-string object is stored as given, so dotted-name handling applies only to strings
         ' and value types.
         If IsReference(value) AndAlso Not TypeOf value Is String Then
            mData.Field(pIndex) = value
         Else
            ' A dotted name is split at the first dot: "A.B.C" sets "B.C" on the object held in
            ' field A, and saoCrossObjectIndex is set on mData first.
            If InStr(1, pIndex, ".") > 0 Then
               mData.Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex) = True
               Dim pos As Integer = InStr(1, pIndex, ".")
               ' The part before the first dot must name a field that holds an ISAFObject.
               ' Otherwise CType throws. For "GBREGISTER1CATREL.X", the linked object receives
               ' "X".
               With CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                  .Field(Mid(pIndex, pos + 1)) = value
               End With
            Else
               mData.Field(pIndex) = value
            End If
         End If
      End Set
   End Property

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

   ''' <summary>
   ''' The getter answers six keys itself and forwards every other key to mData.
   ''' </summary>
   Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
         Dim params As ISAFParams
         Select Case index
            ' Declares the clustered and primary key on ID plus two single-field unique indexes,
            ' on DXCODE and on CODE.
            Case ISAFObjectAttributeEnum.saoGroupings
               params = mSAFConnect.Parent.newISAFParams
               SAFServFunctions.ParamsValue(params, {"Clustered"}) = "ID"
               SAFServFunctions.ParamsValue(params, {"Primary"}) = "ID"
               SAFServFunctions.ParamsValue(params, {"U_GBRegister1Cat_DXCODE", "Unique"}) = True
               SAFServFunctions.ParamsValue(params, {"U_GBRegister1Cat_DXCODE", "Field_1"}) = "DXCODE"
               SAFServFunctions.ParamsValue(params, {"U_GBRegister1Cat_CODE", "Unique"}) = True
               SAFServFunctions.ParamsValue(params, {"U_GBRegister1Cat_CODE", "Field_1"}) = "CODE"
               Return params
            Case ISAFObjectAttributeEnum.saoCrossLinks
               ' A 5×3 array (bounds 4 and 2). Each row gives a table name, the column in that
               ' table that holds this record's ID, and False.
               Dim DBDetail(,) As Object = New Object(4, 2) {}
               DBDetail(0, 0) = "GBRegister1CatRel"
               DBDetail(0, 1) = "IDGBREGISTER1CAT"
               DBDetail(0, 2) = False
               DBDetail(1, 0) = "BPBalance"
               DBDetail(1, 1) = "IDGBREGISTER1CAT"
               DBDetail(1, 2) = False
               DBDetail(2, 0) = "BPDaybook"
               DBDetail(2, 1) = "IDGBREGISTER1CAT"
               DBDetail(2, 2) = False
               DBDetail(3, 0) = "BPFlow"
               DBDetail(3, 1) = "IDGBREGISTER1CAT"
               DBDetail(3, 2) = False
               DBDetail(4, 0) = "BPGLedger"
               DBDetail(4, 1) = "IDGBREGISTER1CAT"
               DBDetail(4, 2) = False
               Return DBDetail
            Case ISAFObjectAttributeEnum.saoErrorDescription
               ' Returns the wrapper's own message. After an IsValid failure this holds the text
               ' even though mData's description was not set. Only a failed uniqueness check in
               ' Update sets both.
               Return mErrorDescription
            Case ISAFObjectAttributeEnum.saoModified
               ' Modified and locked are always reported as False, whatever the inner object
               ' holds.
               Return False
            Case ISAFObjectAttributeEnum.saoLocked
               Return False
            Case ISAFObjectAttributeEnum.saoTransactionID
               Return 3026
            Case Else
               Return mData.Attributes(index)
         End Select
      End Get
      Set(value As Object)
         ' Both branches forward to mData. Setting a key that the getter answers itself, such as
         ' saoErrorDescription, does not change what the getter returns.
         If IsReference(value) AndAlso Not TypeOf value Is String Then
            mData.Attributes(index) = value
         Else
            mData.Attributes(index) = value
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
         ' Only the first assignment creates mData and gives it this connection. Later assignments
         ' replace mSAFConnect, while mData keeps the connection it was first given.
         mSAFConnect = value
         If mData Is Nothing Then
            mData = mSAFConnect.GetISAFObjectImpl
            ' Parent and SAFConnect are set before InitFields, so the inner object is fully
            ' attached before its fields are defined.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect
            InitFields()
         End If
      End Set
   End Property
End Class
