' Stand-in for the host's type library (Mellaria.SAF.SAFTypeLibNET and Mellaria.SAF.SAFParamsTypeLib),
' which is not to be had: the interfaces and enums that the register classes implement and call,
' written from their callers. Only the members that src/ uses are declared.
Imports System.Runtime.CompilerServices
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum ISAFObjectAttributeEnum
        saoErrorDescription
        saoGroupings
        saoCrossLinks
        saoModified
        saoLocked
        saoTransactionID
        saoCrossObjectIndex
        saoItemBlocked
        saoUnbound
    End Enum

    Public Enum ISAFFieldAttributeEnum
        safSysDef = 1
        safSystem = 2
        safNoCopy = 3
        safUpdateCascade = 4
        safReadOnly = 5
    End Enum

    Public Enum SAFDataType
        sdtInteger
        sdtText
        sdtVarChar
        sdtTimeStamp
        sdtObject = 1000
        sdtLink
    End Enum

    Public Enum IndexTypeEnum
        indUnique = 2
        indDunique
        indSecondary
    End Enum

    <Flags>
    Public Enum LinkAttributeEnum
        safLinkedField = 1
        safLinkCascade = 2
        safLinkInstance = 4
        safLinkToMember = &H2000
    End Enum

    Public Enum SAFLanguageEnum
        salUser
        salSystem
    End Enum

    Public Enum SAFRecordSetType
        srtReadOnly
        srtForwardOnly
    End Enum

    Public Enum LogActionEnum
        sloUpdate
    End Enum

    Public Enum AuditActionEnum
        sfAudEdit = 4
    End Enum

    Public Enum SAFFindDirectionEnum
        safFindForward = 0
    End Enum

    Public Enum ISAFObjectTypeEnum
        SAFObjectTypeGAREGISTER2CATREL = 3035
    End Enum

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(index As ISAFFieldAttributeEnum) As Boolean
        Property IndexType As IndexTypeEnum
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
    End Interface

    Public Interface ISAFFields
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(fld As ISAFField)
    End Interface

    Public Interface ISAFServer
        Function Translate(key As String, Optional lang1 As SAFLanguageEnum = SAFLanguageEnum.salUser, Optional lang2 As SAFLanguageEnum = SAFLanguageEnum.salSystem) As String
        Function InitObject(sql As String, Optional a As String = "", Optional b As String = "", Optional c As String = "", Optional rsType As SAFRecordSetType = SAFRecordSetType.srtReadOnly) As ISAFObject
        Function newISAFParams() As ISAFParams
    End Interface

    Public Interface ISAFConnect
        Function GetISAFObjectImpl() As ISAFObject
        ReadOnly Property Parent As ISAFServer
        Function GetAudit(user As Integer, [module] As String, type As String, Optional id As Integer = 0, Optional action As AuditActionEnum = AuditActionEnum.sfAudEdit) As Integer
        Sub WriteLog(action As LogActionEnum, type As String, id As Integer, text As String, code As String, Optional x As Integer = 0)
        Function GetUserOption(Optional user As Integer = 0, Optional [module] As String = "", Optional name As String = "", Optional id As Integer = 0, Optional defaultValue As Object = Nothing) As Object
    End Interface

    Public Interface ISAFObject
        ReadOnly Property IsValid As Boolean
        Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object
        ReadOnly Property SAFType As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(off As Integer, Optional start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean
        Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean
        Function ChangeStructure(newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Default Property Field(pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Bookmark As Object
        Property Tag As Object
        Property Attributes(index As ISAFObjectAttributeEnum) As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
    End Interface

End Namespace

Namespace Mellaria.SAF.SAFParamsTypeLib

    ''' <summary>A tree of named values; ParamsValue("") is a node's own value, For Each gives its children.</summary>
    Public Interface ISAFParams
        Inherits IEnumerable
        Property ParamsValue(ParamArray keys() As String) As Object
        ReadOnly Property ParamsObject(key As String) As ISAFParams
    End Interface

End Namespace

Namespace Mellaria.SAF

    ''' <summary>The value forms (Let) of Field and Attributes, as the classes call them on their inner object.</summary>
    Public Module SAFLetExtensions

        <Extension>
        Public Sub let_Field(obj As SAFTypeLibNET.ISAFObject, pIndex As String, value As Object)
            obj.Field(pIndex) = value
        End Sub

        <Extension>
        Public Sub let_Attributes(obj As SAFTypeLibNET.ISAFObject, index As SAFTypeLibNET.ISAFObjectAttributeEnum, value As Object)
            obj.Attributes(index) = value
        End Sub

    End Module

End Namespace
