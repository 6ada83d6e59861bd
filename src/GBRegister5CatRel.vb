' Exposes rows of the GBREGISTER5CATREL table, each pairing an IDGBREGISTER5 value with an
' IDGBREGISTER5CAT value, through the ISAFObject interface by wrapping a generic data object
' obtained from the connection. Assigning SAFConnect creates that inner object (mData), points it
' back at this instance and builds its fields and query in InitFields. Almost every other member
' forwards straight to mData, so SAFConnect must be set first. IsValid runs a category check
' before the delegated validation and keeps its own error text. The Attributes getter answers a
' few attributes itself and passes the rest through, while the Field setter routes dotted names
' into linked objects.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Imports Mellaria.SAF.ServFunctions

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<ComVisible(True),
ClassInterface(ClassInterfaceType.None),
ProgId("GBRegister5CatRel_NET.GBRegister5CatRel"),
ComDefaultInterface(GetType(ISAFObject))>
Partial Public Class GBRegister5CatRel
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    '	******************************************************************************
    '	Section.FIELD.Indexes
    '	id		PK
    '	******************************************************************************
    '	*************************************************************
    '	** DATA section
    '	*************************************************************

    'OGGETTO CONNESSIONE
    Dim mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect

    'OGGETTO DATI PRIVATI DELLA CLASSE DI LOGICA
    Dim mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Only the Parent property stores and returns this; no other member of this class reads it.
    ''' </summary>
    Dim mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject

    'VARIABILE OGGETTO ERRORE COMPOSTO DA:
    'MESSAGGIO DI ERRORE DESCRITTIVO
    Dim mErrorDescription As String = ""
    '	*************************************************************
    '	** METHODS section
    '	*************************************************************



    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get

            ' The category check runs only when saoUnbound is not set.
            If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.saoUnbound)) Then
                'CONTROLLO LE CATEGORIE
                Dim mPrefix As String = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 6)
                ' mPrefix drops the last six characters of the type name. "GBRegister5CatRel" (17
                ' characters) becomes "GBRegister5" (11), so the fields read are IDGBRegister5 and
                ' IDGBRegister5Cat. These differ only in case from the IDGBREGISTER5 and
                ' IDGBREGISTER5CAT fields defined in InitFields.
                With mData
                    ' The category check runs only when both ids are nonzero. A row with either id
                    ' still 0 skips it and goes straight to the delegated validation below.
                    If CInt(.Field("ID" & mPrefix)) <> 0 AndAlso CInt(.Field("ID" & mPrefix & "Cat")) <> 0 Then
                        ' CheckCategory receives the connection, the prefix and both ids. A False
                        ' result makes validation fail with the translated Err_CatRel text.
                        If Not SAFServFunctions.CheckCategory(mSAFConnect, mPrefix, CInt(.Field("ID" & mPrefix)), CInt(.Field("ID" & mPrefix & "Cat"))) Then
                            ' The text goes to mErrorDescription, which callers read back
                            ' through the saoErrorDescription attribute. Returning here skips the
                            ' framework validation.
                            mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                            Return False
                        End If
                    End If
                End With
            End If

            With mData

                ' This is the inner object's own validation. On failure its error text is copied
                ' into mErrorDescription, because the saoErrorDescription getter below returns
                ' that field rather than asking mData.
                ISAFObject_IsValid = .IsValid
                If ISAFObject_IsValid = False Then
                    mErrorDescription = .Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                End If

                ' With no current record (EOF) the object reports itself valid, whatever
                ' mData.IsValid returned.
                If .EOF Then ISAFObject_IsValid = True

            End With
        End Get

    End Property

    ''' <summary>
    ''' Forwards a named command to mData. When params is Nothing, a new params object is built, and
    ''' because params is ByRef the caller gets that object back.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0 means no id. Otherwise the id is stored under the path {"ID", "1"}, and 0
            ' is passed on below since the id already travels inside params.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, {"ID", "1"}) = pID
            End If
        End If

        Return mData.Execute(name, params, 0)

    End Function

    ''' <summary>
    ''' Called once, from the SAFConnect setter, right after mData is created. It clears any
    ''' existing field list, adds six fields and sets the base query.
    ''' </summary>
    Private Sub InitFields()
        Dim mField As ISAFField

        'Ricerco l'oggetto Fields
        With mData.Fields
            .Clear()

            'ID INT AUTOINCREMENT PRIMARY KEY
            mField = .newField()
            With mField
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(mField)

            ' SYS_FLAGS is a text field with no index.
            mField = .newField()
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(mField)

            mField = .newField()
            With mField
                ' This is the category side of the link. Its indSecondary index corresponds to
                ' I_GBRegister5CatRel_IDGBREGISTER5CAT reported by the saoGroupings attribute.
                .Name = "IDGBREGISTER5CAT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
                .IndexType = IndexTypeEnum.indSecondary
            End With
            .Add(mField)

            mField = .newField()
            With mField
                ' This is the entry side of the link. It has no index type here because the
                ' saoGroupings attribute declares it as the clustered key.
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
            End With
            .Add(mField)

            ' A link field pointing to a GBREGISTER5CAT instance. Its LinkProperty names the
            ' target's ID and this row's IDGBREGISTER5CAT, the two sides of the ID=<?> link query.
            ' The Field setter casts such a field's value to ISAFObject when a dotted name like
            ' "GBREGISTER5CAT.X" is assigned.
            mField = .newField()
            With mField
                .Name = "GBREGISTER5CAT"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GBREGISTER5CAT"
                .LinkAttributes = LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5CAT"
                End With
            End With
            .Add(mField)

            ' The same kind of link field, pairing the GBREGISTER5 target's ID with this row's
            ' IDGBREGISTER5.
            mField = .newField()
            With mField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(mField)
        End With
        ' The base query reads the whole table; the Query, Filter and Order properties can change
        ' what is read later.
        mData.Query = "SELECT * FROM GBREGISTER5CATREL"
    End Sub

    '	*************************************************************
    '	** PROPERTIES section
    '	*************************************************************

    Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' IsValid derives its field prefix from this text, so changing it changes which fields
            ' the category check reads.
            ISAFObject_SAFType = "GBRegister5CatRel"
        End Get
    End Property

    ''' <summary>
    ''' This and the navigation and edit members that follow return mData's result unchanged.
    ''' Calling any of them before SAFConnect has been set reaches a Nothing mData and throws.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        ISAFObject_Update = mData.Update()

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' All three flags are passed to mData exactly as given, defaults included.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    '21/02/2014 tolto "ByRef" da "Optional ByVal start As Object = Nothing"
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        ' rows defaults to -1 and the other arguments to Nothing and True; all are handed to mData
        ' unchanged.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always come straight from mData; writes choose a path by value type and by whether the
    ''' name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for strings, so strings are excluded here. Object values
            ' are assigned by reference, and every other value goes through the let_ path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' m is the position of the first dot. For "GBREGISTER5.Name", m is 12, Left gives
                ' the link field "GBREGISTER5" and Mid from 13 gives "Name". Any later dots stay
                ' in the inner name, which the linked object's own Field setter handles.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Sets saoCrossObjectIndex on mData before the linked write; nothing in this
                    ' class clears it again.
                    mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True) 'NON DEVO CONTROLLARLO
                    Dim m As Integer = InStr(1, pIndex, ".")
                    'Ricerco l'oggetto 
                    With CType(mData.Field(Left(pIndex, m - 1)), ISAFObject)
                        .Field(Mid(pIndex, m + 1)) = value
                    End With
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If

        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal pValue As String)
            mData.Query = pValue
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get


            ' Five attributes are answered here without asking mData; every other index falls
            ' through to Case Else.
            Select Case index

                Case ISAFObjectAttributeEnum.saoGroupings
                    ' A new params object is built on each read to describe the index layout.
                    ' IDGBRegister5 is the clustered key, ID is the primary key, and the secondary
                    ' index I_GBRegister5CatRel_IDGBREGISTER5CAT has IDGBREGISTER5CAT as its only
                    ' field.
                    Dim mInfos As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(mInfos, {"Clustered"}) = "IDGBRegister5"
                    SAFServFunctions.ParamsValue(mInfos, {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(mInfos, {"I_GBRegister5CatRel_IDGBREGISTER5CAT", "Field_1"}) = "IDGBREGISTER5CAT"
                    ISAFObject_Attributes = mInfos

                ' Returns the text set by IsValid, either the category error or the text copied
                ' from mData, never mData's current value.
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    ISAFObject_Attributes = mErrorDescription

                ' saoModified and saoLocked are always reported off for this object, and mData
                ' is not asked.
                Case ISAFObjectAttributeEnum.saoModified
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.saoLocked
                    ISAFObject_Attributes = False

                ' This fixed number is returned as is on every read.
                Case ISAFObjectAttributeEnum.saoTransactionID
                    ISAFObject_Attributes = 3024

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same reference-or-value split as the Field setter. Every index goes to mData,
            ' including saoErrorDescription, whose getter above reads mErrorDescription instead.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If

        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment, when mData is still Nothing, builds the inner object. It sets
    ''' Parent to Me so mData holds this wrapper, hands it the connection and runs InitFields. Later
    ''' assignments replace only mSAFConnect, and mData keeps the connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the parent as given; it is not passed to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property
    '	*************************************************************
    '	** LIFE section
    '	*************************************************************

End Class
'******************************* END OF CODE ********************************** 
