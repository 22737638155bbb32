''' <summary>Each job of SAFObjCache on the stand-in server, then its error paths.</summary>
Public Class LoadTests

    <Fact>
    Public Sub LoadsEveryParentRow()
        ' Shop.Cache with Nothing gives the cache a fresh ORDERS table as its parent, so all four
        ' orders load in table order.
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        Assert.Equal(4, lOb.Count)
        Assert.Equal("apple,banana,cherry,date", Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub RowCountCapsTheLoadFromTheParentsCurrentRow()
        Dim lShop As New Shop
        Dim lParent As ISAFObject = lShop.Table("ORDERS")
        ' Moving the parent to banana makes the load start from the parent's current row instead
        ' of apple.
        lParent.NextRec()

        Dim lOb As ISAFObject = lShop.Cache(lParent, ISAFObjectAttributeEnum.RowCount, 2)

        ' The test expects the parent to stay on bookmark 2, the row it was moved to before the
        ' load.
        Assert.Equal(2, lParent.Bookmark)
        Assert.Equal(2, lOb.Count)
        Assert.Equal("banana,cherry", Shop.Column(lOb, "ITEM"))
        lParent.Bookmark = 2
        ' With RowCount 10 but only three rows from banana on, the load stops at the parent's end
        ' and gives 3 rows.
        lOb = lShop.Cache(lParent, ISAFObjectAttributeEnum.RowCount, 10)
        Assert.Equal(3, lOb.Count)
        Assert.Equal("banana,cherry,date", Shop.Column(lOb, "ITEM"))
        lParent.LastRec()
        ' Stepping past the last row leaves the parent at EOF. A cache loaded from there is empty,
        ' but AddNew and Update still give it a row.
        lParent.NextRec()
        lOb = lShop.Cache(lParent, ISAFObjectAttributeEnum.RowCount, 10)
        Assert.Equal(0, lOb.Count)
        lOb.AddNew()
        lOb("ITEM") = "fig"
        lOb.Update()
        Assert.Equal(1, lOb.Count)
        Assert.Equal("fig", Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub UseIDSortFindsParentRowsByID()
        Dim lShop As New Shop
        Dim lParent As ISAFObject = lShop.Table("ORDERS")
        Dim lOb As ISAFObject = lShop.Cache(lParent, ISAFObjectAttributeEnum.UseIDSort, True)
        ' Move(2) from apple lands on cherry, the third row, and the test expects its parent
        ' bookmark to be 3.
        lOb.Move(2)

        Assert.Equal(3, lOb.Attributes(ISAFObjectAttributeEnum.ParentBookmark))
        ' Parent rows are found by ID here, and values are read on first use. After cherry is
        ' removed and the parent is requeried, the other rows still read their values. Cherry's
        ' ITEM reads as Nothing, which leaves an empty slot in the joined column.
        lShop.Orders.Rows.RemoveAt(2)
        lParent.Requery()
        Assert.Null(lOb("ITEM"))
        Assert.Equal("apple,banana,,date", Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub ReadOnlyCopiesEveryValueAndReleasesTheParent()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(Nothing, ISAFObjectAttributeEnum.ReadOnly, True)

        ' The table changes after the cache is built, yet the read-only cache still shows apple
        ' because it copied every value when it loaded.
        lShop.Orders.Rows(0)("ITEM") = "apricot"

        Assert.Null(lOb.Parent)
        Assert.Equal("apple,banana,cherry,date", Shop.Column(lOb, "ITEM"))
        ' Requery with the third argument True still returns True and keeps the four copied rows,
        ' even though the parent is gone.
        Assert.True(lOb.Requery(False, False, True))
        Assert.Equal(4, lOb.Count)
    End Sub

End Class

Public Class NavigationTests

    <Fact>
    Public Sub MoveStepsAndParksAtTheEnds()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        ' Move is relative to the current row: +2 from apple reaches cherry, and -1 goes back to
        ' banana.
        lOb.Move(2)
        Assert.Equal("cherry", CStr(lOb("ITEM")))
        lOb.Move(-1)
        Assert.Equal("banana", CStr(lOb("ITEM")))
        ' Moving 5 from banana runs past the end and parks at EOF. Moving -2 from EOF lands on
        ' cherry, so EOF counts as the place after the fourth row.
        lOb.Move(5)
        Assert.True(lOb.EOF)
        lOb.Move(-2)
        Assert.Equal("cherry", CStr(lOb("ITEM")))
        lOb.FirstRec()
        ' PrevRec from the first row parks at BOF, where percent done reads 0.
        lOb.PrevRec()
        Assert.True(lOb.BOF)
        Assert.Equal(0, CInt(lOb.Attributes(ISAFObjectAttributeEnum.sObjPercentDone)))
    End Sub

    <Fact>
    Public Sub BookmarkFindsTheSameRowAfterASort()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        ' After the descending sort, date comes first. The test expects its bookmark to be 3, its
        ' load position, while CurrentIndex 0 gives its place in the sorted view.
        lOb.Order = "ITEM DESC"
        Assert.Equal("date", CStr(lOb("ITEM")))
        Assert.Equal(3, lOb.Bookmark)
        lOb.NextRec()
        lOb.Bookmark = 3
        Assert.Equal("date", CStr(lOb("ITEM")))
        Assert.Equal(0, lOb.Attributes(ISAFObjectAttributeEnum.CurrentIndex))
    End Sub

    <Fact>
    Public Sub PositionAttributesCountOnlyVisibleRows()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        ' On the second of four rows, CurrentIndex is 1 and the expected percent done is 49.
        lOb.NextRec()
        Assert.Equal(1, lOb.Attributes(ISAFObjectAttributeEnum.CurrentIndex))
        Assert.Equal(49, CInt(lOb.Attributes(ISAFObjectAttributeEnum.sObjPercentDone)))
        Assert.False(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsFirstRow)))

        ' The filter leaves only apple and cherry, the customer-1 rows. NextRec reaches cherry,
        ' and the position attributes count just those two rows: index 1, 100 percent, last row
        ' but not first.
        lOb.Filter = "IDCUSTOMER = 1"
        lOb.NextRec()
        Assert.Equal("cherry", CStr(lOb("ITEM")))
        Assert.Equal(1, lOb.Attributes(ISAFObjectAttributeEnum.CurrentIndex))
        Assert.Equal(100, CInt(lOb.Attributes(ISAFObjectAttributeEnum.sObjPercentDone)))
        Assert.True(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsLastRow)))
        Assert.False(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsFirstRow)))
        ' Reading the position attributes does not move the current row.
        Assert.Equal("cherry", CStr(lOb("ITEM")))
    End Sub

End Class

Public Class FieldReadTests

    <Fact>
    Public Sub ValuesAreReadOnFirstUseThenKept()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(Nothing)

        ' Only apple is read before the table changes. Banana is read for the first time
        ' afterwards, so it shows blueberry while apple keeps the value it first read.
        Assert.Equal("apple", CStr(lOb("ITEM")))
        lShop.Orders.Rows(0)("ITEM") = "apricot"
        lShop.Orders.Rows(1)("ITEM") = "blueberry"

        Assert.Equal("apple,blueberry,cherry,date", Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub AnEmptyValueReadsAsItsTypesDefault()
        Dim lShop As New Shop
        ' AddRow(1) fills only IDCUSTOMER, so the other values of the new fifth row are empty.
        lShop.Orders.AddRow(1)
        Dim lOb As ISAFObject = lShop.Cache(Nothing)

        lOb.LastRec()

        ' Each empty value comes back as its field type's default: an empty string, 0, and 1
        ' January 1900 for the date.
        Assert.Equal("", CStr(lOb("ITEM")))
        Assert.Equal(0, CInt(lOb("AMOUNT")))
        Assert.Equal(#1/1/1900#, CDate(lOb("ODATE")))
    End Sub

End Class

Public Class LookupTests

    <Fact>
    Public Sub AtLookupReadsOneColumnByKey()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        lOb.NextRec()

        ' On banana, whose IDCUSTOMER is 2, this key returns the NAME of customer 2, which is Bob.
        Assert.Equal("Bob", CStr(lOb("@CUSTOMERS#NAME#IDCUSTOMER")))
    End Sub

    <Fact>
    Public Sub DottedValueFollowsAnEditedKey()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        Assert.Equal("Alice", CStr(lOb("CUSTOMER.NAME")))
        lOb.NextRec()
        ' CUSTOMER.NAME goes through the CUSTOMER link field. Setting IDCUSTOMER to 3 on banana
        ' makes it follow the new key to Carol.
        lOb("IDCUSTOMER") = 3
        Assert.Equal("Carol", CStr(lOb("CUSTOMER.NAME")))
    End Sub

End Class

Public Class ChapterTests

    <Fact>
    Public Sub ChapterFieldGivesTheLinkedRows()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(lShop.Table("CUSTOMERS"))

        ' ORDERS links each customer's ID to the orders' IDCUSTOMER. On Alice it gives her two
        ' orders, and the cache is their parent.
        Dim lOrders As ISAFObject = lOb("ORDERS")

        Assert.Equal(2, lOrders.Count)
        Assert.Equal("apple,cherry", Shop.Column(lOrders, "ITEM"))
        Assert.Same(lOb, lOrders.Parent)
    End Sub

    <Fact>
    Public Sub LinksWithFindShareOneLinkObjectPositionedByFind()
        Dim lShop As New Shop
        ' With the link marked as a lookup and LinksWithFind set, CUSTOMER hands out one shared
        ' object. That object is held in the connection's cached links under CUSTOMERS and is
        ' moved to each current order's customer: Alice, then Bob.
        lShop.Orders.Fields("CUSTOMER").LinkAttributes = ISAFFieldAttributeEnum.sSAFField_LinkLookupTo
        Dim lOb As ISAFObject = lShop.Cache(Nothing, ISAFObjectAttributeEnum.LinksWithFind, True)

        Dim lFirst As ISAFObject = lOb("CUSTOMER")
        Assert.Equal("Alice", CStr(lFirst("NAME")))
        lOb.NextRec()
        Dim lSecond As ISAFObject = lOb("CUSTOMER")

        Assert.Same(lFirst, lSecond)
        Assert.Same(lFirst, lShop.Server.Connection.Attributes(ISAFConnectAttributeEnum.sSAFConnect_CachedLinks)("CUSTOMERS"))
        Assert.Equal("Bob", CStr(lSecond("NAME")))
    End Sub

End Class

Public Class FieldWriteTests

    <Fact>
    Public Sub AWriteIsKeptAndMarksTheRow()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(Nothing)

        ' The write stays in the cache and flags the row IsUpdated. The table row still holds
        ' apple.
        lOb("ITEM") = "kiwi"

        Assert.Equal("kiwi", CStr(lOb("ITEM")))
        Assert.True(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsUpdated)))
        Assert.Equal("apple", CStr(lShop.Orders.Rows(0)("ITEM")))
    End Sub

    <Fact>
    Public Sub ReadOnlyFieldTakesOnlyAllowedWrites()
        Dim lShop As New Shop
        lShop.Orders.Fields("ITEM").Attributes(ISAFFieldAttributeEnum.FieldIsReadOnly) = True
        Dim lOb As ISAFObject = lShop.Cache(Nothing)

        ' FieldIsReadOnly refuses the write with the number shown. FieldIsWritable then lets one
        ' write through, and the next write is refused again.
        Assert.Equal(-2147220981, Shop.ErrNumber(Sub() lOb("ITEM") = "kiwi"))
        lShop.Orders.Fields("ITEM").Attributes(ISAFFieldAttributeEnum.FieldIsWritable) = True
        Assert.Equal(0, Shop.ErrNumber(Sub() lOb("ITEM") = "kiwi"))
        Assert.Equal(-2147220981, Shop.ErrNumber(Sub() lOb("ITEM") = "lime"))
        ' AllowAllWrites on the cache lets the refused write through, and the value is kept.
        lOb.let_Attributes(ISAFObjectAttributeEnum.AllowAllWrites, True)
        Assert.Equal(0, Shop.ErrNumber(Sub() lOb("ITEM") = "lime"))
        Assert.Equal("lime", CStr(lOb("ITEM")))
    End Sub

    <Fact>
    Public Sub WriteOnceFieldRefusesASecondValue()
        Dim lShop As New Shop
        lShop.Orders.Fields("ODATE").Attributes(ISAFFieldAttributeEnum.FieldIsWriteOnce) = True
        Dim lOb As ISAFObject = lShop.Cache(Nothing)

        ' On an existing row, a write-once field takes its first value and refuses a second. On a
        ' row made by AddNew, the test expects a second value to be accepted.
        Assert.Equal(0, Shop.ErrNumber(Sub() lOb("ODATE") = #5/1/2024#))
        Assert.Equal(-2147220982, Shop.ErrNumber(Sub() lOb("ODATE") = #6/1/2024#))
        lOb.AddNew()
        lOb("ODATE") = #5/1/2024#
        Assert.Equal(0, Shop.ErrNumber(Sub() lOb("ODATE") = #6/1/2024#))
    End Sub

End Class

Public Class OrderTests

    <Theory>
    <InlineData("AMOUNT DESC, ITEM", "banana,date,apple,cherry")>
    <InlineData("AMOUNT, ITEM", "cherry,apple,banana,date")>
    <InlineData("ODATE", "date,banana,cherry,apple")>
    Public Sub OrderSortsByTypedKeys(pOrder As String, pItems As String)
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        ' Keys compare by field type. AMOUNT DESC, ITEM puts banana before date, since both are 30
        ' and the tie goes by ITEM, then apple (12.5) and cherry (8). ODATE puts date (2023)
        ' first.
        lOb.Order = pOrder

        Assert.Equal(pItems, Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub ClearingTheOrderRestoresLoadOrder()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        lOb.Order = "ITEM DESC"
        ' An empty order puts the rows back in load order.
        lOb.Order = ""

        Assert.Equal("apple,banana,cherry,date", Shop.Column(lOb, "ITEM"))
    End Sub

End Class

Public Class RowTests

    <Fact>
    Public Sub AddNewNumbersMovableRowsAndSetsDefaults()
        Dim lShop As New Shop
        Dim lParent As ISAFObject = lShop.Table("ORDERS")
        lParent.let_Attributes(ISAFObjectAttributeEnum.CanMoveRows, True)
        lShop.Orders.Fields("ITEM").DefaultValue = "new"
        ' With CanMoveRows on the parent, AddNew sets SORTNO to 8, one above the highest existing
        ' value, banana's 7, and fills ITEM from its default.
        Dim lOb As ISAFObject = lShop.Cache(lParent)

        lOb.AddNew()

        Assert.Equal(8, CInt(lOb("SORTNO")))
        Assert.Equal("new", CStr(lOb("ITEM")))
        Assert.True(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsAdded)))
        Assert.Equal(5, lOb.Count)

        ' A parent ordered by SortNo descending holds the maximum in its first row.
        lParent = lShop.Table("ORDERS")
        lParent.let_Attributes(ISAFObjectAttributeEnum.CanMoveRows, True)
        lParent.Order = "SortNo DESC"
        lOb = lShop.Cache(lParent)
        lOb.AddNew()
        Assert.Equal(8, CInt(lOb("SORTNO")))
    End Sub

    <Fact>
    Public Sub CancelDeleteCloneAndTheRowCounts()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        lOb.AddNew()
        ' Cancelling an AddNew marks that row IsDeleted instead of removing it, so it is still
        ' counted later.
        lOb.CancelUpdate()
        Assert.True(CBool(lOb.Attributes(ISAFObjectAttributeEnum.IsDeleted)))
        lOb.FirstRec()
        lOb.Delete()
        ' Deleting apple moves the current row on to banana.
        Assert.Equal("banana", CStr(lOb("ITEM")))
        ' CloneRow copies banana, including IDCUSTOMER 2. With the four originals and the
        ' cancelled row, the copy makes Count 6.
        lOb.Execute("CloneRow")

        Assert.Equal("banana", CStr(lOb("ITEM")))
        Assert.Equal(2, CInt(lOb("IDCUSTOMER")))
        Assert.Equal(6, lOb.Count)
        Assert.Equal(4, lOb.Execute("ActualRowCount"))
        ' This drops only the row that was added and then cancelled. The deleted apple stays and
        ' still reads in the column, Count goes from 6 to 5, and ActualRowCount stays 4.
        lOb.Execute("RemoveAddedDeletedRows")
        Assert.Equal(5, lOb.Count)
        Assert.Equal("apple,banana,cherry,date,banana", Shop.Column(lOb, "ITEM"))
        Assert.Equal(4, lOb.Execute("ActualRowCount"))
    End Sub

End Class

Public Class RequeryTests

    <Fact>
    Public Sub LocalRequeryReloadsFromTheParent()
        Dim lShop As New Shop
        Dim lParent As ISAFObject = lShop.Table("ORDERS")
        Dim lOb As ISAFObject = lShop.Cache(lParent)
        ' The local edit comes before fig is added to the table. Requery(False, False, True)
        ' reloads from the parent, so apple is back and fig is the fifth row.
        lOb("ITEM") = "kiwi"
        lShop.Orders.AddRow(2, "fig")
        lParent.Requery()

        lOb.Requery(False, False, True)

        Assert.Equal(5, lOb.Count)
        Assert.Equal("apple,banana,cherry,date,fig", Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub MemberRequeryRekeysAFieldsLinkObject()
        Dim lShop As New Shop
        ' The link object starts with LinkProperty value 1. Requerying the cache on banana changes
        ' that value to 2, and the object then reads Bob.
        Dim lLink As ISAFObject = lShop.Server.NewObject("CUSTOMERS")
        lLink.LinkProperty.Name = "ID"
        lLink.LinkProperty.Value = "1"
        lLink.Init()
        lShop.Orders.Fields("CUSTOMER").ISAFObject = lLink
        Dim lOb As ISAFObject = lShop.Cache(Nothing)
        lOb.NextRec()

        lOb.Requery()

        Assert.Equal("2", lLink.LinkProperty.Value)
        Assert.Equal("Bob", CStr(lLink("NAME")))
    End Sub

End Class

Public Class ExecuteTests

    <Fact>
    Public Sub OtherCommandsGoToTheParent()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)
        Dim lParams As New SAFParams
        ' The cache passes GetLinkValue on to its parent, which resolves CUSTOMER.NAME for ID 3 to
        ' Carol.
        lParams("ID") = 3
        lParams("Index") = "CUSTOMER.NAME"

        Assert.Equal("Carol", CStr(lOb.Execute("GetLinkValue", lParams)))
    End Sub

    <Fact>
    Public Sub MoveToFirstRenumbersTheParentRows()
        Dim lShop As New Shop
        Dim lOb As ISAFObject = lShop.Cache(Nothing)
        lOb.Move(2)

        ' Reading sObjMoveToFirst on cherry renumbers SORTNO in the table. Cherry becomes 1, and
        ' the rest keep their old order: date 2, apple 3, banana 4.
        Assert.True(CBool(lOb.Attributes(ISAFObjectAttributeEnum.sObjMoveToFirst)))

        Assert.Equal("3,4,1,2", String.Join(",", lShop.Orders.Rows.Select(Function(pRow) pRow("SORTNO"))))
    End Sub

End Class
