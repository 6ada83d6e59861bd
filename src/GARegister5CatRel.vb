' GARegister5CatRel is a COM-visible record object that holds an inner record object from the
' connection and passes most ISAFObject members straight to it. The first assignment to SAFConnect
' creates that inner object, makes this object its parent and builds its field list and query
' through InitFields. SAFConnect must therefore be set before any other member is used, because
' until then mData is Nothing. The class adds its own behaviour in only a few places: a category
' check in IsValid, dotted field names in the Field setter, and several attribute values that
' Attributes answers itself instead of asking the inner object.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the object
''' only through ISAFObject, its default interface, and create it by the ProgId given here.
''' </summary>
<ProgId("GARegister5CatRel_NET.GARegister5CatRel"), ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class GARegister5CatRel

    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Called only from the SAFConnect setter, right after mData is created. Clear empties the list
    ''' first, so the field list is rebuilt rather than appended to. Each field is configured on the
    ''' object that newField returns and becomes part of the list only when Add is called.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As Mellaria.SAF.SAFTypeLibNET.ISAFField

        With mData.Fields
            .Clear()

            ' ID is the system, no-copy, uniquely indexed key; saoGroupings names it as the
            ' primary key.
            fld = .newField
            With fld
                .Name = "ID"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtInteger
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtText
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)

            ' The two integer columns hold the keys that IsValid checks against each other and
            ' that the two link fields below read.
            fld = .newField
            With fld
                .Name = "IDGAREGISTER5CAT"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtInteger
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safUpdateCascade) = True

                ' The secondary index here pairs with the I_GARegister5CatRel_IDGAREGISTER5CAT
                ' entry returned for saoGroupings.
                .IndexType = IndexTypeEnum.indSecondary
            End With
            .Add(fld)

            fld = .newField
            With fld
                ' No IndexType is set on this column; it appears as the clustered key only in the
                ' saoGroupings attribute.
                .Name = "IDGAREGISTER5"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtInteger
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safNoCopy) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safUpdateCascade) = True

            End With
            .Add(fld)

            ' A link field does not hold a stored value. Reading Field("GAREGISTER5CAT") gives the
            ' linked object, and the Field setter's dotted form writes into it through this field.
            fld = .newField
            With fld
                .Name = "GAREGISTER5CAT"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLink
                ' The LinkProperty pairs the linked object's ID with this row's IDGAREGISTER5CAT
                ' column, which fills the ID=<?> query.
                .LinkObject = "GAREGISTER5CAT"
                .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5CAT"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GAREGISTER5"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLink
                ' Same link pattern as GAREGISTER5CAT, keyed on the IDGAREGISTER5 column.
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(fld)
        End With

        ' The Query setter below can replace this whole-table query later; Filter and Order are
        ' kept separately on mData.
        mData.Query = "SELECT * FROM GAREGISTER5CATREL"

    End Sub

#Region "Implementación de ISAFObject"

    ''' <summary>
    ''' Set by the SAFConnect setter; IsValid, Execute and Attributes use its Parent to translate
    ''' text and to build params objects.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' The inner record object that does the real work. It stays Nothing until SAFConnect is first
    ''' set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned here. The inner object's parent is this class, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only by IsValid when a check fails; Attributes returns it for saoErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""

    Public ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' The category check is skipped while saoUnbound is set. When it fails, it
            ' returns before the engine's own validation runs.
            If Not mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoUnbound) Then
                ' Strips the trailing "CatRel" from SAFType. "GARegister5CatRel" has 17
                ' characters, and 17 - 6 = 11 gives "GARegister5", so the fields read are
                ' IDGARegister5 and IDGARegister5Cat.
                Dim Prefix As String = Left(SAFType, Len(SAFType) - 6)
                With mData
                    ' AndAlso stops early, so CheckCategory runs only when both ids are nonzero.
                    ' For example, with IDGARegister5 = 12 and IDGARegister5Cat = 0, as on a new
                    ' row whose category has not been filled in, the check is skipped and
                    ' validation moves on to mData.
                    If CInt(.Field("ID" & Prefix)) <> 0 AndAlso CInt(.Field("ID" & Prefix & "Cat")) <> 0 AndAlso _
                            Not SAFServFunctions.CheckCategory(mSAFConnect, Prefix, .Field("ID" & Prefix), .Field("ID" & Prefix & "Cat")) Then
                        ' The message text comes from the host's Translate under the key
                        ' Err_CatRel, so its wording depends on the host's translations.
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel")
                        Return False
                    End If
                End With

            End If

            ' Assigning to the property name sets the value that is returned, and the lines below
            ' read it back.
            IsValid = mData.IsValid

            ' The field is written only on failure, so after a later successful check it still
            ' holds the previous message.
            If Not IsValid Then
                ' Keeps the engine's message so that Attributes(saoErrorDescription) can
                ' return it.
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription)
            End If

            ' With no current record this returns True even when mData.IsValid returned False and
            ' its message was already copied; otherwise the result is mData's.
            If mData.EOF Then Return True

        End Get
    End Property

    ''' <summary>
    ''' When params is omitted, a fresh params object is built and handed back through ByRef. A
    ''' nonzero pID, negative values included since any nonzero Integer is True in the If, is stored
    ''' under "ID". When the caller supplies params, pID is ignored.
    ''' </summary>
    Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If

        Return mData.Execute(name, params)

    End Function

    ''' <summary>
    ''' IsValid derives the prefix of its column names from this string, so changing it changes
    ''' which fields are checked.
    ''' </summary>
    Public ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "GARegister5CatRel"
        End Get
    End Property

    ''' <summary>
    ''' Init through NextRec, together with Count, forward to mData unchanged and return its result.
    ''' Each of them needs SAFConnect to have been set first.
    ''' </summary>
    Public Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Init = mData.Init
    End Function

    Public Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Public Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Update = mData.Update
    End Function

    Function CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Public Function Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Public Function FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Public Function LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Public Function PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Public Function NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Public ReadOnly Property Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The three flags go to mData exactly as received; this class adds nothing to a requery.
    ''' </summary>
    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Public Function Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Public Function ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Public ReadOnly Property LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Public ReadOnly Property Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter passes any name, dotted ones included, to mData unchanged; only the setter splits
    ''' names at a dot.
    ''' </summary>
    Public Property Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' A reference value other than a String takes this first branch even when the name
            ' contains a dot, so it is assigned as a whole to the named field and never split.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                Dim pos As Integer = InStr(1, pIndex, ".")
                With CType(mData.Field(Left(pIndex, pos - 1)), Mellaria.SAF.SAFTypeLibNET.ISAFObject)
                    .Field(Mid(pIndex, pos + 1)) = Value
                End With
            Else
                ' Plain values go through let_Field.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Public Property Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Public Property Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Query replaces the SELECT that InitFields assigned.
    ''' </summary>
    Public Property Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Public ReadOnly Property BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Public Property Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Public Property Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the physical layout: rows clustered by IDGARegister5, the primary key
                ' on ID, and one secondary index on IDGAREGISTER5CAT. A new params object is built
                ' on every call.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoGroupings
                    ' A new params object is built on every read, so changes a caller makes to it
                    ' are not kept.
                    Dim qParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                    qParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(qParams, "Clustered") = "IDGARegister5"
                    SAFServFunctions.ParamsValue(qParams, "Primary") = "ID"
                    ' The three-argument ParamsValue stores Field_1 under the index name
                    ' I_GARegister5CatRel_IDGAREGISTER5CAT.
                    SAFServFunctions.ParamsValue(qParams, "I_GARegister5CatRel_IDGAREGISTER5CAT", "Field_1") = "IDGAREGISTER5CAT"
                    Attributes = qParams

                ' This returns the copy kept by IsValid, not mData's own attribute, so an error
                ' reported only by mData, for example from Update, is not visible here until
                ' IsValid copies it.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription
                    Attributes = mErrorDescription

                ' saoModified and saoLocked are fixed to False here and are not taken from the
                ' engine.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoModified
                    Attributes = False

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoLocked
                    Attributes = False

                ' A fixed number returned on every read; mData is not consulted.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saoTransactionID
                    Attributes = 3037

                Case Else
                    ' Any index not handled above is answered by mData.
                    Attributes = mData.Attributes(index)

            End Select
        End Get

        Set(ByVal Value As Object)
            ' Every index is written to mData, including those the getter answers itself. For
            ' example, after setting saoModified to True, reading it here still gives False.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Public Property Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Public Property SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' The connection is always replaced. The inner object is created, parented and given
            ' its fields only on the first assignment, so later assignments leave mData with the
            ' first connection and the fields unchanged. Assigning Nothing before any connection
            ' has been set fails at GetISAFObjectImpl.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on mData before InitFields so that its field list
                ' is built on a fully attached object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()

            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's parent for this object only; mData keeps this class as its parent.
    ''' </summary>
    Public Property Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
