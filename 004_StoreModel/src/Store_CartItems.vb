' Defines a cart line entity that Entity Framework's ObjectContext tracks. It has three required
' scalar columns (a key, a count and a creation time) and single-valued links to a cart and to a
' product. Each scalar setter calls a partial hook, notifies the change tracker, stores the value
' through StructuralObject.SetValidValue, notifies again and calls a second hook, so the context
' can record the old value before it is lost. The navigation properties have no fields of their
' own; they go through the RelationshipManager that EntityObject supplies, keyed by relationship
' name and target role.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_CartItems")> _
<DataContractAttribute(IsReference:=True)> _
Partial Public Class Store_CartItems
    Inherits EntityObject
    #Region "Factory Method"
    ''' <summary>
    ''' Builds a detached item with only the non-nullable columns filled; the cart and product links
    ''' stay empty until assigned. With itemID 0 the key setter finds the default 0 already stored
    ''' and skips its notifications, whereas Quantity and DateCreated report a change even when
    ''' given their defaults.
    ''' </summary>
    Public Shared Function CreateStore_CartItems(ByVal itemID As Global.System.Int32, ByVal quantity As Global.System.Int32, ByVal dateCreated As Global.System.DateTime) As Store_CartItems
        Dim cartItem As New Store_CartItems()
        cartItem.ItemID = itemID
        cartItem.Quantity = quantity
        cartItem.DateCreated = dateCreated
        Return cartItem
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' Marks ItemID as the entity key, which is why only this setter compares the old and new
    ''' values before doing anything.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property ItemID() As Global.System.Int32
        Get
            Return _ItemID
        End Get
        Set(ByVal value As Global.System.Int32)
            ' ReportPropertyChanging must run before the field is overwritten so the change
            ' tracker can record the value being replaced. Once the item is attached and saved,
            ' changing the key makes that call throw, so ItemID can only be changed on a new item.
            If (_ItemID <> value) Then
                OnItemIDChanging(value)
                ReportPropertyChanging("ItemID")
                ' For a value type SetValidValue returns the argument unchanged, so the call only
                ' keeps the setter pattern uniform.
                _ItemID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ItemID")
                OnItemIDChanged()
            End If
        End Set
    End Property
    Private _ItemID As Global.System.Int32
    Partial Private Sub OnItemIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnItemIDChanged()
    End Sub

    ''' <summary>
    ''' No equality check here: assigning the current quantity still raises both notifications and
    ''' runs both hooks.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property Quantity() As Global.System.Int32
        Get
            Return _Quantity
        End Get
        Set(ByVal value As Global.System.Int32)
            ' The hook receives the new value while _Quantity still holds the old one, so an
            ' implementation can compare them; if it throws, nothing is reported and the field is
            ' left as it was.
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

    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property DateCreated() As Global.System.DateTime
        Get
            Return _DateCreated
        End Get
        Set(ByVal value As Global.System.DateTime)
            ' Same order as Quantity; an item created with New rather than the factory keeps
            ' DateTime's default here until it is assigned.
            OnDateCreatedChanging(value)
            ReportPropertyChanging("DateCreated")
            _DateCreated = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("DateCreated")
            OnDateCreatedChanged()
        End Set
    End Property
    Private _DateCreated As Global.System.DateTime
    Partial Private Sub OnDateCreatedChanging(ByVal value As Global.System.DateTime)
    End Sub
    Partial Private Sub OnDateCreatedChanged()
    End Sub

    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' XmlIgnore and SoapIgnore keep the XML and SOAP serializers from following the link into the
    ''' cart, while DataMember keeps it in data contract serialization, where IsReference lets
    ''' shared objects appear once.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_CartItems_Store_Cart", "Store_Cart")> _
    Public Property Store_Cart() As Store_Cart
        Get
            ' Returns the entity held in the reference, or Nothing when no cart is present in it.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Cart)("StoreModel.FK_Store_CartItems_Store_Cart", "Store_Cart").Value
        End Get
        Set(ByVal value As Store_Cart)
            ' Assigning a cart relates this item to that cart through the named relationship;
            ' assigning Nothing removes the relationship.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Cart)("StoreModel.FK_Store_CartItems_Store_Cart", "Store_Cart").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the EntityReference itself, so callers can Load it or read its EntityKey without
    ''' going through the cart object.
    ''' </summary>
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_CartReference() As EntityReference(Of Store_Cart)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Cart)("StoreModel.FK_Store_CartItems_Store_Cart", "Store_Cart")
        End Get
        Set(ByVal value As EntityReference(Of Store_Cart))
            ' A Nothing value is ignored, so the reference already held by the RelationshipManager
            ' stays in place.
            If value IsNot Nothing Then
                ' Binds a reference built elsewhere, as during deserialization, to this entity
                ' under the given relationship and role.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Cart)("StoreModel.FK_Store_CartItems_Store_Cart", "Store_Cart", value)
            End If
        End Set
    End Property

    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_CartItems_Store_Products", "Store_Products")> _
    Public Property Store_Products() As Store_Products
        Get
            ' Same pattern for the product this line refers to; Nothing when no product is held.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_CartItems_Store_Products", "Store_Products").Value
        End Get
        Set(ByVal value As Store_Products)
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_CartItems_Store_Products", "Store_Products").Value = value
        End Set
    End Property
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_ProductsReference() As EntityReference(Of Store_Products)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_CartItems_Store_Products", "Store_Products")
        End Get
        Set(ByVal value As EntityReference(Of Store_Products))
            ' As with the cart reference, only a non-Nothing reference is installed.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Products)("StoreModel.FK_Store_CartItems_Store_Products", "Store_Products", value)
            End If
        End Set
    End Property
    #End Region
End Class
