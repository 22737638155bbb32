''' <summary>
''' Checks that UpdateBatch writes the cache's edits, deletions and added rows to the parent table
''' and returns True. An added row with nothing written makes it return False, marks the row
''' invalid, and leaves the table at four rows.
''' </summary>
Public Class UpdateBatchTests

    <Fact>
    Public Sub UpdateBatchWritesEditsAddsAndDeletesToTheParent()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(Nothing)
        lOb("ITEM") = "apricot"
        lOb.NextRec()
        lOb.Delete()
        lOb.AddNew()
        lOb("IDCUSTOMER") = 3
        lOb("ITEM") = "fig"
        lOb.Update()

        Assert.True(CBool(lOb.Execute("UpdateBatch")))

        Assert.Equal("apricot,cherry,date,fig", String.Join(",", lShop.Orders.Rows.Select(Function(pRow) pRow("ITEM"))))
        Assert.Equal("fig", CStr(lOb("ITEM")))
        ' After the batch, the added fig row reads ID 5, the same ID the table gives it.
        Assert.Equal(5, CInt(lOb("ID")))
        Assert.Equal(5, CInt(lShop.Orders.Rows(3)("ID")))
    End Sub

    <Fact>
    Public Sub AnAddedRowWithNothingWrittenComesBackInvalid()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(Nothing)
        lOb.AddNew()
        lOb.Update()

        Assert.False(CBool(lOb.Execute("UpdateBatch")))

        Assert.False(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsValid)))
        Assert.Equal(4, lShop.Orders.Rows.Count)
    End Sub

End Class
