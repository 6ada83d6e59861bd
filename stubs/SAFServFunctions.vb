' Stand-in for the host's helper library (Mellaria.SAF.ServFunctions), which is not to be had:
' the shared functions that the register classes call, doing their work on the stand-in host's
' SQLite database. Values always go into the SQL as parameters.
Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        Public Property ParamsValue(params As ISAFParams, ParamArray keys() As String) As Object
            Get
                Return params.ParamsValue(keys)
            End Get
            Set(value As Object)
                params.ParamsValue(keys) = value
            End Set
        End Property

        Public Function ParamsObject(params As ISAFParams, key As String) As ISAFParams
            Return params.ParamsObject(key)
        End Function

        ''' <summary>
        ''' Merges record id of data's table into params("TargetID"): every cross link of the owner
        ''' whose table exists is pointed at the target, then record id is deleted.
        ''' </summary>
        Public Function AggrRec(data As ISAFObject, id As Integer, params As ISAFParams) As Boolean
            Dim target As Integer = CInt(Val(CStr(params.ParamsValue("TargetID"))))
            If target = 0 OrElse target = id Then Return False
            Dim conn As SAFConnection = data.SAFConnect
            Dim links(,) As Object = data.Parent.Attributes(ISAFObjectAttributeEnum.saoCrossLinks)
            If links IsNot Nothing Then
                For i As Integer = 0 To links.GetUpperBound(0)
                    If links(i, 0) IsNot Nothing AndAlso conn.TableExists(links(i, 0)) Then
                        conn.Execute("UPDATE " & links(i, 0) & " SET " & links(i, 1) & "=@p0 WHERE " & links(i, 1) & "=@p1", target, id)
                    End If
                Next
            End If
            conn.Execute("DELETE FROM " & CType(data, SAFRecordset).TableName & " WHERE ID=@p0", id)
            Return True
        End Function

        ''' <summary>A new code that no other record has.</summary>
        Public Function GetDXCode(data As ISAFObject, Optional prefix As String = "") As String
            Return prefix & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Checks each unique grouping (U_*, Unique = True, Field_1...) of data's owner against the
        ''' other rows of its table; returns a message naming the fields that clash, or "".
        ''' </summary>
        Public Function CheckUniqueFields(data As ISAFObject) As String
            Dim conn As SAFConnection = data.SAFConnect
            Dim groupings As SAFParams = data.Parent.Attributes(ISAFObjectAttributeEnum.saoGroupings)
            Dim clashes As New List(Of String)
            For Each grouping As SAFParams In groupings
                If Not grouping.Key.StartsWith("U_", StringComparison.OrdinalIgnoreCase) OrElse Not CBool(grouping.ParamsValue("Unique")) Then Continue For
                Dim names As New List(Of String), values As New List(Of Object) From {data.Field("ID")}
                Dim sql As String = "SELECT COUNT(*) FROM " & CType(data, SAFRecordset).TableName & " WHERE ID IS NOT @p0"
                Do While grouping.ParamsValue("Field_" & values.Count) IsNot Nothing
                    Dim name As String = grouping.ParamsValue("Field_" & values.Count)
                    sql &= " AND " & name & "=@p" & values.Count
                    names.Add(name)
                    values.Add(data.Field(name))
                Loop
                If CLng(conn.Scalar(sql, values.ToArray())) > 0 Then clashes.Add(String.Join(", ", names))
            Next
            If clashes.Count = 0 Then Return ""
            Return conn.Parent.Translate("Err_NotUnique") & " " & String.Join("; ", clashes)
        End Function

        ''' <summary>
        ''' False when register record id already belongs to another category whose non-blank
        ''' CATEGORY equals that of category catId. type is the register's type, e.g. "GBRegister1".
        ''' </summary>
        Public Function CheckCategory(conn As ISAFConnect, ByVal type As String, ByVal id As Integer, ByVal catId As Integer) As Boolean
            Dim sql As String = "SELECT COUNT(*) FROM " & type & "CatRel A INNER JOIN " & type & "Cat B ON A.ID" & type & "Cat=B.ID" &
                " INNER JOIN " & type & "Cat C ON C.ID=@p1 WHERE A.ID" & type & "=@p0 AND B.ID<>@p1" &
                " AND TRIM(B.CATEGORY)<>'' AND TRIM(B.CATEGORY)=TRIM(C.CATEGORY) COLLATE NOCASE"
            Return CLng(CType(conn, SAFConnection).Scalar(sql, id, catId)) = 0
        End Function

    End Module

End Namespace
