Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>Each test runs on a fresh database, through the stand-in host, as the program does.</summary>
Public MustInherit Class HostTest
    Implements IDisposable

    Private ReadOnly mFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
    Protected ReadOnly Conn As New SAFConnection(mFile)

    Protected Shared ReadOnly RegisterTypes As String() = {
        "GARegister1", "GARegister2", "GARegister3", "GARegister4", "GARegister5",
        "GBRegister1", "GBRegister2", "GBRegister3", "GBRegister4", "GBRegister5"}

    Public Shared ReadOnly Registers As New TheoryData(Of String)(RegisterTypes)

    ''' <summary>Created by its ProgId and opened.</summary>
    Protected Function Create(type As String) As ISAFObject
        Dim obj As ISAFObject = SAFRegistry.CreateObject(type & "_NET." & type, Conn)
        Assert.True(obj.Init())
        Return obj
    End Function

    ''' <summary>Saves a new record through the object and returns its ID.</summary>
    Protected Function Add(obj As ISAFObject, code As String, Optional name As String = "Name") As Integer
        obj.AddNew()
        obj.Field("CODE") = code
        obj.Field("NAME") = name
        Assert.True(obj.IsValid, CStr(obj.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)))
        Assert.True(obj.Update())
        Return CInt(obj.Field("ID"))
    End Function

    ''' <summary>What the database holds, read through the host's server.</summary>
    Protected Function Stored(sql As String) As ISAFObject
        Return Conn.Parent.InitObject(sql)
    End Function

    Protected Function Translate(key As String) As String
        Return Conn.Parent.Translate(key)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
        IO.File.Delete(mFile)
    End Sub

End Class
