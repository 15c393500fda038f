Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Cart")> _
<DataContractAttribute(IsReference:=True)> _
Partial Public Class Store_Cart
    Inherits EntityObject
    #Region "Factory Method"
    ''' <summary>
    ''' Builds an unattached cart with its key set; its items are linked through Store_CartItems.
    ''' </summary>
    Public Shared Function CreateStore_Cart(ByVal cartID As Global.System.String) As Store_Cart
        ' The new cart is not attached to any context; it joins one only when a caller adds or
        ' attaches it.
        Dim cart As New Store_Cart()
        ' The key is set through the property so the change reporting and the non-null check run.
        ' On a new cart _CartID is already Nothing, so passing Nothing makes the setter skip its
        ' body and leaves the key Nothing.
        cart.CartID = cartID
        Return cart
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' EntityKeyProperty marks CartID as the cart's whole entity key.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property CartID() As Global.System.String
        Get
            Return _CartID
        End Get
        Set(ByVal value As Global.System.String)
            ' String.Equals compares ordinally and handles Nothing, so assigning the current value
            ' again, such as "cart-1" twice, raises no change notifications.
            If Not String.Equals(_CartID, value) Then
                ' Changing must come before the write and Changed after it, so the change tracker
                ' sees both the old and the new value.
                ReportPropertyChanging("CartID")
                ' With isNullable False, SetValidValue rejects Nothing by throwing a
                ' ConstraintException.
                _CartID = StructuralObject.SetValidValue(value, False)
                ReportPropertyChanged("CartID")
            End If
        End Set
    End Property
    Private _CartID As Global.System.String
    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' XmlIgnore and SoapIgnore leave the items out of XML and SOAP serialization, while DataMember
    ''' keeps them in data contract serialization.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_CartItems_Store_Cart", "Store_CartItems")> _
    Public Property Store_CartItems() As EntityCollection(Of Store_CartItems)
        Get
            ' The association name and role name must match the assembly's
            ' EdmRelationshipAttribute exactly, or the relationship manager cannot find this end.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_CartItems)("StoreModel.FK_Store_CartItems_Store_Cart", "Store_CartItems")
        End Get
        Set(ByVal value As EntityCollection(Of Store_CartItems))
            ' Assigning Nothing does nothing, so the existing collection stays in place.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_CartItems)("StoreModel.FK_Store_CartItems_Store_Cart", "Store_CartItems", value)
            End If
        End Set
    End Property
    #End Region
End Class
