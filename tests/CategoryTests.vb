Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Checks, for every register type in HostTest, the category type named by appending Cat and the
''' membership type named by appending CatRel, each on a fresh database. The category tests cover
''' saving, the unique code, and the rule that a register record may stand in at most one category
''' of a group. The membership tests store rows linking a register record to a category, then read
''' them back through the owner's field and through link fields. AddCategory reuses one category
''' object and leaves it on the record just saved.
''' </summary>
Public Class CategoryTests
    Inherits HostTest

    ''' <summary>
    ''' One case per register type: GARegister1 gives GARegister1Cat here and GARegister1CatRel
    ''' below.
    ''' </summary>
    Public Shared ReadOnly Categories As New TheoryData(Of String)(RegisterTypes.Select(Function(r) r & "Cat"))
    Public Shared ReadOnly Memberships As New TheoryData(Of String)(RegisterTypes.Select(Function(r) r & "CatRel"))

    ''' <summary>Saves a new category of the group and returns its ID.</summary>
    Private Function AddCategory(category As ISAFObject, code As String, group As String) As Integer
        category.AddNew()
        category.Field("CODE") = code
        category.Field("NAME") = "Name"
        ' CATEGORY holds the group, and categories with equal CATEGORY form the groups that the
        ' membership rule checks.
        category.Field("CATEGORY") = group
        Assert.True(category.IsValid, CStr(category.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
        Assert.True(category.Update())
        Return CInt(category.Field("ID"))
    End Function

    ''' <summary>Saves a membership row of register record id in category catId.</summary>
    Private Sub AddMembership(register As String, id As Integer, catId As Integer)
        Dim member As ISAFObject = Create(register & "CatRel")
        member.AddNew()
        ' For GARegister1 these fields are IDGARegister1 and IDGARegister1Cat.
        member.Field("ID" & register) = id
        member.Field("ID" & register & "Cat") = catId
        Assert.True(member.Update())
    End Sub

    <Theory, MemberData(NameOf(Categories))>
    Public Sub CategorySave(type As String)
        Dim category As ISAFObject = Create(type)
        category.AddNew()
        ' DXCODE is cleared so the check below shows Update generating a non-empty one.
        category.Field("DXCODE") = DBNull.Value
        category.Field("CODE") = "C1"
        category.Field("NAME") = "Name"
        Assert.True(category.Update())
        Dim row As ISAFObject = Stored("SELECT * FROM " & type)
        Assert.NotEqual("", CStr(row.Field("DXCODE")))
        Assert.False(IsDBNull(row.Field("TS")))
        Assert.Equal(0, CInt(row.Field("SYS_FLAGS")) And 256)
        category.AddNew()
        category.Field("CODE") = "C1"
        category.Field("NAME") = "Again"
        ' Reusing CODE C1 must fail the uniqueness check, and the count below confirms that no
        ' second row was stored.
        Assert.False(category.Update())
        Assert.StartsWith(Translate("Err_NotUnique"), CStr(category.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
        Assert.Equal(1, Stored("SELECT ID FROM " & type).Count)
        category.AddNew()
        ' A missing CODE fails IsValid before any save. The message is the translated caption
        ' followed directly by the translated error.
        category.Field("NAME") = "No code"
        Assert.False(category.IsValid)
        Assert.Equal(Translate("Code") & Translate("Err_MustHaveAValue"), CStr(category.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
    End Sub

    <Theory, MemberData(NameOf(Categories))>
    Public Sub CategoryGroupQuery(type As String)
        ' Strips Cat: GARegister1Cat has 14 characters, and removing 3 gives GARegister1.
        Dim register As String = type.Substring(0, type.Length - 3)
        Dim owner As ISAFObject = Create(register)
        Dim id As Integer = Add(owner, "R1")
        Dim category As ISAFObject = Create(type)
        Dim other As Integer = AddCategory(category, "H1", "H")
        Dim catId As Integer = AddCategory(category, "G1", "G")
        AddMembership(register, id, other)
        AddMembership(register, id, catId)
        Assert.True(category.IsValid, CStr(category.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
        ' The record now stands in two categories of group G.
        AddMembership(register, id, AddCategory(category, "G2", "G"))
        ' The category object, now on G2, must fail because R1 stands in both G1 and G2, while H1
        ' alongside G1 passed above.
        Assert.False(category.IsValid)
        Assert.Equal(Translate("Err_CatName") & " " & Translate("Err_CatRel"), CStr(category.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
    End Sub

    <Theory, MemberData(NameOf(Memberships))>
    Public Sub MembershipFromRegisterField(type As String)
        Dim register As String = type.Substring(0, type.Length - 6)
        Dim category As ISAFObject = Create(register & "Cat")
        Dim catId As Integer = Add(category, "C1")
        Dim owner As ISAFObject = Create(register)
        Dim id As Integer = Add(owner, "R1")
        Dim members As ISAFObject = owner.Field(type.ToUpperInvariant())
        Assert.True(members.AddNew())
        ' A dotted path through the owner sets the category on the new membership row. The owner
        ' ID is never set here, so the check below expects it to be filled from R1.
        owner.Field(type.ToUpperInvariant() & ".ID" & register.ToUpperInvariant() & "CAT") = catId
        Assert.True(members.IsValid)
        Assert.True(members.Update())
        Dim row As ISAFObject = Stored("SELECT * FROM " & type)
        Assert.Equal(id, CInt(row.Field("ID" & register)))
        Assert.Equal(catId, CInt(row.Field("ID" & register & "Cat")))
    End Sub

    <Theory, MemberData(NameOf(Memberships))>
    Public Sub MembershipCategoryGroup(type As String)
        Dim register As String = type.Substring(0, type.Length - 6)
        Dim owner As ISAFObject = Create(register)
        Dim id As Integer = Add(owner, "R1")
        Dim category As ISAFObject = Create(register & "Cat")
        Dim first As Integer = AddCategory(category, "G1", "G")
        Dim sameGroup As Integer = AddCategory(category, "G2", "G")
        Dim otherGroup As Integer = AddCategory(category, "H1", "H")
        AddMembership(register, id, first)
        Dim member As ISAFObject = Create(type)
        member.AddNew()
        member.Field("ID" & register) = id
        member.Field("ID" & register & "Cat") = sameGroup
        ' This row is only validated, never saved: G2 joins group G, where R1 already has G1,
        ' while switching the same row to H1 passes.
        Assert.False(member.IsValid)
        Assert.Equal(Translate("Err_CatRel"), CStr(member.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
        member.Field("ID" & register & "Cat") = otherGroup
        Assert.True(member.IsValid)
    End Sub

    <Theory, MemberData(NameOf(Memberships))>
    Public Sub MembershipLinks(type As String)
        Dim register As String = type.Substring(0, type.Length - 6)
        Dim owner As ISAFObject = Create(register)
        ' R1 and C1 come first so the links below must follow the stored IDs rather than land on
        ' the first rows.
        Add(owner, "R1")
        Dim id As Integer = Add(owner, "R2")
        Dim category As ISAFObject = Create(register & "Cat")
        Add(category, "C1")
        Dim catId As Integer = Add(category, "C2")
        AddMembership(register, id, catId)
        Dim member As ISAFObject = Create(type)
        ' A freshly opened membership object stands on its only row, and its upper-case register
        ' and register-Cat fields return the linked records.
        Assert.Equal("C2", CStr(CType(member.Field(register.ToUpperInvariant() & "CAT"), ISAFObject).Field("CODE")))
        Assert.Equal("R2", CStr(CType(member.Field(register.ToUpperInvariant()), ISAFObject).Field("CODE")))
    End Sub

End Class
