' A COM-visible business object for GBREGISTER4CATREL rows, each pairing a GBREGISTER4 record with
' a GBREGISTER4CAT category. It gets a generic ISAFObject implementation from the connection,
' holds it in mData, and passes most ISAFObject members straight to it. SAFConnect must be set
' first, because that setter creates mData, defines the fields and sets the query that every other
' member relies on. The class adds a category check in IsValid, dotted nested assignment in Field,
' and fixed answers for a few attributes.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject.
''' </summary>
<ProgId("GBRegister4CatRel_NET.GBRegister4CatRel"), _
ComVisible(True), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject))> _
Public Class GBRegister4CatRel
    Implements ISAFObject


    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The delegate that holds the data. It stays Nothing until the SAFConnect setter runs, so any
    ''' member called before then fails on a null reference.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last validation message. IsValid writes it and the saoErrorDescription attribute
    ''' reads it.
    ''' </summary>
    Private mErrorDescription As String = ""
    Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim result As Boolean
            ' When the shared object is flagged saoUnbound, the category check is skipped and
            ' validation goes straight to mData.
            If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.saoUnbound)) Then
                ' SAFType is "GBRegister4CatRel", which is 17 characters, so 17 - 6 = 11 gives
                ' hostTable "GBRegister4". The fields checked are therefore "IDGBRegister4" and
                ' "IDGBRegister4Cat".
                Dim hostTable As String = Left(Me.SAFType, Len(Me.SAFType) - 6)
                With mData
                    ' AndAlso means CheckCategory is called only when both IDs are nonzero. A row
                    ' with either ID still 0 skips the category check and goes on to mData's own
                    ' validation.
                    If CInt(.Field("ID" & hostTable)) <> 0 AndAlso CInt(.Field("ID" & hostTable & "Cat")) <> 0 _
                        AndAlso Not CheckCategory(mSAFConnect, hostTable, _
                        CInt(.Field("ID" & hostTable)), _
                        CInt(.Field("ID" & hostTable & "Cat"))) Then
                        ' Returning here leaves mData.IsValid unrun, so the only error reported is
                        ' the translated category message.
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.salUser, SAFLanguageEnum.salSystem)
                        Return False
                    End If
                End With
            End If
            result = mData.IsValid()
            ' Copies mData's message so that the saoErrorDescription branch of Attributes can
            ' return it.
            If Not result Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
            ' At EOF the result is True even when mData reported invalid. In that case the message
            ' set just above stays in mErrorDescription.
            If mData.EOF Then Return True
            Return result
        End Get
    End Property
    ''' <summary>
    ''' The pID argument is used only when the caller passes no params. Because params is ByRef, a
    ''' caller who passed Nothing gets back the newly created params object.
    ''' </summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ' Stores pID through ParamsValue under "ID" and "1". A zero pID leaves the new
                ' params empty.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' The Select has only a Case Else, so every command name goes unchanged to mData.Execute.
        Select Case name
            Case Else
                Execute = mData.Execute(name, params)

        End Select
    End Function
    ''' <summary>
    ''' Called once, from the first SAFConnect assignment. Clear removes any earlier definition,
    ''' then six fields are added: the key, SYS_FLAGS, two integer foreign keys and two link fields
    ''' built on those keys. The table query is set last.
    ''' </summary>
    Private Sub InitFields()

        Dim lField As ISAFField
        With mData.Fields

            .Clear()

            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' A unique index on ID, which the saoGroupings attribute reports as the primary
                ' grouping.
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER4CAT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                ' Both foreign-key fields carry safNoCopy and safUpdateCascade.
                .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
                ' A secondary index on the category key. It matches the
                ' I_GBRegister4CatRel_IDGBREGISTER4CAT entry that Attributes returns for
                ' saoGroupings.
                .IndexType = IndexTypeEnum.indSecondary
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .Attributes(ISAFFieldAttributeEnum.safUpdateCascade) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GBREGISTER4CAT"
                ' A link field holds no column of its own. It resolves a GBREGISTER4CAT instance
                ' through LinkQuery, and its LinkProperty pairs the target's ID with this row's
                ' IDGBREGISTER4CAT.
                .FType = SAFDataType.sdtLink
                .LinkObject = "GBREGISTER4CAT"
                .LinkAttributes = LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4CAT"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' The same pattern as the category link, keyed on IDGBREGISTER4. The dotted form
                ' of the Field setter reads fields like this one as ISAFObject.
                .Name = "GBREGISTER4"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.safLinkInstance
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(lField)

            mData.Query = "SELECT * FROM GBREGISTER4CATREL"
        End With
    End Sub

    ''' <summary>
    ''' IsValid derives its field names from this string by dropping its last six characters.
    ''' Renaming the type therefore changes which fields are checked.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "GBRegister4CatRel"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation, edit, query, bookmark and structure members below add no logic of
    ''' their own. Each returns mData's result for the same arguments.
    ''' </summary>
    Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Update = mData.Update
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
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.safFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults (rows -1, no start, no field list, bookmarks included) are passed on unchanged
    ''' to mData.GetRows.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Public Property Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types in .NET, so they are excluded explicitly. Only real
            ' objects use reference assignment, and plain values go through let_Field.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' saoCrossObjectIndex is switched on before the link field is read for the nested
                ' assignment.
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                ' Splits at the first dot only. For example, "GBREGISTER4.Name" gives lSepIndex
                ' 12. The link field "GBREGISTER4" is read as an object, and "Name" is assigned on
                ' it. Any further dots are left for that object's Field to handle.
                Dim lSepIndex As Integer = InStr(1, pIndex, ".")
                ' The CType requires the part before the dot to name a field whose value is an
                ' ISAFObject, such as the two link fields.
                Dim lISAFObject As ISAFObject = CType(mData.Field(Left(pIndex, lSepIndex - 1)), ISAFObject)
                lISAFObject.Field(Mid(pIndex, lSepIndex + 1)) = Value

            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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

    Public Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new params object on every read. It reports clustering on
                ' IDGBRegister4, the primary key ID, and one secondary index over
                ' IDGBREGISTER4CAT.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "IDGBRegister4"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_GBRegister4CatRel_IDGBREGISTER4CAT", "Field_1") = "IDGBREGISTER4CAT"
                    Attributes = params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saoErrorDescription
                    Attributes = mErrorDescription
                ' saoModified and saoLocked always read False here, whatever mData holds. Only the
                ' getter does this, since the setter passes these indexes on to mData.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same split between object and value as the Field setter. Strings count as
            ' values and go through let_Attributes.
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

    ''' <summary>
    ''' Setting this property is what creates the object's data layer, so it must happen before any
    ''' other member is used.
    ''' </summary>
    Private Property SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            ' mData is created only on the first assignment. Later assignments replace mSAFConnect
            ' but leave mData bound to the connection it was given at creation, with its fields
            ' unchanged.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The wrapped object's Parent is this wrapper, not mParent. mParent is kept
                ' separately by the Parent property.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' The stored value is only returned by the getter and is never passed on to mData.
            mParent = Value
        End Set
    End Property

End Class
