' Wraps an engine record object, obtained from the connection, and forwards navigation, editing,
' querying and most attributes to it. It adds its own field layout, a validity check on Code and
' on category names, and preparation of DXCode, TS and SYS_FLAGS before a write. It also answers
' some attributes itself, such as index groupings, cross-links and the last error message. The
' SAFConnect setter must run before any other member, because it creates the engine object and
' defines its fields. Option Compare Text makes the string comparisons and InStr calls in this
' class case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices

<ProgId("GARegister5Cat_NET.GARegister5Cat"), ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class GARegister5Cat
    Implements ISAFObject
        ''' <summary>
        ''' Set only through the SAFConnect property. It is used for translations, ad hoc queries,
        ''' user options and new parameter sets.
        ''' </summary>
        Private mSAFConnect As ISAFConnect
        ''' <summary>
        ''' Created once, in the SAFConnect setter, and never replaced. Members called before
        ''' SAFConnect is assigned find it Nothing.
        ''' </summary>
        Private mData As ISAFObject
        ''' <summary>
        ''' Only stored and returned here. The engine object's Parent is set to this wrapper
        ''' instead.
        ''' </summary>
        Private mParent As ISAFObject
        ''' <summary>
        ''' Holds the message from the last failed IsValid check or Update. The saoErrorDescription
        ''' attribute returns it.
        ''' </summary>
        Dim mErrorDescription As String = ""

    ''' <summary>
    ''' The checks run in a fixed order: engine validity, then no current record, then a required
    ''' Code, then the duplicate category name test. The first failure stops the checks and leaves
    ''' its message for saoErrorDescription.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The engine's own error is copied so that reading saoErrorDescription on this object
            ' reports it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If

            ' At EOF there is no current record to check, so the object counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' The message joins the two translated texts with no separator between them.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If

            ' Drops the last three characters of the type name, so "GARegister5Cat" (14 chars)
            ' becomes "GARegister5" (11). The query then uses tables GARegister5CatRel and
            ' GARegister5Cat and columns IDGARegister5 and IDGARegister5Cat.
            Dim Tbl As String = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 3)

            ' A blank or all-space Category skips the relation check entirely.
            If Trim(mData.Field("Category")) <> "" Then
                ' Finds any item linked to this category record that is linked, through the
                ' relation table, more than once to categories with this same name. Single quotes
                ' are doubled so the name stays inside the N'' literal. Only whether a row exists
                ' matters, so a forward-only recordset is enough.
                Dim mObj As ISAFObject = mSAFConnect.Parent.InitObject( _
                    "select top 1 A.ID" & Tbl & ", B.Category" & vbCrLf & _
                    "from " & Tbl & "CatRel A with (nolock) inner join " & Tbl & "Cat B with (nolock) on A.ID" & Tbl & "Cat=B.ID" & vbCrLf & _
                    "where B.Category=N'" & Replace(Trim(mData.Field("Category")), "'", "''") & "'" & vbCrLf & _
                    "      and A.ID" & Tbl & " in (select ID" & Tbl & " from " & Tbl & "CatRel where ID" & Tbl & "Cat=" & CStr(mData.Field("ID")) & ")" & vbCrLf & _
                    "group by A.ID" & Tbl & ", B.Category" & vbCrLf & _
                    "having Count(*)>1",, , , SAFRecordSetType.srtForwardOnly)

                ' One row is enough to reject the record, because it names an item that has the
                ' category name twice.
                If Not mObj.EOF Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName") & " " & _
                                        mSAFConnect.Parent.Translate("Err_CatRel")
                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Parameters are built only when the caller passes none. Because params is ByRef, the caller's
    ''' variable receives the new set. A nonzero pID is stored as "ID" under "1", and pID is ignored
    ''' when params are supplied.
    ''' </summary>
    Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' IsValid derives its table names from this string, so changing it changes the tables that the
    ''' category check queries.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GARegister5Cat"
        End Get
    End Property

    ''' <summary>
    ''' Clears the engine's field list and rebuilds it, then sets the base query. It runs once, from
    ''' the SAFConnect setter, right after the engine object is created.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField

        With mData.Fields
            .Clear()
            ' ID is the unique system key. Like SYS_FLAGS and TS, it is marked no-copy.
            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.safSystem) = True
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
                .IndexType = IndexTypeEnum.indUnique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtText
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sdtVarChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "TS"
                .FType = SAFDataType.sdtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.safNoCopy) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DXCODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                ' DXCODE and CODE carry indDunique. The saoGroupings attribute declares a unique
                ' index on each of them.
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CODE"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
                .IndexType = IndexTypeEnum.indDunique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CATEGORY"
                .FType = SAFDataType.sdtVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safSysDef) = True
                .Attributes(ISAFFieldAttributeEnum.safReadOnly) = True
            End With
            .Add(fld)

            ' Object field exposing the related GAREGISTER5CATREL rows. LinkProperty pairs their
            ' IDGAREGISTER5CAT column with this record's ID for the <?> in LinkQuery, and the
            ' flags include cascading.
            fld = .newField
            With fld
                .Name = "GAREGISTER5CATREL"
                .FType = SAFDataType.sdtObject
                .LinkObject = "GAREGISTER5CATREL"
                .LinkAttributes = LinkAttributeEnum.safLinkToMember Or LinkAttributeEnum.safLinkedField Or LinkAttributeEnum.safLinkCascade
                .LinkQuery = "IDGAREGISTER5CAT=<?>"
                With .LinkProperty
                    .Name = "IDGAREGISTER5CAT"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

        End With

        ' Order and Filter are held separately on the engine object. This sets only the base
        ' select.
        mData.Query = "SELECT * FROM GAREGISTER5CAT"
    End Sub
        ' Initializes the internal structures

        Public Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
        End Function

        Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function
        ' Add a new record ready for modification

        Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
            ' A missing DXCode comes from GetDXCode. Otherwise, when the user option
            ' UpdateRegisterXML (default 0) is set, DXCode is overwritten with Code. In all other
            ' cases the existing DXCode is kept.
            If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
                mData.Field("DXCode") = GetDXCode(mData)
            ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If

            ' Stamps the local time on every attempted write, including one that fails the unique
            ' check below.
            mData.Field("TS") = Now
            ' x And (x Xor 256) clears bit 256 and keeps all other bits. For example, 300 becomes
            ' 300 And 44 = 44, and 44 stays 44 And 300 = 44.
            mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

            Dim mError As String
            ' A non-empty returned string is treated as a duplicate or other failure.
            mError = CheckUniqueFields(mData)
            ' On a duplicate the pending changes, including the DXCode and TS set above, are
            ' cancelled. The record is not written, and the message is left in saoErrorDescription
            ' for the caller.
            If mError <> "" Then
                ' The CancelUpdate override is called here, so the cancel goes through the same
                ' path a caller would use.
                ISAFObject_CancelUpdate()
                mData.Attributes(ISAFObjectAttributeEnum.saoItemBlocked) = False
                mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription) = mError
                mErrorDescription = mError
                Return False
            End If
            ' Reached only when the unique check returns an empty string. The engine's result
            ' becomes the result of Update.
            ISAFObject_Update = mData.Update()
    End Function
        ' Add the record to the database. After adding, a new record can be configured.

        Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function
        ' Cancel changes done to the record (before AddNew or Update)

        Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function
        ' Delete a record

        Function ISAFObject_Move(ByVal off As Int32, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' A negative off moves backwards, and start, when given, is the position counted from.
        ISAFObject_Move = mData.Move(off, start)
    End Function
        ' Moves current record pointer (or start) off records (backwards when off is negative)

        Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function
        ' Set the current record to the first one

        Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function
        ' Set the current record to the last one

        Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function
        ' Set the current record to the previous one

        Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function
        ' Set the current record to the next one

        ReadOnly Property ISAFObject_Count() As Int32 Implements ISAFObject.Count
        Get
            Return mData.Count
            End Get
        End Property
        ' Returns the number of records in the object

        Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
        ' Re-query the object based on current criteria

        Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

        Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
        ' Change structure of the object

        ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
            End Get
        End Property
        Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default rows value of -1 is passed through unchanged for the engine to interpret.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
        ' Returns the field values of one or more records as an array

        ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.fields
            End Get
        End Property
        ' Returns the fields of the object

        Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned by reference, whatever the name. Strings and values
            ' go through let_Field, unless the name contains a dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                'subobject
                mData.let_Attributes(ISAFObjectAttributeEnum.saoCrossObjectIndex, True)
                ' For "A.B.C", field "A" must hold an object, and "B.C" is passed whole to it,
                ' where the object may split it again. The cross-object index attribute is set
                ' before that.
                Dim Pos As Integer = InStr(1, pIndex, ".")
                Dim o As ISAFObject = mData.Field(Left(pIndex, Pos - 1))
                o.Field(Mid(pIndex, Pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
        End Property
        ' Sets or returns a field of the record

        Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
        ' Sets or returns the object's order

        Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
        ' Sets or returns the object's filter

        Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
        ' Sets or returns the object's query definition

        ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
            End Get
        End Property
        ' Indicates beginning of object

        ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
            End Get
        End Property
        ' Indicates end of object

        Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
        ' Sets or returns a bookmark for navigation

        Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Some attributes are answered here and never reach the engine. All others are
            ' forwarded.
            Select Case index
                ' Declares the ID field as both clustered and primary key, plus two single-field
                ' unique indexes on DXCODE and CODE.
                Case ISAFObjectAttributeEnum.saoGroupings
                    Dim mParams As ISAFParams = mSAFConnect.Parent.NewISAFParams
                    ParamsValue(mParams, "Clustered") = "ID"
                    ParamsValue(mParams, "Primary") = "ID"
                    ParamsValue(mParams, "U_GARegister5Cat_DXCODE", "Unique") = True
                    ParamsValue(mParams, "U_GARegister5Cat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(mParams, "U_GARegister5Cat_CODE", "Unique") = True
                    ParamsValue(mParams, "U_GARegister5Cat_CODE", "Field_1") = "CODE"
                    Return mParams
                Case ISAFObjectAttributeEnum.saoCrossLinks
                    ' Each row names an object and the column it uses to refer to this record by
                    ' IDGAREGISTER5CAT.
                    Dim Children(,) As Object = {{"GARegister5CatRel", "IDGAREGISTER5CAT", False}, {"BPBalance", "IDGAREGISTER5CAT", False}, {"BPDaybook", "IDGAREGISTER5CAT", False}, {"BPFlow", "IDGAREGISTER5CAT", False}, {"BPGLedger", "IDGAREGISTER5CAT", False}}
                    Return Children
                ' Returns this wrapper's own message, set by IsValid and Update, rather than the
                ' engine's.
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                ' Modified and Locked are reported as False whatever the engine's state.
                Case ISAFObjectAttributeEnum.saoModified
                    Return False
                Case ISAFObjectAttributeEnum.saoLocked
                    Return False
                Case ISAFObjectAttributeEnum.saoTransactionID
                    Return 3041
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference and value split as the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
        ' Used to set or return one of the SAFType attributes
        ' The value returned or set depends on the index parameter

        Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
        ' Can be used to store user-defined data to a SAFType

        Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The engine object is created only on the first assignment. Later assignments replace
            ' mSAFConnect here, but mData keeps the connection it received first.
            mSAFConnect = value

                If mData Is Nothing Then
                    mData = mSAFConnect.GetISAFObjectImpl()
                ' Setting the engine's Parent to this wrapper makes it refer back to this object.
                ' The connection and fields must be in place before the object is used.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
        End Property
        ' Sets or returns the SAFConnect used to access this class

        Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored only. The engine object's parent is unaffected.
            mParent = value
        End Set
        End Property
        ' Sets or returns the parent object of this class

    End Class
