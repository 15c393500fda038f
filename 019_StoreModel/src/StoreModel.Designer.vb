Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.EntityClient
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization


<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_OrderDetails"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Store_OrderDetails
    Inherits EntityObject
    
    Private _OrderDetailID As Integer
    Private _ProductID As Integer
    Private _Quantity As Integer
    Private _UnitCost As Decimal
    
    '''<summary>
    '''Create a new Store_OrderDetails object.
    '''</summary>
    '''<param name="orderDetailID">Initial value of the OrderDetailID property.</param>
    '''<param name="productID">Initial value of the ProductID property.</param>
    '''<param name="quantity">Initial value of the Quantity property.</param>
    '''<param name="unitCost">Initial value of the UnitCost property.</param>
    Public Shared Function CreateStore_OrderDetails(ByVal orderDetailID As Integer, ByVal productID As Integer, ByVal quantity As Integer, ByVal unitCost As Decimal) As Store_OrderDetails
        Dim newOrderDetails As New Store_OrderDetails
        newOrderDetails.OrderDetailID = orderDetailID
        newOrderDetails.ProductID = productID
        newOrderDetails.Quantity = quantity
        newOrderDetails.UnitCost = unitCost
        Return newOrderDetails
    End Function
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderDetailID() As Integer
        Get
            Return Me._OrderDetailID
        End Get
        Set
            Me.ReportPropertyChanging("OrderDetailID")
            Me._OrderDetailID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OrderDetailID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ProductID() As Integer
        Get
            Return Me._ProductID
        End Get
        Set
            Me.ReportPropertyChanging("ProductID")
            Me._ProductID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Quantity() As Integer
        Get
            Return Me._Quantity
        End Get
        Set
            Me.ReportPropertyChanging("Quantity")
            Me._Quantity = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Quantity")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property UnitCost() As Decimal
        Get
            Return Me._UnitCost
        End Get
        Set
            Me.ReportPropertyChanging("UnitCost")
            Me._UnitCost = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("UnitCost")
        End Set
    End Property
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_OrderDetails_Store_Orders", "Store_Orders"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Store_Orders() As Store_Orders
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders").Value
        End Get
        Set
            CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders").Value = value
        End Set
    End Property
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property Store_OrdersReference() As EntityReference(Of Store_Orders)
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders", value)
            End If
        End Set
    End Property
End Class

<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Orders"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Store_Orders
    Inherits EntityObject
    
    Private _OrderID As Integer
    Private _UserID As Integer
    Private _PortalID As Integer
    Private _OrderNumber As String
    Private _OrderDate As Date
    Private _ShipDate As Date
    Private _ShippingAddressID As Integer
    Private _BillingAddressID As Integer
    Private _Tax As Decimal
    Private _ShippingCost As Decimal
    Private _OrderIsPlaced As Boolean
    
    '''<summary>
    '''Create a new Store_Orders object.
    '''</summary>
    '''<param name="orderID">Initial value of the OrderID property.</param>
    '''<param name="userID">Initial value of the UserID property.</param>
    '''<param name="portalID">Initial value of the PortalID property.</param>
    '''<param name="orderNumber">Initial value of the OrderNumber property.</param>
    '''<param name="orderDate">Initial value of the OrderDate property.</param>
    '''<param name="shipDate">Initial value of the ShipDate property.</param>
    '''<param name="shippingAddressID">Initial value of the ShippingAddressID property.</param>
    '''<param name="billingAddressID">Initial value of the BillingAddressID property.</param>
    '''<param name="tax">Initial value of the Tax property.</param>
    '''<param name="shippingCost">Initial value of the ShippingCost property.</param>
    '''<param name="orderIsPlaced">Initial value of the OrderIsPlaced property.</param>
    Public Shared Function CreateStore_Orders(ByVal orderID As Integer, ByVal userID As Integer, ByVal portalID As Integer, ByVal orderNumber As String, ByVal orderDate As Date, ByVal shipDate As Date, ByVal shippingAddressID As Integer, ByVal billingAddressID As Integer, ByVal tax As Decimal, ByVal shippingCost As Decimal, ByVal orderIsPlaced As Boolean) As Store_Orders
        Dim newOrder As New Store_Orders
        newOrder.OrderID = orderID
        newOrder.UserID = userID
        newOrder.PortalID = portalID
        newOrder.OrderNumber = orderNumber
        newOrder.OrderDate = orderDate
        newOrder.ShipDate = shipDate
        newOrder.ShippingAddressID = shippingAddressID
        newOrder.BillingAddressID = billingAddressID
        newOrder.Tax = tax
        newOrder.ShippingCost = shippingCost
        newOrder.OrderIsPlaced = orderIsPlaced
        Return newOrder
    End Function
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderID() As Integer
        Get
            Return Me._OrderID
        End Get
        Set
            Me.ReportPropertyChanging("OrderID")
            Me._OrderID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OrderID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property UserID() As Integer
        Get
            Return Me._UserID
        End Get
        Set
            Me.ReportPropertyChanging("UserID")
            Me._UserID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("UserID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property PortalID() As Integer
        Get
            Return Me._PortalID
        End Get
        Set
            Me.ReportPropertyChanging("PortalID")
            Me._PortalID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("PortalID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderNumber() As String
        Get
            Return Me._OrderNumber
        End Get
        Set
            Me.ReportPropertyChanging("OrderNumber")
            Me._OrderNumber = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("OrderNumber")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderDate() As Date
        Get
            Return Me._OrderDate
        End Get
        Set
            Me.ReportPropertyChanging("OrderDate")
            Me._OrderDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OrderDate")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ShipDate() As Date
        Get
            Return Me._ShipDate
        End Get
        Set
            Me.ReportPropertyChanging("ShipDate")
            Me._ShipDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ShipDate")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ShippingAddressID() As Integer
        Get
            Return Me._ShippingAddressID
        End Get
        Set
            Me.ReportPropertyChanging("ShippingAddressID")
            Me._ShippingAddressID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ShippingAddressID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property BillingAddressID() As Integer
        Get
            Return Me._BillingAddressID
        End Get
        Set
            Me.ReportPropertyChanging("BillingAddressID")
            Me._BillingAddressID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("BillingAddressID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Tax() As Decimal
        Get
            Return Me._Tax
        End Get
        Set
            Me.ReportPropertyChanging("Tax")
            Me._Tax = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Tax")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ShippingCost() As Decimal
        Get
            Return Me._ShippingCost
        End Get
        Set
            Me.ReportPropertyChanging("ShippingCost")
            Me._ShippingCost = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ShippingCost")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderIsPlaced() As Boolean
        Get
            Return Me._OrderIsPlaced
        End Get
        Set
            Me.ReportPropertyChanging("OrderIsPlaced")
            Me._OrderIsPlaced = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OrderIsPlaced")
        End Set
    End Property
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_OrderDetails_Store_Orders", "Store_OrderDetails"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Store_OrderDetails() As EntityCollection(Of Store_OrderDetails)
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_OrderDetails)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_OrderDetails")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_OrderDetails)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_OrderDetails", value)
            End If
        End Set
    End Property
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_Orders", "Store_Orders1"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Store_Orders1() As Store_Orders
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1").Value
        End Get
        Set
            CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1").Value = value
        End Set
    End Property
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property Store_Orders1Reference() As EntityReference(Of Store_Orders)
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1", value)
            End If
        End Set
    End Property
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_Orders", "Store_Orders"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Store_Orders2() As Store_Orders
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders").Value
        End Get
        Set
            CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders").Value = value
        End Set
    End Property
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property Store_Orders2Reference() As EntityReference(Of Store_Orders)
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders", value)
            End If
        End Set
    End Property
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Store_OrderStatus() As Store_OrderStatus
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus").Value
        End Get
        Set
            CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus").Value = value
        End Set
    End Property
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property Store_OrderStatusReference() As EntityReference(Of Store_OrderStatus)
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus", value)
            End If
        End Set
    End Property
End Class

<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_OrderStatus"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class Store_OrderStatus
    Inherits EntityObject
    
    Private _OrderStatusID As Integer
    Private _OrderStatusText As String
    Private _ListOrder As Integer
    
    '''<summary>
    '''Create a new Store_OrderStatus object.
    '''</summary>
    '''<param name="orderStatusID">Initial value of the OrderStatusID property.</param>
    '''<param name="orderStatusText">Initial value of the OrderStatusText property.</param>
    '''<param name="listOrder">Initial value of the ListOrder property.</param>
    Public Shared Function CreateStore_OrderStatus(ByVal orderStatusID As Integer, ByVal orderStatusText As String, ByVal listOrder As Integer) As Store_OrderStatus
        Dim newOrderStatus As New Store_OrderStatus
        newOrderStatus.OrderStatusID = orderStatusID
        newOrderStatus.OrderStatusText = orderStatusText
        newOrderStatus.ListOrder = listOrder
        Return newOrderStatus
    End Function
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderStatusID() As Integer
        Get
            Return Me._OrderStatusID
        End Get
        Set
            Me.ReportPropertyChanging("OrderStatusID")
            Me._OrderStatusID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OrderStatusID")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderStatusText() As String
        Get
            Return Me._OrderStatusText
        End Get
        Set
            Me.ReportPropertyChanging("OrderStatusText")
            Me._OrderStatusText = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("OrderStatusText")
        End Set
    End Property
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ListOrder() As Integer
        Get
            Return Me._ListOrder
        End Get
        Set
            Me.ReportPropertyChanging("ListOrder")
            Me._ListOrder = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ListOrder")
        End Set
    End Property
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_OrderStatus", "Store_Orders"),  _
     XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Store_Orders() As EntityCollection(Of Store_Orders)
        Get
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_Orders")
        End Get
        Set
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_Orders", value)
            End If
        End Set
    End Property
End Class
