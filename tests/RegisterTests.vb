Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Runs each check once per register type in HostTest on a fresh database. The checks cover opening
''' an empty register with its grouping and cross-link attributes, saving with generated codes,
''' validation and uniqueness errors, the UpdateRegisterXML user option, merging through
''' AggregateRecords with and without audit logging, an unknown method, and browsing with order,
''' bookmarks, find, GetRows, filter and delete. Records come from HostTest.Add, which leaves the
''' register on the saved record, and results are checked against rows read back with Stored.
''' </summary>
Public Class RegisterTests
    Inherits HostTest

    <Theory, MemberData(NameOf(Registers))>
    Public Sub Open(type As String)
        Dim register As ISAFObject = Create(type)
        Assert.Equal(0, register.Count)
        Assert.True(register.EOF)
        ' Groupings is a parameter set keyed by grouping name, and U_<type>_CODE must be marked
        ' unique with CODE as its first field.
        Dim groupings As ISAFParams = register.Attributes(ISAFObjectAttributeEnum.saoGroupings)
        Assert.True(CBool(groupings.ParamsValue("U_" & type & "_CODE", "Unique")))
        Assert.Equal("CODE", CStr(groupings.ParamsValue("U_" & type & "_CODE", "Field_1")))
        ' Cross links come as a two-dimensional array whose first column holds the linked type
        ' names, and the membership type must be among them.
        Dim links(,) As Object = register.Attributes(ISAFObjectAttributeEnum.saoCrossLinks)
        Assert.Contains(type & "CatRel", Enumerable.Range(0, links.GetLength(0)).Select(Function(i) CStr(links(i, 0))))
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub SaveNewRecord(type As String)
        Dim register As ISAFObject = Create(type)
        register.AddNew()
        ' Both generated codes are cleared so the checks below show Update filling each of them
        ' with a different value.
        register.Field("DXCODE") = DBNull.Value
        register.Field("EXPORTCODE") = DBNull.Value
        register.Field("CODE") = "A1"
        register.Field("NAME") = "First"
        Assert.True(register.IsValid)
        Assert.True(register.Update())
        Dim row As ISAFObject = Stored("SELECT * FROM " & type)
        Assert.Equal(1, row.Count)
        Assert.Equal("A1", CStr(row.Field("CODE")))
        Assert.NotEqual("", CStr(row.Field("DXCODE")))
        Assert.NotEqual("", CStr(row.Field("EXPORTCODE")))
        Assert.NotEqual(CStr(row.Field("DXCODE")), CStr(row.Field("EXPORTCODE")))
        Assert.False(IsDBNull(row.Field("TS")))
        Assert.Equal(0, CInt(row.Field("SYS_FLAGS")) And 256)
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub EmptyCode(type As String)
        Dim register As ISAFObject = Create(type)
        register.AddNew()
        register.Field("NAME") = "No code"
        Assert.False(register.IsValid)
        Assert.Equal(Translate("Code") & Translate("Err_MustHaveAValue"), CStr(register.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub InnerObjectErrorComesFirst(type As String)
        Dim register As ISAFObject = Create(type)
        register.AddNew()
        ' A code of 128 characters is expected to fail a field-level check whose message starts
        ' with the raw name CODE, not the translated caption seen in EmptyCode.
        register.Field("CODE") = New String("X"c, 128)
        register.Field("NAME") = "Too long a code"
        Assert.False(register.IsValid)
        Assert.StartsWith("CODE", CStr(register.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub DuplicateCode(type As String)
        Dim register As ISAFObject = Create(type)
        Add(register, "DUP")
        register.AddNew()
        register.Field("CODE") = "DUP"
        register.Field("NAME") = "Again"
        Assert.False(register.Update())
        Assert.StartsWith(Translate("Err_NotUnique"), CStr(register.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
        ' The edit was cancelled: nothing is pending that a second Update could store.
        Assert.True(register.Update())
        Assert.Equal(1, Stored("SELECT ID FROM " & type).Count)
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub UpdateRegisterXMLCopiesCode(type As String)
        Dim register As ISAFObject = Create(type)
        Add(register, "X1")
        Dim generated As String = register.Field("DXCODE")
        register.Field("NAME") = "Renamed"
        Assert.True(register.Update())
        Assert.Equal(generated, CStr(Stored("SELECT DXCODE FROM " & type).Field("DXCODE")))
        ' Without the option, a save keeps the generated DXCODE. With GDocument/UpdateRegisterXML
        ' set, the next save copies CODE into it.
        Conn.SetUserOption("GDocument", "UpdateRegisterXML", True)
        register.Field("NAME") = "Renamed again"
        Assert.True(register.Update())
        Assert.Equal("X1", CStr(Stored("SELECT DXCODE FROM " & type).Field("DXCODE")))
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub Merge(type As String)
        ' Only types listed in AuditedTypes get a SAFLOG row from a merge, and
        ' MergeUnauditedWritesNoLog covers the other case.
        Conn.AuditedTypes.Add(type)
        Dim register As ISAFObject = Create(type)
        Dim target As Integer = Add(register, "T"), a As Integer = Add(register, "A"), b As Integer = Add(register, "B")
        Dim member As ISAFObject = Create(type & "CatRel")
        member.AddNew()
        ' The membership row references A only, so its move to the target is what the merge check
        ' reads.
        member.Field("ID" & type) = a
        Assert.True(member.Update())
        Dim params As ISAFParams = Conn.Parent.newISAFParams()
        ' Source records go under ID with keys 1, 2 and so on, and the record they merge into goes
        ' under TargetID.
        params.ParamsValue("ID", "1") = a
        params.ParamsValue("ID", "2") = b
        params.ParamsValue("TargetID") = target
        Assert.True(CBool(register.Execute("AggregateRecords", params)))
        ' After the merge, the membership points at T, A and B are deleted, and one log row
        ' carries the target's code.
        Assert.Equal(target, CInt(Stored("SELECT ID" & type & " FROM " & type & "CatRel").Field("ID" & type)))
        Dim left As ISAFObject = Stored("SELECT ID FROM " & type)
        Assert.Equal(1, left.Count)
        Assert.Equal(target, CInt(left.Field("ID")))
        Dim log As ISAFObject = Stored("SELECT CODE FROM SAFLOG")
        Assert.Equal(1, log.Count)
        Assert.Equal("T", CStr(log.Field("CODE")))
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub MergeUnauditedWritesNoLog(type As String)
        Dim register As ISAFObject = Create(type)
        Dim target As Integer = Add(register, "T"), a As Integer = Add(register, "A")
        Dim params As ISAFParams = Conn.Parent.newISAFParams()
        params.ParamsValue("ID", "1") = a
        params.ParamsValue("TargetID") = target
        Assert.True(CBool(register.Execute("AggregateRecords", params)))
        Assert.Equal(1, Stored("SELECT ID FROM " & type).Count)
        Assert.Equal(0, Stored("SELECT ID FROM SAFLOG").Count)
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub UnknownMethodIsPassedOn(type As String)
        Dim register As ISAFObject = Create(type)
        ' A method name the register does not handle ends in NotSupportedException, whose message
        ' names the method.
        Assert.Contains("Recalculate", Assert.Throws(Of NotSupportedException)(Function() register.Execute("Recalculate", Nothing, 1)).Message)
    End Sub

    <Theory, MemberData(NameOf(Registers))>
    Public Sub Browse(type As String)
        Dim register As ISAFObject = Create(type)
        Add(register, "B", "Beta")
        Add(register, "A", "Alpha")
        Add(register, "C", "Gamma")
        ' Records were added as B, A, C, and Init after setting Order reloads them sorted, so the
        ' first record is A.
        register.Order = "CODE"
        register.Init()
        Assert.Equal(3, register.Count)
        Assert.Equal("A", CStr(register.Field("CODE")))
        Assert.True(register.NextRec())
        Dim second As Object = register.Bookmark
        Assert.True(register.LastRec())
        Assert.Equal("C", CStr(register.Field("CODE")))
        ' Moving past the last record returns False and sets EOF.
        Assert.False(register.NextRec())
        Assert.True(register.EOF)
        ' The bookmark taken on B brings the register back there.
        register.Bookmark = second
        Assert.Equal("B", CStr(register.Field("CODE")))
        Assert.True(register.FirstRec())
        Assert.False(register.PrevRec())
        Assert.True(register.BOF)
        Assert.True(register.Find("NAME='Gamma'"))
        Assert.Equal("C", CStr(register.Field("CODE")))
        ' GetRows indexes fields first, then records, and -1 from row 0 reads all three, so
        ' rows(1, 1) is the NAME of B.
        Dim rows(,) As Object = register.GetRows(-1, 0, New String() {"CODE", "NAME"})
        Assert.Equal({"A", "B", "C"}, Enumerable.Range(0, 3).Select(Function(i) CStr(rows(0, i))))
        Assert.Equal("Beta", CStr(rows(1, 1)))
        register.Filter = "CODE<>'B'"
        register.Init()
        Assert.Equal(2, register.Count)
        ' With the filter, the set is A and C and the register stands on A, so Delete removes A,
        ' leaving B and C.
        Assert.True(register.Delete())
        register.Filter = ""
        register.Requery()
        Assert.Equal({"B", "C"}, Enumerable.Range(0, 2).Select(Function(i) CStr(register.GetRows(1, i, "CODE")(0, 0))))
    End Sub

End Class
