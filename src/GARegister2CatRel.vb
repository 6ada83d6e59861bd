' Exposes a COM-visible record object for the GAREGISTER2CATREL table, whose rows link a
' GAREGISTER2 record to a GAREGISTER2CAT record. Nearly every ISAFObject member forwards to an
' inner data object, mData, which the connection supplies. SAFConnect must be assigned first,
' because that is the only place mData is created and its fields and query are set up. Until then
' every forwarding member dereferences Nothing and throws. The wrapper changes behaviour in only a
' few places: IsValid adds a category check, and Attributes answers some keys itself.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices

<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("GARegister2CatRel_NET.GARegister2CatRel")> _
Public Class GARegister2CatRel
    Implements ISAFObject

    ''' <summary>
    ''' Assigned through the SAFConnect property; used to create mData, build parameter sets and
    ''' translate error text.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner data object that does the real work; created once, on the first SAFConnect assignment,
    ''' with this wrapper as its Parent.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Only stored and returned by the Parent property; it is never handed to mData.
    ''' </summary>
    Dim mParent As ISAFObject

    ''' <summary>
    ''' Last validation error; set only by IsValid and read back through the saoErrorDescription
    ''' attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim vRes As Boolean
            ' Unbound objects skip the category check and go straight to the inner validation.
            If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.saoUnbound)) Then
                Dim t As String
                ' Strips the trailing six characters ("CatRel") from the type name, so t becomes
                ' "GARegister2". This builds the field names "IDGARegister2" and
                ' "IDGARegister2Cat".
                t = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 6)
                With mData
                    ' The category check runs only when both link IDs are set; a zero in either
                    ' one skips it.
                    If CInt(.Field("ID" & t)) <> 0 AndAlso CInt(.Field("ID" & t & "Cat")) <> 0 Then
                        ' If the record's category does not fit the register entry, a translated
                        ' message is stored and False is returned at once, so mData.IsValid is not
                        ' called.
                        If Not CheckCategory(mSAFConnect, t, CInt(.Field("ID" & t)), CInt(.Field("ID" & t & "Cat"))) Then
                            mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel")
                            Return False
                        End If
                    End If
                End With
            End If
            vRes = mData.IsValid
            ' The inner object's error text is copied here so that saoErrorDescription, which
            ' reads mErrorDescription, reports it.
            If Not vRes Then mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription))
            ' At end of file the result is True even if the inner check failed. The error text
            ' from the line above is still kept.
            If mData.EOF Then Return True
            Return vRes
        End Get
    End Property

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' params is ByRef, so a set created here goes back to the caller. pID is stored only when
        ' it is non-zero and only into a newly created set.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' There are no names of its own, so every command goes to mData with the prepared
        ' parameters.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    Private Sub InitFields()
        With mData.Fields
            ' Clear first, so a repeat call rebuilds the field list and does not add duplicate
            ' fields.
            .Clear()
            Dim mField As ISAFField

            mField = .newField
            With mField
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' Unique, system, no-copy primary key of the relation row.
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "IDGAREGISTER2CAT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' safUpdateCascade is set on both link IDs.
                .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
                ' The secondary index on the category ID matches the
                ' I_GARegister2CatRel_IDGAREGISTER2CAT grouping reported by Attributes.
                .IndexType = IndexTypeEnum.indSecondary
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
            End With
            .Add(mField)


            mField = .newField
            With mField
                .Name = "GAREGISTER2CAT"
                .FType = SAFDataType.sdtLink
                ' Link field that resolves the category record. The "<?>" in LinkQuery is filled
                ' from the link property, whose value names the source field IDGAREGISTER2CAT.
                .LinkObject = "GAREGISTER2CAT"
                .LinkAttributes = LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2CAT"
                End With
            End With
            .Add(mField)


            mField = .newField
            With mField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.sdtLink
                ' Same pattern as the category link, resolving the register record from
                ' IDGAREGISTER2.
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(mField)

            ' Loads every column and row of the relation table; callers narrow the result through
            ' Filter, Order or Query.
            mData.Query = "SELECT * FROM GAREGISTER2CATREL"
        End With
    End Sub

    Private ReadOnly Property ISAFObject_SAFType As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' IsValid relies on this exact string, because it derives its field-name prefix by
            ' cutting off the last six characters.
            Return "GARegister2CatRel"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' This and the navigation and editing members below pass straight through to mData and
        ' return its result unchanged.
        Return mData.Init
    End Function


    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
                                        Optional ByVal deep As Boolean = False, _
                                        Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, _
                                     Optional ByVal direction As SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.safFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, _
                                        Optional ByVal start As Object = Nothing, _
                                        Optional ByVal fields As Object = Nothing, _
                                        Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get

        Set(ByVal value As Object)
            ' Object values, apart from strings, are assigned by reference. This check comes
            ' first, so a dotted name with an object value still goes to mData directly.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' saoCrossObjectIndex is set on mData before the field on the linked object is
                ' written.
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                Dim i As Integer
                Dim mObj As ISAFObject
                i = InStr(1, pIndex, ".")
                ' The part before the dot must name a link field that returns an ISAFObject, such
                ' as GAREGISTER2 or GAREGISTER2CAT. The rest of the name, which may contain
                ' further dots, is assigned on that object.
                mObj = CType(mData.Field(Left(pIndex, i - 1)), ISAFObject)
                mObj.Field(Mid(pIndex, i + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim mParams As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.saoGroupings
                    ' Builds a new parameter set on each read, describing the clustered, primary
                    ' and secondary index layout of the table.
                    mParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(mParams, "Clustered") = "IDGARegister2"
                    ParamsValue(mParams, "Primary") = "ID"
                    ParamsValue(mParams, "I_GARegister2CatRel_IDGAREGISTER2CAT", "Field_1") = "IDGAREGISTER2CAT"
                    Return mParams
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' Returns the wrapper's own error text, not mData's.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.saoModified
                    ' This object always reports saoModified and saoLocked as False, whatever the
                    ' data object holds.
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ' Reports this object's type code as an integer in place of a transaction ID.
                    Return CInt(ISAFObjectTypeEnum.SAFObjectTypeGAREGISTER2CATREL)
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Same split as in the Field setter: object values other than strings go through
            ' property assignment, and everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            ' mData is created only on the first assignment. Later assignments replace mSAFConnect
            ' here but leave mData with the connection it got at creation.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Setting Parent to this wrapper lets the inner object refer back to the public
                ' object and not to itself.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs after mData has its connection, so the field definitions and query are set
                ' on a fully wired object.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class
