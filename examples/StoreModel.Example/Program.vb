' Example of the store model (004): a category, two products, a cart with its items and an order with its
' lines, made through the entities' factory methods and linked through their navigation properties.
Imports StoreModel

Module Program

    Sub Main()
        Dim category = Store_Categories.CreateStore_Categories(1, 0, False, False)
        category.CategoryName = "Tools"
        ' The spaces around the model name are kept on purpose. The tests expect SKU to read
        ' "Widget A12" from the same values.
        Dim widget = Store_Products.CreateStore_Products(10, 0, 9.5D, False, False, False, 1D, 2D, 3D, 5)
        widget.ModelName = " Widget "
        widget.ProductNumber = "A12"
        Dim gadget = Store_Products.CreateStore_Products(11, 0, 4.25D, False, False, False, 1D, 1D, 1D, 8)
        gadget.ModelName = "Gadget"
        gadget.ProductNumber = "B7"
        ' Setting the reference end also adds each product to category.Store_Products, which the
        ' first output loop walks.
        widget.Store_Categories = category
        gadget.Store_Categories = category

        Dim cart = Store_Cart.CreateStore_Cart("cart-1")
        Dim widgets = Store_CartItems.CreateStore_CartItems(100, 2, Date.Today)
        widgets.Store_Products = widget
        ' Setting Store_Cart adds the item to cart.Store_CartItems, so the order-building loop
        ' below finds both items.
        widgets.Store_Cart = cart
        Dim gadgets = Store_CartItems.CreateStore_CartItems(101, 3, Date.Today)
        gadgets.Store_Products = gadget
        gadgets.Store_Cart = cart

        Dim order = Store_Orders.CreateStore_Orders(50, 2, 0, "N-50", Date.Today, Date.Today, 1, 1, 0D, 0D, True)
        For Each item In cart.Store_CartItems
            ' Each order line's id is its cart item's id plus 100. Product, quantity and unit cost
            ' are copied from the cart item and its product.
            Dim line = Store_OrderDetails.CreateStore_OrderDetails(item.ItemID + 100, item.Store_Products.ProductID, item.Quantity, item.Store_Products.UnitCost)
            line.Store_Orders = order
        Next

        ' All these entities stay detached, yet each collection already holds the items linked
        ' above.
        For Each product In category.Store_Products
            Console.WriteLine("{0}: SKU ""{1}"", FullNameAlpha ""{2}""", category.CategoryName, product.SKU, product.FullNameAlpha)
        Next
        Console.WriteLine("Order {0} from cart {1}:", order.OrderNumber, cart.CartID)
        For Each line In order.Store_OrderDetails
            Console.WriteLine("  line {0}: product {1}, {2} x {3:0.00}", line.OrderDetailID, line.ProductID, line.Quantity, line.UnitCost)
        Next
    End Sub

End Module
