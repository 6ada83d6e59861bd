' A COM-visible wrapper that presents the relation rows between GBREGISTER2 records and
' GBREGISTER2CAT categories through ISAFObject, forwarding nearly every member to an inner
' ISAFObject held in mData. Assigning SAFConnect must come first: it obtains mData from the
' connection, makes this wrapper its parent, and defines the fields and query, so every other
' member that touches mData or mSAFConnect needs it. IsValid adds a category check in front of
' mData's own validation, Attributes answers some keys locally, and the Field setter routes dotted
' names into linked objects. Option Compare Text makes the Select Case and InStr comparisons here
' case-insensitive.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<Global.System.Runtime.InteropServices.ProgId("GBRegister2CatRel_NET.GBRegister2CatRel"), _
Global.System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), _
Global.System.Runtime.InteropServices.ClassInterface(Global.System.Runtime.InteropServices.ClassInterfaceType.None), _
Global.System.Runtime.InteropServices.ComVisible(True)> _
Public Class GBRegister2CatRel
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property, which also builds mData the first time it runs.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the storage, navigation and validation work, and to which most
    ''' members forward.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; mData's own parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty, so saoErrorDescription returns "" before any validation has run.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim mIsValid As Boolean

            ' Unbound objects skip the category check and go straight to the generic validation.
            If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.saoUnbound)) Then
                Dim BaseName As String
                Dim mo As ISAFObject

                ' Strips the six-character "CatRel" suffix from SAFType: "GBRegister2CatRel" has
                ' 17 characters, so Left(…, 11) gives "GBRegister2". The fields read below are
                ' then "IDGBRegister2" and "IDGBRegister2Cat". Renaming SAFType changes these
                ' field names.
                BaseName = Left(SAFType, Len(SAFType) - 6)
                mo = mData
                ' The category check runs only when both the register ID and the category ID are
                ' nonzero, so a row with either one unset goes on to the generic validation.
                If CInt(mo.Field("ID" & BaseName)) <> 0 Then
                    If CInt(mo.Field("ID" & BaseName & "Cat")) <> 0 Then
                        ' A failed check returns False at once with the translated message, and
                        ' mData.isValid is not consulted.
                        If ServFunctions.SAFServFunctions.CheckCategory(mSAFConnect, BaseName, CInt(mo.Field("ID" & BaseName)), CInt(mo.Field("ID" & BaseName & "Cat"))) = False Then
                            mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                            IsValid = False
                            Exit Property
                        End If
                    End If
                End If
                mo = Nothing
            End If

            mIsValid = mData.isValid
            ' Copied here because reading saoErrorDescription returns mErrorDescription instead of
            ' asking mData.
            If mIsValid = False Then mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription))
            ' At EOF the result is True whatever mData reported, although mErrorDescription may
            ' already have been overwritten above.
            If mData.EOF Then
                IsValid = True
            Else
                IsValid = mIsValid
            End If

        End Get
    End Property

    ''' <summary>
    ''' params is ByRef, so a params object created here is handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is written under the path {"ID", "1"} only when nonzero and only into params
            ' created here, so a caller that passes its own params has pID ignored.
            If pID <> 0 Then ServFunctions.SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
        End If

        ' The Select has only Case Else, so every command name goes to mData.Execute. A command
        ' handled locally would need a Case placed ahead of it.
        Select Case name

            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function

    Private Sub InitFields()
        Dim mFields As ISAFFields
        Dim mField As ISAFField

        mFields = mData.Fields
        ' Clearing first means the field list is rebuilt from scratch, not appended to. SAFConnect
        ' calls this only once, when mData is first created.
        mFields.Clear()

        'Codice
        mField = mFields.newField
        With mField
            .name = "ID"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.safSystem) = True
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            ' ID is the unique key and the value reported as "Primary" under saoGroupings.
            .IndexType = IndexTypeEnum.indUnique
        End With
        mFields.add(mField)

        'Flags
        mField = mFields.newField
        With mField
            .name = "SYS_FLAGS"
            .FType = SAFDataType.sdtText
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
        End With
        mFields.add(mField)

        'Codice
        mField = mFields.newField
        With mField
            .name = "IDGBREGISTER2CAT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
            ' This non-unique index matches the I_GBRegister2CatRel_IDGBREGISTER2CAT entry
            ' reported by saoGroupings.
            .IndexType = IndexTypeEnum.indSecondary
        End With
        mFields.add(mField)

        'Codice
        mField = mFields.newField
        With mField
            .name = "IDGBREGISTER2"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
        End With
        ' No IndexType here; this column is reported as the clustered key under saoGroupings
        ' instead.
        mFields.add(mField)

        'Link Category
        mField = mFields.newField
        With mField
            .name = "GBREGISTER2CAT"
            ' Link fields refer to another object type. LinkProperty pairs that object's ID with
            ' this row's IDGBREGISTER2CAT column. The Field setter reads such a field as an
            ' ISAFObject when given a dotted name.
            .FType = SAFDataType.sdtLink
            .LinkObject = "GBREGISTER2CAT"
            .LinkAttributes = LinkAttributeEnum.safLinkInstance
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER2CAT"
            End With
        End With
        mFields.add(mField)

        'Link Register
        mField = mFields.newField
        With mField
            .name = "GBREGISTER2"
            .FType = SAFDataType.sdtLink
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.safLinkInstance
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        mFields.add(mField)

        ' The query is set after all fields are defined, and it reads the whole GBREGISTER2CATREL
        ' table.
        mData.Query = "SELECT * FROM GBREGISTER2CATREL"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' IsValid derives the field names it checks from this constant.
            Return "GBRegister2CatRel"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        ' Init and the members below it pass straight to mData and return its result unchanged.
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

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
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Property prop(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            prop = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings go through the Field setter, and strings and
            ' value types go through let_Field. Strings are excluded because they are reference
            ' types in .NET. An object value therefore never takes the dotted-name route.
            If IsReference(value) = True AndAlso TypeOf value Is String = False Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The change lands in the linked object, not in this row's fields, so this object
                ' is flagged with saoCrossObjectIndex first.
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                Dim mo As ISAFObject
                Dim nIndex As Integer

                ' For "GBREGISTER2.ID", InStr returns 12, Left(…, 11) yields the link field
                ' "GBREGISTER2", and Mid from 13 yields "ID" on the linked object.
                nIndex = InStr(1, pIndex, ".")
                mo = mData.Field(Left(pIndex, nIndex - 1))
                mo.Field(Mid(pIndex, nIndex + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property filter() As String Implements ISAFObject.Filter
        Get
            filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property bookmark() As Object Implements ISAFObject.Bookmark
        Get
            bookmark = mData.bookmark
        End Get
        Set(ByVal value As Object)
            mData.bookmark = value
        End Set
    End Property

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim mParams As ISAFParams

            Select Case index
                Case ISAFObjectAttributeEnum.saoGroupings
                    ' A new params object is built on every read, so a caller's changes to a
                    ' returned grouping set do not carry over to the next read.
                    mParams = mSAFConnect.Parent.newISAFParams()
                    ServFunctions.SAFServFunctions.ParamsValue(mParams, New String() {"Clustered"}) = "IDGBRegister2"
                    ServFunctions.SAFServFunctions.ParamsValue(mParams, New String() {"Primary"}) = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(mParams, New String() {"I_GBRegister2CatRel_IDGBREGISTER2CAT", "Field_1"}) = "IDGBREGISTER2CAT"
                    Attributes = mParams

                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ' The message comes from this wrapper and was set by IsValid, not taken from
                    ' mData at read time.
                    Return mErrorDescription

                ' These attributes return fixed values here and are never taken from mData.
                Case ISAFObjectAttributeEnum.saoModified
                    Attributes = False

                Case ISAFObjectAttributeEnum.saoLocked
                    Attributes = False

                Case ISAFObjectAttributeEnum.saoTransactionID
                    Attributes = 3017

                Case Else
                    ' Every other attribute is read from mData.
                    Attributes = mData.Attributes(index)

            End Select
        End Get
        Set(ByVal value As Object)
            ' This uses the same split as the Field setter: non-string object references use the
            ' Attributes setter, and everything else uses let_Attributes. Every write goes to
            ' mData, so writing one of the locally answered keys does not change what the getter
            ' returns.
            If IsReference(value) = True AndAlso TypeOf value Is String = False Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)

            mSAFConnect = value
            ' Only the first assignment creates and configures mData. Later assignments replace
            ' mSAFConnect alone, and mData keeps the connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The parent is set before the connection, so mData already refers back to this
                ' wrapper when it receives mSAFConnect.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                Call InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' The value is only stored and is not passed on to mData.
            mParent = value
        End Set
    End Property
End Class
