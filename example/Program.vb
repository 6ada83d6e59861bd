' The start: does the host's part and no more. Opens the stand-in host on a database file, creates
' a register type by its ProgId, adds CODE=NAME records and prints the table's rows.
'   example <database file> <register type> [CODE=NAME ...]
Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFTypeLibNET

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: example <database file> <register type> [CODE=NAME ...]")
            Return 2
        End If
        Using conn As New SAFConnection(args(0))
            Dim register As ISAFObject = SAFRegistry.CreateObject(args(1) & "_NET." & args(1), conn)
            register.Init()
            For Each pair As String In args.Skip(2)
                Dim parts() As String = pair.Split("="c, 2)
                register.AddNew()
                register.Field("CODE") = parts(0)
                register.Field("NAME") = If(parts.Length > 1, parts(1), "")
                If Not (register.IsValid AndAlso register.Update()) Then
                    Dim text As String = register.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                    Console.WriteLine(pair & ": " & If(text <> "", text, "not saved"))
                    register.CancelUpdate()
                End If
            Next
            Dim columns() As String = {"ID", "CODE", "NAME", "DXCODE", "EXPORTCODE"}
            Console.WriteLine(String.Join(vbTab, columns))
            register.Requery()
            register.FirstRec()
            Do Until register.EOF
                Console.WriteLine(String.Join(vbTab, columns.Select(Function(c) register.Field(c))))
                register.NextRec()
            Loop
        End Using
        Return 0
    End Function

End Module
