''' <summary>
''' Wraps a generic data-engine object from the connection and fixes its schema to the
''' GBREGISTER3CATREL table, which links GBREGISTER3 records to GBREGISTER3CAT categories. Nearly
''' every ISAFObject member forwards to mData unchanged. The exceptions are IsValid, which adds a
''' category check, Attributes, which answers some attributes itself, and Field, which resolves
''' dotted names. SAFConnect must be set before any other member, because that setter creates mData
''' and builds its fields; until then, any member that touches mData throws a
''' NullReferenceException.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("GBRegister3CatRel_NET.GBRegister3CatRel")> _
Public Class GBRegister3CatRel
  Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

  ''' <summary>
  ''' Set only through SAFConnect; used to create mData and parameter sets, and to translate the
  ''' category error text.
  ''' </summary>
  Dim mSAFConnect As SAFTypeLibNET.ISAFConnect
  ''' <summary>
  ''' The engine object that holds the records and field definitions. It stays Nothing until
  ''' SAFConnect is first assigned.
  ''' </summary>
  Dim mData As SAFTypeLibNET.ISAFObject
  Dim mParent As SAFTypeLibNET.ISAFObject
  ''' <summary>
  ''' This text is returned through the saoErrorDescription attribute and is overwritten by every
  ''' failed IsValid call.
  ''' </summary>
  Dim mErrorDescription As String = ""

  Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
    Get
      ' Unbound objects skip the category check and go straight to the data engine's own
      ' validation.
      If Not CBool(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoUnbound)) Then
        Dim lStr As String
        Dim lID As Integer
        Dim lObject As SAFTypeLibNET.ISAFObject

        ' The base name is SAFType without its last six characters: "GBRegister3CatRel" has 17
        ' characters, so 11 remain, giving "GBRegister3". The fields read below are therefore
        ' "IDGBRegister3" and "IDGBRegister3Cat", so renaming SAFType changes which fields are
        ' checked.
        lStr = Left(Me.SAFType, Len(Me.SAFType) - 6)
        lObject = mData

        lID = lObject.Field("ID" & lStr)
        ' A zero register ID or a zero category ID means there is no pair to check, so validation
        ' falls through to the engine.
        If lID <> 0 Then
          If CInt(lObject.Field("ID" & lStr & "Cat")) <> 0 Then
            If Not ServFunctions.SAFServFunctions.CheckCategory(mSAFConnect, lStr, lObject.Field("ID" & lStr), lObject.Field("ID" & lStr & "Cat")) Then
              ' Returning here skips mData.IsValid entirely, so saoErrorDescription reports only
              ' the category error.
              mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", SAFTypeLibNET.SAFLanguageEnum.salUser, SAFTypeLibNET.SAFLanguageEnum.salSystem)
              Return False
            End If
          End If
        End If

      End If

      ' Assigning to the property name sets the result without leaving the getter, so the EOF test
      ' below still runs.
      IsValid = mData.IsValid
      If Not IsValid Then
        mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription)
      End If

      ' At end of recordset the getter reports True even if mData.IsValid failed, although
      ' mErrorDescription already holds the engine's text. Otherwise it returns the value assigned
      ' above.
      If mData.EOF Then
        Return True
      End If

    End Get
  End Property

  ''' <summary>
  ''' Forwards a named command to the engine. pID is never passed as an argument; it reaches the
  ''' engine only inside a parameter set that this method creates.
  ''' </summary>
  Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

    If params Is Nothing Then
      ' params is ByRef, so the caller receives the parameter set created here. If the caller
      ' supplies its own params, pID is ignored.
      params = mSAFConnect.Parent.newISAFParams()

      If Not pID = 0 Then
        ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
      End If

    End If

    ' The literal 0 is passed because any ID now travels inside params.
    Return mData.Execute(name, params, 0)

  End Function

  ''' <summary>
  ''' Defines the schema once, right after mData is created in the SAFConnect setter. The fields are
  ''' added in this order: ID, SYS_FLAGS, the two foreign keys, then the two link fields.
  ''' </summary>
  Private Sub InitFields()
    Dim lField As SAFTypeLibNET.ISAFField
    Dim lFields As SAFTypeLibNET.ISAFFields

    lFields = mData.Fields
    ' Clearing first means only the six fields defined here exist, whatever the engine supplied by
    ' default.
    lFields.Clear()

    lField = lFields.newField
    With lField
      .Name = "ID"
      .FType = SAFTypeLibNET.SAFDataType.sdtInteger
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safSystem) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
      ' The unique index on ID matches the "Primary" entry reported under saoGroupings.
      .IndexType = SAFTypeLibNET.IndexTypeEnum.indUnique
    End With
    lFields.Add(lField)

    lField = lFields.newField
    With lField
      .Name = "SYS_FLAGS"
      .FType = SAFTypeLibNET.SAFDataType.sdtText
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
    End With
    lFields.Add(lField)

    lField = lFields.newField
    With lField
      .Name = "IDGBREGISTER3CAT"
      .FType = SAFTypeLibNET.SAFDataType.sdtInteger
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safUpdateCascade) = True
      ' This secondary index matches the I_GBRegister3CatRel_IDGBREGISTER3CAT entry under
      ' saoGroupings.
      .IndexType = SAFTypeLibNET.IndexTypeEnum.indSecondary
    End With
    lFields.Add(lField)

    lField = lFields.newField
    With lField
      .Name = "IDGBREGISTER3"
      .FType = SAFTypeLibNET.SAFDataType.sdtInteger
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safUpdateCascade) = True
    End With
    lFields.Add(lField)

    lField = lFields.newField
    With lField
      .Name = "GBREGISTER3CAT"
      ' The link field points at a GBREGISTER3CAT instance. Its LinkProperty pairs the target's ID
      ' with this record's IDGBREGISTER3CAT value for the query "ID=<?>".
      .FType = SAFTypeLibNET.SAFDataType.sdtLink
      .LinkObject = "GBREGISTER3CAT"
      .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLinkInstance
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGBREGISTER3CAT"
      End With

    End With
    lFields.Add(lField)

    lField = lFields.newField
    With lField
      .Name = "GBREGISTER3"
      .FType = SAFTypeLibNET.SAFDataType.sdtLink
      .LinkObject = "GBREGISTER3"
      .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLinkInstance
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGBREGISTER3"
      End With

    End With
    lFields.Add(lField)

    ' The base query reads every column of the table that the fields above describe.
    mData.Query = "SELECT * FROM GBREGISTER3CATREL"
  End Sub

  ''' <summary>
  ''' Also used by IsValid to derive the names of the foreign-key fields.
  ''' </summary>
  Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
    Get
      Return "GBRegister3CatRel"
    End Get
  End Property

  Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
    Return mData.Init()
  End Function

  Private Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
    AddNew = mData.AddNew()
  End Function

  Private Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
    Update = mData.Update()
  End Function

  Private Function CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
    Return mData.CancelUpdate()
  End Function

  Private Function Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
    Return mData.Delete()
  End Function

  Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Private Function FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
    Return mData.FirstRec()
  End Function

  Private Function LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
    Return mData.LastRec()
  End Function

  Private Function PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
    Return mData.PrevRec()
  End Function

  Private Function NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
    Return mData.NextRec()
  End Function

  Private ReadOnly Property Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
    Get
      Return mData.Count()
    End Get
  End Property

  Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  Private Property Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)
      Dim lPos As Integer
      ' Non-string objects are stored by reference assignment. Strings and values go through
      ' let_Field, and names with a dot are handed to the linked object.
      If IsReference(Value) AndAlso Not TypeOf Value Is String Then
        mData.Field(pIndex) = Value
      ElseIf InStr(1, pIndex, ".") > 0 Then
        ' saoCrossObjectIndex is switched on before the nested write and is never switched off here.
        mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
        ' For "GBREGISTER3.NAME" the dot sits at position 12, so Left gives "GBREGISTER3" and Mid
        ' gives "NAME". Only the first dot splits, so "A.B.C" passes "B.C" to the object held in
        ' field A.
        lPos = InStr(1, pIndex, ".")
        ' The field before the dot must hold an ISAFObject, such as one of the link fields;
        ' otherwise the assignment fails with a cast error.
        Dim lObject As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, lPos - 1))
        lObject.Field(Mid(pIndex, lPos + 1)) = Value
      Else
        mData.let_Field(pIndex, Value)
      End If
    End Set
  End Property

  Private Property Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
    Get
      Return mData.Order()
    End Get
    Set(ByVal Value As String)
      mData.Order() = Value
    End Set
  End Property

  Private Property Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
    Get
      Return mData.Filter()
    End Get
    Set(ByVal Value As String)
      mData.Filter() = Value
    End Set
  End Property

  Private Property Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
    Get
      Return mData.Query()
    End Get
    Set(ByVal Value As String)
      mData.Query() = Value
    End Set
  End Property

  Private ReadOnly Property BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  Private Property Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property

  Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
    Get
      Dim lret As SAFParamsTypeLib.ISAFParams

      Select Case index

        ' Describes the table's indexes: clustered on IDGBRegister3, primary on ID, and one
        ' secondary index whose Field_1 is IDGBREGISTER3CAT. A new parameter set is built on each
        ' read.
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoGroupings
          lret = mSAFConnect.Parent.newISAFParams()

          ServFunctions.SAFServFunctions.ParamsValue(lret, New String() {"Clustered"}) = "IDGBRegister3"
          ServFunctions.SAFServFunctions.ParamsValue(lret, New String() {"Primary"}) = "ID"
          ServFunctions.SAFServFunctions.ParamsValue(lret, New String() {"I_GBRegister3CatRel_IDGBREGISTER3CAT", "Field_1"}) = "IDGBREGISTER3CAT"

          Return lret

        Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription
          ' Holds whatever the last failed IsValid stored, or an empty string if none has failed.
          Return mErrorDescription

        ' This object reports saoModified and saoLocked as False whatever mData's own
        ' attributes say.
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoModified
          Return False

        Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoLocked
          Return False

        Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoTransactionID
          ' A fixed constant returned without consulting mData.
          Return 3022

        Case Else
          ' Every other attribute is answered by the engine, including saoUnbound, which IsValid
          ' reads.
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal Value As Object)

      ' Uses the same dispatch as the Field setter: non-string objects by reference assignment,
      ' everything else through let_Attributes.
      If IsReference(Value) AndAlso Not TypeOf Value Is String Then
        mData.Attributes(index) = Value
      Else
        mData.let_Attributes(index, Value)
      End If

    End Set
  End Property

  Private Property Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
    Get
      Return mData.Tag()
    End Get
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property

  Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
      mSAFConnect = Value
      ' mData is created only on the first assignment. Later assignments replace mSAFConnect but
      ' leave mData with the connection it was given.
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        ' Making this wrapper the engine's parent lets the engine refer back to this object rather
        ' than to itself.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored only; it is never passed to mData.
  ''' </summary>
  Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
    Get
      Parent = mParent
    End Get
    Set(ByVal Value As SAFTypeLibNET.ISAFObject)
      mParent = Value
    End Set
  End Property

End Class
