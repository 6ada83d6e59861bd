' Wraps a generic data object taken from the connection and forwards nearly every ISAFObject
' member to it, adding a fixed field layout, an index description and a check that a register
' record and a category belong together. Setting SAFConnect must come first: on the first
' assignment it creates the inner object, makes this wrapper its parent, hands on the connection
' and builds the fields and query. IsValid runs the category check before the inner object's own
' rules and keeps any message for the Attributes getter to return. The Field and Attributes
' setters choose reference or value assignment by argument type, and dotted field names reach into
' a linked object.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM under this ProgId with no generated class interface, so COM clients see
''' ISAFObject as the default interface.
''' </summary>
<ComVisible(True), ProgId("GBRegister1CatRel_NET.GBRegister1CatRel"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> _
Public Class GBRegister1CatRel : Implements ISAFObject

  ''' <summary>
  ''' Connection used to create parameter sets, translate messages and run CheckCategory; set only
  ''' through the SAFConnect property.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner object that does the real data work; it stays Nothing until SAFConnect is first set, so
  ''' any forwarded member used earlier throws a NullReferenceException.
  ''' </summary>
  Private mData As ISAFObject
  Private mParent As ISAFObject
  ''' <summary>
  ''' Written only by IsValid and never reset, so it holds the message from the most recent failing
  ''' check until another failure replaces it.
  ''' </summary>
  Private mErrorDescription As String = ""


  ''' <summary>
  ''' Checks the register and category pairing first, then the data object's own rules. An unbound
  ''' record skips the category check.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
    Get
      Dim lStrObject As String
      Dim lBooReturn As Boolean
      Dim lObjObject As ISAFObject
      Dim lLngObjectID As Integer
      Dim lLngObjectCatID As Integer

      If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.saoUnbound)) Then
        ' SAFType is "GBRegister1CatRel" (17 characters); dropping the last 6 leaves
        ' "GBRegister1", so the fields read are "IDGBRegister1" and "IDGBRegister1Cat".
        lStrObject = Left$(CType(Me, ISAFObject).SAFType, Len(CType(Me, ISAFObject).SAFType) - 6) 'Take away "CatRel"
        lObjObject = mData
        lLngObjectID = lObjObject.Field("ID" & lStrObject)
        lLngObjectCatID = lObjObject.Field("ID" & lStrObject & "Cat")
        ' A zero in either ID counts as not set, and the pairing check is skipped.
        If lLngObjectID <> 0 And lLngObjectCatID <> 0 Then
          If Not CheckCategory(mSAFConnect, lStrObject, lLngObjectID, lLngObjectCatID) Then
            ' The translated "Err_CatRel" text becomes the error description, and the inner
            ' object's own rules are not run.
            mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
            Return False
          End If
        End If
      End If

      ' The inner validity and its error text are taken even when positioned past the last record.
      lBooReturn = mData.IsValid
      If Not lBooReturn Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
      ' Past the last record the result is True whatever the inner check returned, though a
      ' failing message has already been stored.
      If mData.EOF Then Return True
      Return lBooReturn

    End Get
  End Property

  ''' <summary>
  ''' Every name goes to the inner object; the Select has only a Case Else.
  ''' </summary>
  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
    ' Because params is ByRef, a set created here is returned to the caller; a pID given together
    ' with existing params is ignored.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' Zero means no ID, so only a nonzero pID is stored as the "ID" value.
      If Not pID = 0 Then ParamsValue(params, "ID", "1") = pID
    End If
    Select Case name
      Case Else
        ISAFObject_Execute = mData.Execute(name, params)
    End Select
  End Function

  ''' <summary>
  ''' Runs only from the first SAFConnect assignment, after the inner object has its parent and
  ''' connection.
  ''' </summary>
  Private Sub InitFields()
    Dim lObjFields As ISAFFields
    Dim lObjNewField As ISAFField

    lObjFields = mData.Fields
    ' Clearing first discards any fields the inner object already had, so the layout below is the
    ' whole layout.
    lObjFields.Clear()
    lObjNewField = lObjFields.newField()
    With lObjNewField
      .Name = "ID"
      .FType = SAFDataType.sdtInteger
      .Attributes(ISAFFieldAttributeEnum.safSystem) = True
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
      ' The unique index on ID matches the "Primary" entry reported by saoGroupings.
      .IndexType = IndexTypeEnum.indUnique
    End With
    lObjFields.Add(lObjNewField)
    lObjNewField = lObjFields.newField()
    With lObjNewField
      .Name = "SYS_FLAGS"
      .FType = SAFDataType.sdtText
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
    End With
    lObjFields.Add(lObjNewField)

    lObjNewField = lObjFields.newField()
    With lObjNewField
      .Name = "IDGBREGISTER1CAT"
      .FType = SAFDataType.sdtInteger
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
      ' Marked to cascade updates, like IDGBREGISTER1 below.
      .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
      ' Index 1 on the category ID. The index named in saoGroupings names this same
      ' field.
      .IndexType = IndexTypeEnum.indSecondary
    End With
    lObjFields.Add(lObjNewField)

    lObjNewField = lObjFields.newField()
    With lObjNewField
      .Name = "IDGBREGISTER1"
      .FType = SAFDataType.sdtInteger
      .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
      .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
    End With
    lObjFields.Add(lObjNewField)
    lObjNewField = lObjFields.newField()
    With lObjNewField
      ' Link field with no stored value: it names the GBREGISTER1CAT object, queries it by ID, and
      ' its link property pairs the target's ID with this record's IDGBREGISTER1CAT.
      .Name = "GBREGISTER1CAT"
      .FType = SAFDataType.sdtLink
      .LinkObject = "GBREGISTER1CAT"
      .LinkAttributes = LinkAttributeEnum.safLinkInstance
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGBREGISTER1CAT"
      End With
    End With
    lObjFields.Add(lObjNewField)

    lObjNewField = lObjFields.newField()
    With lObjNewField
      ' Same link pattern as above, resolving the register record through IDGBREGISTER1.
      .Name = "GBREGISTER1"
      .FType = SAFDataType.sdtLink
      .LinkObject = "GBREGISTER1"
      .LinkAttributes = LinkAttributeEnum.safLinkInstance
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGBREGISTER1"
      End With
    End With
    lObjFields.Add(lObjNewField)

    ' The query covers the whole relation table; callers narrow it through Filter, Order or Query.
    mData.Query = "SELECT * FROM GBREGISTER1CATREL"
  End Sub

  Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
    Get
      Return "GBRegister1CatRel"
    End Get
  End Property

  Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
    ' Needs SAFConnect set first, since mData is created there.
    Return mData.Init
  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
    Return mData.AddNew()
  End Function

  Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
    Return mData.Update
  End Function

  Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
    Return mData.Delete
  End Function

  Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
    Return mData.FirstRec
  End Function

  Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
    Return mData.LastRec
  End Function

  Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
    Return mData.PrevRec
  End Function

  Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
    Return mData.NextRec
  End Function

  Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty()
    End Get
  End Property

  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields()
    End Get
  End Property


  ''' <summary>
  ''' Reads go straight through; writes pick one of three paths depending on the value and the name.
  ''' </summary>
  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal vNewValue As Object)
      ' Strings are reference types in .NET, so they are excluded here and take the value path
      ' like numbers.
      If IsReference(vNewValue) AndAlso Not TypeOf (vNewValue) Is String Then
        mData.Field(pIndex) = vNewValue
      ElseIf InStr(1, pIndex, ".") > 0 Then
        mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
        Dim Pos As Integer
        Pos = InStr(1, pIndex, ".")
        Dim obj As ISAFObject
        obj = mData.Field(Left$(pIndex, Pos - 1))
        obj.Field(Mid$(pIndex, Pos + 1)) = vNewValue
      Else
        mData.let_Field(pIndex, vNewValue)
      End If
    End Set
  End Property

  Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(ByVal vNewValue As String)
      mData.Order = vNewValue
    End Set
  End Property

  Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal vNewValue As String)
      mData.Filter = vNewValue
    End Set
  End Property

  Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal vNewValue As String)
      mData.Query = vNewValue
    End Set
  End Property

  Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal vNewValue As Object)
      mData.Bookmark = vNewValue
    End Set
  End Property

  ''' <summary>
  ''' Five attributes are answered here and the rest come from the inner object.
  ''' </summary>
  Private Property ISAFObject_Attributes(ByVal Index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
    Get
      Dim lParams As ISAFParams
      Select Case Index
        ' Describes the indexes: clustered on IDGBRegister1, primary on ID, and one named index
        ' whose Field_1 is IDGBREGISTER1CAT, matching the secondary index set in InitFields.
        Case ISAFObjectAttributeEnum.saoGroupings
          lParams = mSAFConnect.Parent.newISAFParams
          ParamsValue(lParams, "Clustered") = "IDGBRegister1"
          ParamsValue(lParams, "Primary") = "ID"
          ParamsValue(lParams, "I_GBRegister1CatRel_" & "IDGBREGISTER1CAT", "Field_1") = "IDGBREGISTER1CAT"
          Return lParams
        Case ISAFObjectAttributeEnum.saoErrorDescription
          ' Holds the text stored by the last failing IsValid, or an empty string if none has
          ' failed.
          Return mErrorDescription
        Case ISAFObjectAttributeEnum.saoModified
          ' Modified and Locked always report False here, whatever the inner object holds.
          Return False
        Case ISAFObjectAttributeEnum.saoLocked
          Return False
        Case ISAFObjectAttributeEnum.saoTransactionID
          ' Fixed value returned without consulting the inner object.
          Return 3018
        Case Else
          Return mData.Attributes(Index)
      End Select
    End Get
    Set(ByVal vNewValue As Object)
      ' Same split as the Field setter: non-string objects are assigned by reference, everything
      ' else through let_Attributes.
      If IsReference(vNewValue) AndAlso Not TypeOf (vNewValue) Is String Then
        mData.Attributes(index) = vNewValue
      Else
        mData.let_Attributes(index, vNewValue)
      End If
    End Set
  End Property

  Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal vNewValue As Object)
      mData.Tag = vNewValue
    End Set
  End Property

  Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal vNewValue As SAFTypeLibNET.ISAFConnect)
      mSAFConnect = vNewValue
      ' Only the first assignment creates the inner object; later ones change this wrapper's
      ' connection but leave the inner object with the one it got first.
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        ' Set before InitFields so the inner object already refers back to this wrapper while
        ' fields are built.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal vNewValue As SAFTypeLibNET.ISAFObject)
      ' Kept only here and not passed to the inner object, whose parent is this wrapper.
      mParent = vNewValue
    End Set
  End Property
End Class
