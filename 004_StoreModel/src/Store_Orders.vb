' Defines the order entity with eleven non-nullable columns and four relationships. The columns
' cover identity and owner numbers, an order number string, order and ship dates, two address
' numbers, tax and shipping amounts, and a placed flag. Its lines come through the collection side
' of the one-to-many shared with the order detail entity. A self-referencing relationship with two
' single-valued ends is exposed as Store_Orders1 and Store_Orders2, and a status entity is linked
' through Store_OrderStatus. Each scalar setter runs a changing hook, reports, stores through
' StructuralObject.SetValidValue, reports again and runs a changed hook; only OrderID first checks
' whether the value differs.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Orders")> _
<DataContractAttribute(IsReference:=True)> _
Partial Public Class Store_Orders
    Inherits EntityObject
    #Region "Factory Method"
    ''' <summary>
    ''' Takes every non-nullable column, eleven arguments in the same order as the properties, and
    ''' leaves all relationships empty. Passing Nothing for orderNumber makes the OrderNumber setter
    ''' throw, so no order is returned.
    ''' </summary>
    Public Shared Function CreateStore_Orders(ByVal orderID As Global.System.Int32, ByVal userID As Global.System.Int32, ByVal portalID As Global.System.Int32, ByVal orderNumber As Global.System.String, ByVal orderDate As Global.System.DateTime, ByVal shipDate As Global.System.DateTime, ByVal shippingAddressID As Global.System.Int32, ByVal billingAddressID As Global.System.Int32, ByVal tax As Global.System.Decimal, ByVal shippingCost As Global.System.Decimal, ByVal orderIsPlaced As Global.System.Boolean) As Store_Orders
        Dim order As New Store_Orders()
        order.OrderID = orderID
        order.UserID = userID
        order.PortalID = portalID
        order.OrderNumber = orderNumber
        order.OrderDate = orderDate
        order.ShipDate = shipDate
        order.ShippingAddressID = shippingAddressID
        order.BillingAddressID = billingAddressID
        order.Tax = tax
        order.ShippingCost = shippingCost
        order.OrderIsPlaced = orderIsPlaced
        Return order
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' Entity key of the order, the only property here whose setter compares before acting.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property OrderID() As Global.System.Int32
        Get
            Return _OrderID
        End Get
        Set(ByVal value As Global.System.Int32)
            ' With the factory passing 0 to a new order, the field already holds 0, so the block
            ' is skipped and no notification fires.
            If (_OrderID <> value) Then
                OnOrderIDChanging(value)
                ReportPropertyChanging("OrderID")
                _OrderID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("OrderID")
                OnOrderIDChanged()
            End If
        End Set
    End Property
    Private _OrderID As Global.System.Int32
    Partial Private Sub OnOrderIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnOrderIDChanged()
    End Sub

    ''' <summary>
    ''' UserID is a plain number; this class has no navigation property to a user entity.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property UserID() As Global.System.Int32
        Get
            Return _UserID
        End Get
        Set(ByVal value As Global.System.Int32)
            OnUserIDChanging(value)
            ReportPropertyChanging("UserID")
            _UserID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UserID")
            OnUserIDChanged()
        End Set
    End Property
    Private _UserID As Global.System.Int32
    Partial Private Sub OnUserIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnUserIDChanged()
    End Sub

    ''' <summary>
    ''' PortalID is required and unguarded, so each assignment is reported even when the number is
    ''' unchanged.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property PortalID() As Global.System.Int32
        Get
            Return _PortalID
        End Get
        Set(ByVal value As Global.System.Int32)
            OnPortalIDChanging(value)
            ReportPropertyChanging("PortalID")
            _PortalID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("PortalID")
            OnPortalIDChanged()
        End Set
    End Property
    Private _PortalID As Global.System.Int32
    Partial Private Sub OnPortalIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnPortalIDChanged()
    End Sub

    ''' <summary>
    ''' OrderNumber is the only string column here, and it is declared non-nullable.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property OrderNumber() As Global.System.String
        Get
            Return _OrderNumber
        End Get
        Set(ByVal value As Global.System.String)
            OnOrderNumberChanging(value)
            ReportPropertyChanging("OrderNumber")
            ' Passing False makes SetValidValue raise ConstraintException for Nothing; that
            ' happens after ReportPropertyChanging has run, and _OrderNumber keeps its previous
            ' value.
            _OrderNumber = StructuralObject.SetValidValue(value, False)
            ReportPropertyChanged("OrderNumber")
            OnOrderNumberChanged()
        End Set
    End Property
    Private _OrderNumber As Global.System.String
    Partial Private Sub OnOrderNumberChanging(ByVal value As Global.System.String)
    End Sub
    Partial Private Sub OnOrderNumberChanged()
    End Sub

    ''' <summary>
    ''' OrderDate is a required DateTime, stored as given without comparison to ShipDate.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property OrderDate() As Global.System.DateTime
        Get
            Return _OrderDate
        End Get
        Set(ByVal value As Global.System.DateTime)
            OnOrderDateChanging(value)
            ReportPropertyChanging("OrderDate")
            _OrderDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("OrderDate")
            OnOrderDateChanged()
        End Set
    End Property
    Private _OrderDate As Global.System.DateTime
    Partial Private Sub OnOrderDateChanging(ByVal value As Global.System.DateTime)
    End Sub
    Partial Private Sub OnOrderDateChanged()
    End Sub

    ''' <summary>
    ''' ShipDate is non-nullable, so an order carries a ship date from creation; the factory demands
    ''' one alongside OrderDate.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property ShipDate() As Global.System.DateTime
        Get
            Return _ShipDate
        End Get
        Set(ByVal value As Global.System.DateTime)
            OnShipDateChanging(value)
            ReportPropertyChanging("ShipDate")
            _ShipDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("ShipDate")
            OnShipDateChanged()
        End Set
    End Property
    Private _ShipDate As Global.System.DateTime
    Partial Private Sub OnShipDateChanging(ByVal value As Global.System.DateTime)
    End Sub
    Partial Private Sub OnShipDateChanged()
    End Sub

    ''' <summary>
    ''' ShippingAddressID and BillingAddressID are plain integers with no navigation properties
    ''' here, and nothing in this class compares them.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property ShippingAddressID() As Global.System.Int32
        Get
            Return _ShippingAddressID
        End Get
        Set(ByVal value As Global.System.Int32)
            OnShippingAddressIDChanging(value)
            ReportPropertyChanging("ShippingAddressID")
            _ShippingAddressID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("ShippingAddressID")
            OnShippingAddressIDChanged()
        End Set
    End Property
    Private _ShippingAddressID As Global.System.Int32
    Partial Private Sub OnShippingAddressIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnShippingAddressIDChanged()
    End Sub

    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property BillingAddressID() As Global.System.Int32
        Get
            Return _BillingAddressID
        End Get
        Set(ByVal value As Global.System.Int32)
            OnBillingAddressIDChanging(value)
            ReportPropertyChanging("BillingAddressID")
            _BillingAddressID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("BillingAddressID")
            OnBillingAddressIDChanged()
        End Set
    End Property
    Private _BillingAddressID As Global.System.Int32
    Partial Private Sub OnBillingAddressIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnBillingAddressIDChanged()
    End Sub

    ''' <summary>
    ''' Tax is stored as given; this class computes no total from it, ShippingCost or the order
    ''' lines.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property Tax() As Global.System.Decimal
        Get
            Return _Tax
        End Get
        Set(ByVal value As Global.System.Decimal)
            OnTaxChanging(value)
            ReportPropertyChanging("Tax")
            _Tax = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Tax")
            OnTaxChanged()
        End Set
    End Property
    Private _Tax As Global.System.Decimal
    Partial Private Sub OnTaxChanging(ByVal value As Global.System.Decimal)
    End Sub
    Partial Private Sub OnTaxChanged()
    End Sub

    ''' <summary>
    ''' ShippingCost follows the same unguarded Decimal pattern as Tax.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property ShippingCost() As Global.System.Decimal
        Get
            Return _ShippingCost
        End Get
        Set(ByVal value As Global.System.Decimal)
            OnShippingCostChanging(value)
            ReportPropertyChanging("ShippingCost")
            _ShippingCost = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("ShippingCost")
            OnShippingCostChanged()
        End Set
    End Property
    Private _ShippingCost As Global.System.Decimal
    Partial Private Sub OnShippingCostChanging(ByVal value As Global.System.Decimal)
    End Sub
    Partial Private Sub OnShippingCostChanged()
    End Sub

    ''' <summary>
    ''' OrderIsPlaced is a required flag; its setter does not consult the lines or the status
    ''' relationship.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property OrderIsPlaced() As Global.System.Boolean
        Get
            Return _OrderIsPlaced
        End Get
        Set(ByVal value As Global.System.Boolean)
            OnOrderIsPlacedChanging(value)
            ReportPropertyChanging("OrderIsPlaced")
            _OrderIsPlaced = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("OrderIsPlaced")
            OnOrderIsPlacedChanged()
        End Set
    End Property
    Private _OrderIsPlaced As Global.System.Boolean
    Partial Private Sub OnOrderIsPlacedChanging(ByVal value As Global.System.Boolean)
    End Sub
    Partial Private Sub OnOrderIsPlacedChanged()
    End Sub

    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' Collection side of the one-to-many with order lines; each line's Store_Orders reference
    ''' points back to this order.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_OrderDetails_Store_Orders", "Store_OrderDetails")> _
    Public Property Store_OrderDetails() As EntityCollection(Of Store_OrderDetails)
        Get
            ' Returns the collection held for this order, creating it on first use, so it is empty
            ' rather than Nothing when there are no lines.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_OrderDetails)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_OrderDetails")
        End Get
        Set(ByVal value As EntityCollection(Of Store_OrderDetails))
            ' Only a non-Nothing collection is bound to this entity, so a missing value leaves the
            ' current collection untouched.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_OrderDetails)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_OrderDetails", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' One single-valued end of the self-referencing relationship, reached through role
    ''' "Store_Orders1".
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_Orders", "Store_Orders1")> _
    Public Property Store_Orders1() As Store_Orders
        Get
            ' Nothing when no order is held at this end.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1").Value
        End Get
        Set(ByVal value As Store_Orders)
            ' Assigning an order here relates it to this one through the self-referencing
            ' relationship; assigning Nothing removes that relationship.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the EntityReference for the "Store_Orders1" end so it can be loaded or identified by
    ''' EntityKey.
    ''' </summary>
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_Orders1Reference() As EntityReference(Of Store_Orders)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1")
        End Get
        Set(ByVal value As EntityReference(Of Store_Orders))
            If value IsNot Nothing Then
                ' Binds a reference supplied from outside to this entity under role
                ' "Store_Orders1"; Nothing is skipped.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders1", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opposite end of the same relationship, role "Store_Orders": if order A has Store_Orders1 set
    ''' to B, B.Store_Orders2 returns A.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_Orders", "Store_Orders")> _
    Public Property Store_Orders2() As Store_Orders
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders").Value
        End Get
        Set(ByVal value As Store_Orders)
            ' Setting this end changes the same relationship as Store_Orders1 does, viewed from
            ' the other order.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the EntityReference for the "Store_Orders" end of the self-referencing relationship.
    ''' </summary>
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_Orders2Reference() As EntityReference(Of Store_Orders)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders")
        End Get
        Set(ByVal value As EntityReference(Of Store_Orders))
            If value IsNot Nothing Then
                ' Binds a reference supplied from outside under role "Store_Orders"; Nothing is
                ' skipped.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_Orders", "Store_Orders", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Single-valued link to a status entity; this class has no scalar status column, so the status
    ''' is held only in this relationship.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus")> _
    Public Property Store_OrderStatus() As Store_OrderStatus
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus").Value
        End Get
        Set(ByVal value As Store_OrderStatus)
            ' Assigning a status replaces any previous one; Nothing removes the link.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the status EntityReference so it can be loaded on demand or identified by EntityKey.
    ''' </summary>
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_OrderStatusReference() As EntityReference(Of Store_OrderStatus)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus")
        End Get
        Set(ByVal value As EntityReference(Of Store_OrderStatus))
            If value IsNot Nothing Then
                ' Binds a reference supplied from outside, as on deserialization, under the status
                ' relationship; Nothing is skipped.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_OrderStatus)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus", value)
            End If
        End Set
    End Property
    #End Region
End Class
