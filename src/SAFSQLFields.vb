Imports Mellaria.SAF.SAFTypeLibNET

Namespace Global.Mellaria.SAF.SAFSQLServer

    ''' <summary>
    ''' A field list in the order fields were added. Names are matched case-insensitively, and a
    ''' name that is not in the list gives Nothing.
    ''' </summary>
    Public Class SAFSQLFields
        Implements ISAFFields

        ''' <summary>
        ''' Keeps fields in the order Add received them. Nothing stops two fields from having the
        ''' same name, and then Item finds only the first.
        ''' </summary>
        Private mFields As New List(Of ISAFField)

        Default Public ReadOnly Property Item(pName As String) As ISAFField Implements ISAFFields.Item
            Get
                ' Only the requested name is trimmed, so a stored name with spaces never matches.
                ' List.Find returns Nothing when no field matches, and Exists relies on that.
                Return mFields.Find(Function(pField) String.Equals(pField.Name, Trim(pName), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>
        ''' The new field is not in the list until the caller passes it to Add, as
        ''' SAFTableData.AddField does.
        ''' </summary>
        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFSQLField
        End Function

        Public Sub Add(pField As ISAFField) Implements ISAFFields.Add
            mFields.Add(pField)
        End Sub

        Public Function Exists(pName As String) As Boolean Implements ISAFFields.Exists
            Return Item(pName) IsNot Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ISAFField) Implements IEnumerable(Of ISAFField).GetEnumerator
            Return mFields.GetEnumerator()
        End Function

        ''' <summary>
        ''' The non-generic enumerator serves For Each over IEnumerable and walks the same list in
        ''' the same order.
        ''' </summary>
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mFields.GetEnumerator()
        End Function

    End Class

    Public Class SAFSQLField
        Implements ISAFField

        ''' <summary>
        ''' Keyed by the attribute value, so a combined flag such as PrimaryKey Or FieldIsReadOnly
        ''' is a key of its own, not the two attributes.
        ''' </summary>
        Private mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Object)

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property LinkAttributes As ISAFFieldAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        ''' <summary>
        ''' Created once with the field and read-only, so a link is set by assigning the members of
        ''' this object, as Program does for CUSTOMER.
        ''' </summary>
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFSQLProperty Implements ISAFField.LinkProperty
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public Property LinkOrder As String = "" Implements ISAFField.LinkOrder
        Public Property DefaultValue As String = "" Implements ISAFField.DefaultValue
        Public Property ISAFObject As ISAFObject Implements ISAFField.ISAFObject

        ''' <summary>An attribute never set reads as Nothing, which tests as False.</summary>
        Public Property Attributes(pIndex As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Return mAttributes.GetValueOrDefault(pIndex)
            End Get
            Set(pValue As Object)
                mAttributes(pIndex) = pValue
            End Set
        End Property

    End Class

    ''' <summary>
    ''' SAFTable.Init treats an empty Name as no link and loads every row; otherwise it keeps the
    ''' rows whose Name field equals Value, ignoring case.
    ''' </summary>
    Public Class SAFSQLProperty
        Implements ISAFProperty

        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property ParentName As String = "" Implements ISAFProperty.ParentName
        Public Property Value As String = "" Implements ISAFProperty.Value
        Public Property FType As SAFDataType Implements ISAFProperty.FType
    End Class

End Namespace
