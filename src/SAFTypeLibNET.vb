' The framework's type library: the row-object interfaces and enums that SAFObjCache compiles
' against, with the members it uses.
Namespace Global.Mellaria.SAF.SAFTypeLibNET

    ''' <summary>
    ''' SAFTableData.AddRow gives no value to chapter fields, and for them SAFTable.Field returns a
    ''' link object instead of a stored value.
    ''' </summary>
    Public Enum SAFDataType
        sADODB_Boolean = 1
        sADODB_Integer = 2
        sADODB_Double = 3
        sADODB_Currency = 4
        sADODB_Decimal = 5
        sADODB_UnsignedInt = 6
        sADODB_String = 7
        sADODB_Memo = 8
        sADODB_Date = 9
        sADODB_DateTime = 10
        sADODB_Time = 11
        ' Every scalar type sorts below the chapter (link) type.
        sADODB_Chapter = 12
    End Enum

    ''' <summary>
    ''' Members count on from ReadOnly = 1, so RowCount is 2 and sSAFObj_LocalQueryObj is 26. The
    ''' brackets let the keyword ReadOnly serve as a name.
    ''' </summary>
    Public Enum ISAFObjectAttributeEnum
        [ReadOnly] = 1
        RowCount
        UseIDSort
        LinksWithFind
        ReferencingField
        SoftWrite
        AllowAllWrites
        ForceLinkRequery
        CanMoveRows
        IsDeleted
        IsAdded
        IsUpdated
        IsValid
        ParentBookmark
        ErrorDescription
        sObjPercentDone
        CurrentIndex
        IsFirstRow
        IsLastRow
        ''' <summary>
        ''' SAFTable.MoveRow puts the row first for sObjMoveToFirst and last for any other
        ''' direction, then renumbers SORTNO from 1.
        ''' </summary>
        sObjMoveToFirst
        sObjMoveToLast
        sSAFObj_CloseInParent
        DistinctColumns
        sSAFObj_ForceSort
        QueryToExecute
        sSAFObj_LocalQueryObj
    End Enum

    ''' <summary>
    ''' The two link lookup members are bit flags of ISAFField.LinkAttributes. The others key
    ''' ISAFField.Attributes.
    ''' </summary>
    <Flags>
    Public Enum ISAFFieldAttributeEnum
        ''' <summary>
        ''' These are powers of two, so both lookup directions can be combined with Or in
        ''' LinkAttributes and tested with And; for example, 1 Or 2 gives 3.
        ''' </summary>
        sSAFField_LinkLookupTo = 1
        sSAFField_LinkLookupFrom = 2
        sSAFField_LookupID = 4
        PrimaryKey = 8
        FieldIsReadOnly = 16
        FieldIsWritable = 32
        FieldIsWriteOnce = 64
    End Enum

    Public Enum ISAFConnectAttributeEnum
        sSAFConnect_CachedLinks = 1
    End Enum

    Public Enum SAFFindDirectionEnum
        sSAFFindFirst = 0
        sSAFFindLast = 1
        sSAFFindNext = 2
        sSAFFindPrev = 3
    End Enum

    Public Enum SAFRecordSetType
        sSAFReadOnlyRecordSet = 1
    End Enum

    Public Enum DBTypeEnum
        sDBSQLServer = 1
    End Enum

    Public Enum SQLExecuteEnum
        sSQLExecuteNoRecords = 1
    End Enum

    Public Interface ISAFObject
        Function Init() As Boolean
        Property Parent As ISAFObject
        ''' <summary>
        ''' The default property lets callers write ob("ITEM"). In SAFTable, a dotted name such as
        ''' "CUSTOMER.NAME" reads through the chapter field, and a read with no current row gives
        ''' Nothing.
        ''' </summary>
        Default Property Field(pIndex As String) As Object
        Property Bookmark As Object
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property Count As Integer
        ''' <summary>
        ''' Reading and writing are split: the property only reads, and let_Attributes writes.
        ''' SAFTable keeps both in one dictionary, so an attribute never written reads as Nothing.
        ''' </summary>
        ReadOnly Property Attributes(pIndex As ISAFObjectAttributeEnum) As Object
        Sub let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object)
        ReadOnly Property Fields As ISAFFields
        Property SAFConnect As ISAFConnect
        ReadOnly Property LinkProperty As ISAFProperty
        ReadOnly Property SAFType As String
        ReadOnly Property IsValid As Boolean
        Property Tag As Object
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(pOff As Integer, Optional pStart As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        Function Find(pFind As String, Optional pDirection As SAFFindDirectionEnum = SAFFindDirectionEnum.sSAFFindFirst) As Boolean
        Function Requery(Optional pMemberQuery As Boolean = True, Optional pDeep As Boolean = False, Optional pLocalQuery As Boolean = False) As Boolean
        ''' <summary>
        ''' pParams is ByRef and may be changed: SAFTable's LinkedFieldType rewrites its Field entry
        ''' to the rest of a dotted path before passing it on. SAFTable throws NotSupportedException
        ''' for a name it does not know.
        ''' </summary>
        Function Execute(pName As String, Optional ByRef pParams As Global.Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object
        Function ChangeStructure(pFields As ISAFFields) As Boolean
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable(Of ISAFField)
        ''' <summary>
        ''' SAFSQLFields matches names ignoring case and returns Nothing for an unknown name.
        ''' </summary>
        Default ReadOnly Property Item(pName As String) As ISAFField
        Function newField() As ISAFField
        Sub Add(pField As ISAFField)
        Function Exists(pName As String) As Boolean
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Attributes(pIndex As ISAFFieldAttributeEnum) As Object
        Property LinkAttributes As ISAFFieldAttributeEnum
        Property LinkObject As String
        ReadOnly Property LinkProperty As ISAFProperty
        Property LinkQuery As String
        Property LinkOrder As String
        Property DefaultValue As String
        ''' <summary>The link object that a chapter field holds.</summary>
        Property ISAFObject As Global.Mellaria.SAF.SAFTypeLibNET.ISAFObject
    End Interface

    ''' <summary>
    ''' A link between two objects: Name is the linked object's key field, ParentName the field of
    ''' the parent that holds the key, Value the key itself.
    ''' </summary>
    Public Interface ISAFProperty
        Property Name As String
        Property ParentName As String
        ''' <summary>
        ''' On an object, Value is the key itself. On a chapter field's LinkProperty, SAFTable reads
        ''' it as the name of the local field that holds the key, such as IDCUSTOMER.
        ''' </summary>
        Property Value As String
        Property FType As SAFDataType
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ''' <summary>
        ''' In SAFConnection, sSAFConnect_CachedLinks always returns the same dictionary for that
        ''' connection, and any other index gives Nothing.
        ''' </summary>
        ReadOnly Property Attributes(pIndex As ISAFConnectAttributeEnum) As Object
        ReadOnly Property DBType As DBTypeEnum
        ''' <summary>
        ''' SAFConnection accepts only "DELETE FROM table WHERE ID = n" and throws
        ''' NotSupportedException for any other text.
        ''' </summary>
        Function ExecuteSQL(pSQL As String, pType As SQLExecuteEnum) As Object
    End Interface

    ''' <summary>The data server behind a connection: it makes objects and params.</summary>
    Public Interface ISAFServer
        ''' <summary>
        ''' SAFServer looks the type up among its tables ignoring case; an unknown name throws from
        ''' the dictionary indexer.
        ''' </summary>
        Function NewObject(pObjType As String) As ISAFObject
        Function newISAFParams() As Global.Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        ''' <summary>
        ''' SAFServer parses only a single-column SELECT by ID and calls Init on the result before
        ''' returning it.
        ''' </summary>
        Function InitObject(pSQL As String, pFilter As String, pOrder As String, pName As String, pType As SAFRecordSetType) As ISAFObject
    End Interface

End Namespace
