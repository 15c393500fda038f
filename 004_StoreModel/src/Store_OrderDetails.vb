' Defines an order line entity with four required columns: a key, a product number, a quantity and
' a unit price. It also has a single-valued link to the order it belongs to. The product is held
' only as the integer ProductID, while the order link lives solely in the relationship behind
' Store_Orders and Store_OrdersReference. Setters follow the changing hook, report, store, report,
' changed hook sequence, and only the key setter skips work when the value is unchanged.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_OrderDetails")> _
<DataContractAttribute(IsReference:=True)> _
Partial Public Class Store_OrderDetails
    Inherits EntityObject
    #Region "Factory Method"
    ''' <summary>
    ''' Fills all four required columns and leaves the order link unset. CreateStore_OrderDetails(0,
    ''' 17, 2, 9.5D) keeps OrderDetailID at 0 with no notification and stores 17, 2 and 9.5,
    ''' reporting a change for each.
    ''' </summary>
    Public Shared Function CreateStore_OrderDetails(ByVal orderDetailID As Global.System.Int32, ByVal productID As Global.System.Int32, ByVal quantity As Global.System.Int32, ByVal unitCost As Global.System.Decimal) As Store_OrderDetails
        Dim orderDetail As New Store_OrderDetails()
        orderDetail.OrderDetailID = orderDetailID
        orderDetail.ProductID = productID
        orderDetail.Quantity = quantity
        orderDetail.UnitCost = unitCost
        Return orderDetail
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' Entity key of the line; the comparison in its setter keeps an unchanged key away from the
    ''' change tracker.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property OrderDetailID() As Global.System.Int32
        Get
            Return _OrderDetailID
        End Get
        Set(ByVal value As Global.System.Int32)
            If (_OrderDetailID <> value) Then
                OnOrderDetailIDChanging(value)
                ReportPropertyChanging("OrderDetailID")
                _OrderDetailID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("OrderDetailID")
                OnOrderDetailIDChanged()
            End If
        End Set
    End Property
    Private _OrderDetailID As Global.System.Int32
    Partial Private Sub OnOrderDetailIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnOrderDetailIDChanged()
    End Sub

    ''' <summary>
    ''' ProductID is a plain column with no navigation property in this class, so setting it neither
    ''' loads nor checks a product.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property ProductID() As Global.System.Int32
        Get
            Return _ProductID
        End Get
        Set(ByVal value As Global.System.Int32)
            OnProductIDChanging(value)
            ReportPropertyChanging("ProductID")
            _ProductID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("ProductID")
            OnProductIDChanged()
        End Set
    End Property
    Private _ProductID As Global.System.Int32
    Partial Private Sub OnProductIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnProductIDChanged()
    End Sub

    ''' <summary>
    ''' Quantity and UnitCost are stored separately, and this class computes no line total from
    ''' them.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property Quantity() As Global.System.Int32
        Get
            Return _Quantity
        End Get
        Set(ByVal value As Global.System.Int32)
            OnQuantityChanging(value)
            ReportPropertyChanging("Quantity")
            _Quantity = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Quantity")
            OnQuantityChanged()
        End Set
    End Property
    Private _Quantity As Global.System.Int32
    Partial Private Sub OnQuantityChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnQuantityChanged()
    End Sub

    ''' <summary>
    ''' UnitCost is Decimal, so an amount such as 9.5 is held in exact decimal digits; SetValidValue
    ''' passes it through unchanged.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property UnitCost() As Global.System.Decimal
        Get
            Return _UnitCost
        End Get
        Set(ByVal value As Global.System.Decimal)
            OnUnitCostChanging(value)
            ReportPropertyChanging("UnitCost")
            _UnitCost = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UnitCost")
            OnUnitCostChanged()
        End Set
    End Property
    Private _UnitCost As Global.System.Decimal
    Partial Private Sub OnUnitCostChanging(ByVal value As Global.System.Decimal)
    End Sub
    Partial Private Sub OnUnitCostChanged()
    End Sub

    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' Link to the owning order; this class has no scalar order column, so this relationship is the
    ''' only record of which order the line belongs to.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_OrderDetails_Store_Orders", "Store_Orders")> _
    Public Property Store_Orders() As Store_Orders
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders").Value
        End Get
        Set(ByVal value As Store_Orders)
            ' Assigning an order also places this line in that order's Store_OrderDetails
            ' collection; assigning Nothing removes it from the relationship.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the EntityReference so the order can be loaded on demand or identified by its
    ''' EntityKey.
    ''' </summary>
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_OrdersReference() As EntityReference(Of Store_Orders)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders")
        End Get
        Set(ByVal value As EntityReference(Of Store_Orders))
            If value IsNot Nothing Then
                ' Binds a reference supplied from outside, as on deserialization, to this entity;
                ' Nothing is skipped by the check above.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Orders)("StoreModel.FK_Store_OrderDetails_Store_Orders", "Store_Orders", value)
            End If
        End Set
    End Property
    #End Region
End Class
