' Stand-in for the framework's data server, which is not part of this project: named tables held
' in memory, the connection that leads to them, and the params objects the server hands out.
Namespace Stubs

    Public Class SAFServer
        Implements ISAFServer

        Public ReadOnly Tables As New Dictionary(Of String, SAFTableData)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Connection As SAFConnection

        Public Sub New()
            Connection = New SAFConnection(Me)
        End Sub

        Public Function AddTable(pName As String) As SAFTableData
            Tables(pName) = New SAFTableData(pName)
            Return Tables(pName)
        End Function

        Public Function NewObject(pObjType As String) As ISAFObject Implements ISAFServer.NewObject
            Return New SAFTable(Me, Tables(pObjType))
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        ''' <summary>
        ''' Runs "SELECT col AS alias FROM table WHERE ID=n". The object it returns holds the row
        ''' with that ID, or no row.
        ''' </summary>
        Public Function InitObject(pSQL As String, pFilter As String, pOrder As String, pName As String, pType As SAFRecordSetType) As ISAFObject Implements ISAFServer.InitObject
            Dim lMatch As Match = Regex.Match(pSQL, "^SELECT (\w+) AS (\w+) FROM (\w+) WHERE ID=(-?\d+)$", RegexOptions.IgnoreCase)
            If Not lMatch.Success Then Throw New NotSupportedException(pSQL)

            Dim lResult As New SAFTableData("")
            lResult.AddField(lMatch.Groups(2).Value, Tables(lMatch.Groups(3).Value).Fields(lMatch.Groups(1).Value).FType)
            For Each lRow In Tables(lMatch.Groups(3).Value).Rows
                If CInt(lRow("ID")) = CInt(lMatch.Groups(4).Value) Then lResult.AddRow(lRow.GetValueOrDefault(lMatch.Groups(1).Value))
            Next

            InitObject = New SAFTable(Me, lResult)
            InitObject.Init()
        End Function

    End Class

    ''' <summary>A table's field list and its rows, each row a map from field name to value.</summary>
    Public Class SAFTableData

        Public ReadOnly Name As String
        Public ReadOnly Fields As New SAFSQLFields
        Public ReadOnly Rows As New List(Of Dictionary(Of String, Object))
        Private mLastID As Integer

        ''' <summary>A new table has one field, the integer key ID.</summary>
        Public Sub New(pName As String)
            Name = pName
            AddField("ID", SAFDataType.sADODB_Integer)
        End Sub

        Public Function AddField(pName As String, pType As SAFDataType) As ISAFField
            Dim lField As ISAFField = Fields.newField
            lField.Name = pName
            lField.FType = pType
            Fields.Add(lField)
            Return lField
        End Function

        ''' <summary>
        ''' Adds a row with the next ID. The values go to the fields after ID that are not chapters,
        ''' in the order the fields were added.
        ''' </summary>
        Public Function AddRow(ParamArray pValues() As Object) As Dictionary(Of String, Object)
            Dim lRow As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"ID", NextID()}}
            Dim i As Integer
            For Each lField In Fields
                If lField.Name <> "ID" AndAlso lField.FType <> SAFDataType.sADODB_Chapter AndAlso i <= UBound(pValues) Then
                    lRow(lField.Name) = pValues(i)
                    i += 1
                End If
            Next
            Rows.Add(lRow)
            Return lRow
        End Function

        Public Function NextID() As Integer
            mLastID += 1
            Return mLastID
        End Function

    End Class

    Public Class SAFConnection
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mCachedLinks As New Dictionary(Of String, Object)

        Public Sub New(pServer As SAFServer)
            mServer = pServer
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property Attributes(pIndex As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                If pIndex = ISAFConnectAttributeEnum.sSAFConnect_CachedLinks Then Return mCachedLinks
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DBType As DBTypeEnum Implements ISAFConnect.DBType
            Get
                Return DBTypeEnum.sDBSQLServer
            End Get
        End Property

        ''' <summary>Runs "DELETE FROM table WHERE ID = n" and returns how many rows it removed.</summary>
        Public Function ExecuteSQL(pSQL As String, pType As SQLExecuteEnum) As Object Implements ISAFConnect.ExecuteSQL
            Dim lMatch As Match = Regex.Match(pSQL, "^DELETE FROM (\w+) WHERE ID = (-?\d+)$", RegexOptions.IgnoreCase)
            If Not lMatch.Success Then Throw New NotSupportedException(pSQL)
            Return mServer.Tables(lMatch.Groups(1).Value).Rows.RemoveAll(Function(pRow) CInt(pRow("ID")) = CInt(lMatch.Groups(2).Value))
        End Function

    End Class

    ''' <summary>Named values; a name never set reads as Nothing.</summary>
    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(pName As String) As Object Implements ISAFParams.Item
            Get
                Return mValues.GetValueOrDefault(pName)
            End Get
            Set(pValue As Object)
                mValues(pName) = pValue
            End Set
        End Property

    End Class

End Namespace
