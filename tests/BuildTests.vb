''' <summary>
''' Checks a cache with no parent and how its attributes are set. A parentless cache still has an ID
''' field of integer type that is a primary key, and it keeps rows added with AddNew and Update in
''' the order they were added. The option tests set each attribute in turn and read it back.
''' CanMoveRows set on the cache is then read back from both the parent and the cache.
''' </summary>
Public Class ParentLessTests

    <Fact>
    Public Sub FieldsHaveAnIntegerKeyAndAddedRowsKeepTheirValues()
        Dim lOb As ISAFObject = New SAFObjCache
        Dim lParams As New SAFParams

        Assert.Equal(SAFDataType.sADODB_Integer, lOb.Fields("ID").FType)
        Assert.True(CBool(lOb.Fields("ID").Attributes(ISAFFieldAttributeEnum.PrimaryKey)))
        lParams("Field") = "ID"
        ' LinkedFieldType, asked through Execute with a Field parameter, reports the same integer
        ' type as the field itself.
        Assert.Equal(SAFDataType.sADODB_Integer, lOb.Execute("LinkedFieldType", lParams))

        lOb.AddNew()
        lOb("ID") = 5
        lOb.Update()
        lOb.AddNew()
        lOb("ID") = 7
        lOb.Update()

        Assert.Equal(2, lOb.Count)
        Assert.Equal("5,7", Shop.Column(lOb, "ID"))
    End Sub

End Class

Public Class OptionTests

    <Fact>
    Public Sub EachOptionSetReadsBack()
        ' These are attribute and value pairs read two at a time. SoftWrite appears twice, so
        ' reading back False after True is checked as well.
        Dim lOptions() As Object = {ISAFObjectAttributeEnum.ReadOnly, True, ISAFObjectAttributeEnum.RowCount, 3,
            ISAFObjectAttributeEnum.UseIDSort, True, ISAFObjectAttributeEnum.LinksWithFind, True,
            ISAFObjectAttributeEnum.ReferencingField, "IDORDER", ISAFObjectAttributeEnum.SoftWrite, True,
            ISAFObjectAttributeEnum.SoftWrite, False}
        Dim lOb As ISAFObject = New SAFObjCache

        For i As Integer = 0 To UBound(lOptions) Step 2
            lOb.let_Attributes(lOptions(i), lOptions(i + 1))
            Assert.Equal(lOptions(i + 1), lOb.Attributes(lOptions(i)))
        Next
    End Sub

    <Fact>
    Public Sub OtherAttributesAreSetOnTheParent()
        Dim lShop As New Shop
        Dim lParent As ISAFObject = lShop.Table("ORDERS")
        Dim lOb As ISAFObject = lShop.Cache(lParent)

        lOb.let_Attributes(ISAFObjectAttributeEnum.CanMoveRows, True)

        Assert.True(CBool(lParent.Attributes(ISAFObjectAttributeEnum.CanMoveRows)))
        Assert.True(CBool(lOb.Attributes(ISAFObjectAttributeEnum.CanMoveRows)))
    End Sub

End Class
