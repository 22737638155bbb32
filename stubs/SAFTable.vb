' Stand-in for the framework's data server, which is not part of this project: an object over one
' in-memory table, the kind of parent object that SAFObjCache caches.
Namespace Stubs

    ''' <summary>
    ''' The rows of one table, loaded by Init and Requery: those whose LinkProperty.Name field
    ''' equals LinkProperty.Value when a link is set, else all of them. A row's ID is its bookmark.
    ''' Writes go straight to the table's rows; a row made by AddNew joins the table on Update.
    ''' </summary>
    Public Class SAFTable
        Implements ISAFObject

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mData As SAFTableData
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mIndex As Integer
        Private mOrder As String = ""

        Public Sub New(pServer As SAFServer, pData As SAFTableData)
            mServer = pServer
            mData = pData
            SAFConnect = pServer.Connection
        End Sub

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFSQLProperty Implements ISAFObject.LinkProperty
        Public Property Filter As String = "" Implements ISAFObject.Filter
        Public Property Query As String = "" Implements ISAFObject.Query
        Public Property Tag As Object Implements ISAFObject.Tag

        Public Function Init() As Boolean Implements ISAFObject.Init
            mRows = mData.Rows.FindAll(Function(pRow) LinkProperty.Name = "" OrElse
                String.Equals(CStr(If(pRow.GetValueOrDefault(LinkProperty.Name), "")), LinkProperty.Value, StringComparison.OrdinalIgnoreCase))
            Order = mOrder
            Return True
        End Function

        Public Function Requery(Optional pMemberQuery As Boolean = True, Optional pDeep As Boolean = False, Optional pLocalQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Return Init()
        End Function

        ''' <summary>
        ''' A plain field of the current row; a chapter field gives its link object; "CHAPTER.NAME"
        ''' reads NAME of the row the chapter links to. Nothing when there is no current row.
        ''' </summary>
        Default Public Property Field(pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim lPath() As String = Split(pIndex, ".", 2)
                If BOF OrElse EOF Then Return Nothing
                If lPath.Length = 2 Then Return LinkObject(lPath(0)).Field(lPath(1))
                If mData.Fields.Exists(pIndex) AndAlso mData.Fields(pIndex).FType = SAFDataType.sADODB_Chapter Then Return LinkObject(pIndex)
                Return mRows(mIndex).GetValueOrDefault(pIndex)
            End Get
            Set(pValue As Object)
                Dim lPath() As String = Split(pIndex, ".", 2)
                If BOF OrElse EOF Then Exit Property
                If lPath.Length = 2 Then
                    LinkObject(lPath(0)).Field(lPath(1)) = pValue
                Else
                    mRows(mIndex)(pIndex) = pValue
                End If
            End Set
        End Property

        ''' <summary>
        ''' A new object over the table that a chapter field links to, holding the rows whose key
        ''' matches pKey, or by default the key field of the current row.
        ''' </summary>
        Private Function LinkObject(pChapter As String, Optional pKey As Object = Nothing) As ISAFObject
            Dim lField As ISAFField = mData.Fields(pChapter)
            LinkObject = mServer.NewObject(lField.LinkObject)
            LinkObject.LinkProperty.Name = lField.LinkProperty.Name
            LinkObject.LinkProperty.Value = If(pKey, Field(lField.LinkProperty.Value))
            LinkObject.Init()
        End Function

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                If BOF OrElse EOF Then Return Nothing
                Return mRows(mIndex).GetValueOrDefault("ID")
            End Get
            Set(pValue As Object)
                mIndex = mRows.FindIndex(Function(pRow) Equals(pRow.GetValueOrDefault("ID"), CInt(pValue)))
                If mIndex < 0 Then mIndex = mRows.Count
            End Set
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mIndex < 0 OrElse mRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mIndex >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        ''' <summary>Sorts the rows by one field, ascending, or descending when " DESC" follows it.</summary>
        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(pValue As String)
                mOrder = Trim(pValue)
                Dim lKey() As String = Split(mOrder, " ")
                If mOrder <> "" Then mRows = mRows.OrderBy(Function(pRow) pRow.GetValueOrDefault(lKey(0)), Comparer(Of Object).Default).ToList()
                If UCase(mOrder).EndsWith(" DESC") Then mRows.Reverse()
                mIndex = 0
            End Set
        End Property

        Public ReadOnly Property Attributes(pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Return mAttributes.GetValueOrDefault(pIndex)
            End Get
        End Property

        Public Sub let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
            mAttributes(pIndex) = pValue
        End Sub

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mData.Fields
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return mData.Name
            End Get
        End Property

        ''' <summary>The stand-in checks no rule, so any current row is valid.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return Not (BOF OrElse EOF)
            End Get
        End Property

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mRows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            mIndex = mRows.Count - 1
            Return True
        End Function

        ''' <summary>A row made by AddNew gets the next ID and joins the table.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            If BOF OrElse EOF Then Return False
            If Not mData.Rows.Contains(mRows(mIndex)) Then
                mRows(mIndex)("ID") = mData.NextID()
                mData.Rows.Add(mRows(mIndex))
            End If
            Return True
        End Function

        ''' <summary>Removes the current row; the next row becomes current.</summary>
        Public Function Delete() As Boolean Implements ISAFObject.Delete
            If BOF OrElse EOF Then Return False
            mData.Rows.Remove(mRows(mIndex))
            mRows.RemoveAt(mIndex)
            Return True
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            mIndex = 0
            Return True
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            mIndex = mRows.Count - 1
            Return True
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            If mIndex < mRows.Count Then mIndex += 1
            Return True
        End Function

        ''' <summary>Finds the first row of the form "FIELD=value"; no match leaves EOF.</summary>
        Public Function Find(pFind As String, Optional pDirection As SAFFindDirectionEnum = SAFFindDirectionEnum.sSAFFindFirst) As Boolean Implements ISAFObject.Find
            Dim lParts() As String = Split(pFind, "=", 2)
            mIndex = mRows.FindIndex(Function(pRow) String.Equals(CStr(If(pRow.GetValueOrDefault(Trim(lParts(0))), "")), Trim(lParts(1)).Trim("'"c), StringComparison.OrdinalIgnoreCase))
            If mIndex < 0 Then mIndex = mRows.Count
            Return Not EOF
        End Function

        ''' <summary>
        ''' LinkedFieldType: the type of a field or dotted path. GetLinkValue: a dotted path read
        ''' through the linked row whose key is ID. WriteField: a field or dotted path written on
        ''' the current row. MoveRow: OB's current row put first or last in SORTNO order.
        ''' </summary>
        Public Function Execute(pName As String, Optional ByRef pParams As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
            Dim lPath() As String
            Select Case pName
                Case "LinkedFieldType"
                    lPath = Split(pParams("Field"), ".", 2)
                    If lPath.Length = 1 Then Return mData.Fields(lPath(0)).FType
                    pParams("Field") = lPath(1)
                    Return mServer.NewObject(mData.Fields(lPath(0)).LinkObject).Execute(pName, pParams)
                Case "GetLinkValue"
                    lPath = Split(pParams("Index"), ".", 2)
                    With LinkObject(lPath(0), pParams("ID"))
                        Return If(.EOF, DBNull.Value, .Field(lPath(1)))
                    End With
                Case "WriteField"
                    Field(pParams("Field")) = pParams("Value")
                    Return True
                Case "MoveRow"
                    Return MoveRow(pParams("OB"), pParams("Direction"))
            End Select
            Throw New NotSupportedException(pName)
        End Function

        Private Function MoveRow(pOb As ISAFObject, pDirection As ISAFObjectAttributeEnum) As Boolean
            Dim lID As Integer = pOb.Field("ID")
            Dim lRow = mData.Rows.Find(Function(pRow) CInt(pRow("ID")) = lID)
            Dim lRows = mData.Rows.OrderBy(Function(pRow) pRow.GetValueOrDefault("SORTNO"), Comparer(Of Object).Default).ToList()
            lRows.Remove(lRow)
            lRows.Insert(If(pDirection = ISAFObjectAttributeEnum.sObjMoveToFirst, 0, lRows.Count), lRow)
            For i As Integer = 0 To lRows.Count - 1
                lRows(i)("SORTNO") = i + 1
            Next
            Return True
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Throw New NotSupportedException()
        End Function

        Public Function Move(pOff As Integer, Optional pStart As Object = Nothing) As Boolean Implements ISAFObject.Move
            Throw New NotSupportedException()
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            Throw New NotSupportedException()
        End Function

        Public Function ChangeStructure(pFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
