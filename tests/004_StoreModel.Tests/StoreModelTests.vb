Imports StoreModel
Imports Xunit

''' <summary>
''' The entities are built with their factory methods and never added to a context. The tests check
''' that setting one end of each association fills the other.
''' </summary>
Public Class StoreModelTests

    <Fact>
    Public Sub CreateAndLinkStoreEntities_ReadsSkuAndFullNameAlpha()
        Dim parent = Store_Categories.CreateStore_Categories(1, 0, False, False)
        Dim category = Store_Categories.CreateStore_Categories(2, 0, False, False)
        ' Store_Categories2 is the parent end of the category self-association, and the parent's
        ' Store_Categories1 gains the child, as checked below.
        category.Store_Categories2 = parent
        Dim product = Store_Products.CreateStore_Products(10, 0, 9.5D, False, False, False, 1D, 2D, 3D, 5)
        product.ModelName = " Widget "
        product.ProductNumber = "A12"
        product.Store_Categories = category
        Dim cart = Store_Cart.CreateStore_Cart("cart-1")
        Dim item = Store_CartItems.CreateStore_CartItems(100, 2, Date.Today)
        item.Store_Products = product
        item.Store_Cart = cart
        Dim review = Store_Reviews.CreateStore_Reviews(7, 0, "user1", 5, True)
        review.Store_Products = product
        Dim status = Store_OrderStatus.CreateStore_OrderStatus(1, "Paid", 1)
        Dim order = Store_Orders.CreateStore_Orders(50, 2, 0, "N-50", Date.Today, Date.Today, 1, 1, 0D, 0D, True)
        order.Store_OrderStatus = status
        Dim line = Store_OrderDetails.CreateStore_OrderDetails(60, product.ProductID, 2, product.UnitCost)
        line.Store_Orders = order

        ' ModelName " Widget " and ProductNumber "A12" give the trimmed name, a space and the
        ' number. FullNameAlpha is the same text in upper case.
        Assert.Equal("Widget A12", product.SKU)
        Assert.Equal("WIDGET A12", product.FullNameAlpha)
        ' Single() fails unless the collection holds exactly one item, and Assert.Same checks that
        ' it is the very instance linked above.
        Assert.Same(product, category.Store_Products.Single())
        Assert.Same(category, parent.Store_Categories1.Single())
        Assert.Same(item, cart.Store_CartItems.Single())
        Assert.Same(item, product.Store_CartItems.Single())
        Assert.Same(review, product.Store_Reviews.Single())
        Assert.Same(order, status.Store_Orders.Single())
        Assert.Same(line, order.Store_OrderDetails.Single())
    End Sub

    <Fact>
    Public Sub OrderSelfLink_SetsTheOtherEnd()
        Dim first = Store_Orders.CreateStore_Orders(1, 2, 0, "N-1", Date.Today, Date.Today, 1, 1, 0D, 0D, False)
        Dim second = Store_Orders.CreateStore_Orders(2, 2, 0, "N-2", Date.Today, Date.Today, 1, 1, 0D, 0D, False)
        ' In this one-to-zero-or-one self-association, setting Store_Orders1 on the first order
        ' makes the first order reachable from the second through Store_Orders2.
        first.Store_Orders1 = second
        Assert.Same(first, second.Store_Orders2)
    End Sub

    <Fact>
    Public Sub Sku_WithoutModelName_Throws()
        Dim product = Store_Products.CreateStore_Products(10, 0, 1D, False, False, False, 1D, 1D, 1D, 0)
        ' With ModelName never set, reading SKU throws a NullReferenceException, and the test
        ' keeps that behaviour.
        Assert.Throws(Of NullReferenceException)(Function() product.SKU)
    End Sub

End Class
