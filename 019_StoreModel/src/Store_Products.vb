' Defines the Entity Framework entity for a product row in the StoreModel conceptual model,
' derived from EntityObject so an object context can track it. Every scalar property follows one
' pattern: the setter reports the pending change, passes the value through
' StructuralObject.SetValidValue, stores it in a private backing field, then reports the completed
' change, so the change tracker and PropertyChanged listeners see each edit. Navigation properties
' reach the related cart items, category and reviews through the RelationshipManager instead of
' fields. The shared factory builds a detached product with its non-nullable columns set.
Imports System
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Data.Objects.DataClasses

''' <summary>
''' No Metadata Documentation available.
''' </summary>
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Products"), Serializable(), DataContractAttribute(IsReference:=true)> _
Public Class Store_Products
    Inherits EntityObject
    #Region "Primitive Properties"
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false), DataMemberAttribute()> _
    Public Property ProductID() As Integer
        Get
            ' Returns the backing field directly, so reads raise no events and do not touch any
            ' object context.
            Return _ProductID
        End Get
        Set
            ' The name passed here must match the property name exactly, because the change
            ' tracker uses it to find the member whose original value it records.
            Me.ReportPropertyChanging("ProductID")
            ' For value types SetValidValue returns its argument unchanged, so any Integer is
            ' accepted, and the setter keeps the same shape as the null-checked string setters.
            _ProductID = StructuralObject.SetValidValue(value)
            ' Must follow the matching ReportPropertyChanging for the same name; the pair brackets
            ' the assignment so the tracker can mark the property modified and raise
            ' PropertyChanged.
            Me.ReportPropertyChanged("ProductID")
        End Set
    End Property
    ''' <summary>
    ''' Writing this backing field directly skips change reporting, so an attached context would not
    ''' see the edit.
    ''' </summary>
    Private _ProductID As Integer
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property PortalID() As Integer
        Get
            Return _PortalID
        End Get
        Set
            Me.ReportPropertyChanging("PortalID")
            ' PortalID is an ordinary non-nullable column, so zero or any other Integer is stored
            ' as given; nothing here validates it.
            _PortalID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("PortalID")
        End Set
    End Property
    Private _PortalID As Integer
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property Manufacturer() As String
        Get
            Return _Manufacturer
        End Get
        Set
            Me.ReportPropertyChanging("Manufacturer")
            ' The true argument lets SetValidValue accept Nothing, matching the nullable column;
            ' Manufacturer and the other optional strings stay Nothing on a product built by the
            ' factory.
            _Manufacturer = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Manufacturer")
        End Set
    End Property
    Private _Manufacturer As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property ProductNumber() As String
        Get
            Return _ProductNumber
        End Get
        Set
            Me.ReportPropertyChanging("ProductNumber")
            _ProductNumber = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ProductNumber")
        End Set
    End Property
    Private _ProductNumber As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property ModelName() As String
        Get
            Return _ModelName
        End Get
        Set
            Me.ReportPropertyChanging("ModelName")
            _ModelName = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ModelName")
        End Set
    End Property
    Private _ModelName As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property ProductImage() As String
        Get
            Return _ProductImage
        End Get
        Set
            Me.ReportPropertyChanging("ProductImage")
            ' ProductImage is kept as a plain optional string; no path or format is checked here.
            _ProductImage = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ProductImage")
        End Set
    End Property
    Private _ProductImage As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property UnitCost() As Decimal
        Get
            Return _UnitCost
        End Get
        Set
            Me.ReportPropertyChanging("UnitCost")
            ' UnitCost is a non-nullable Decimal, so it always holds a value, zero until the
            ' factory or a caller sets it.
            _UnitCost = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("UnitCost")
        End Set
    End Property
    Private _UnitCost As Decimal
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property Summary() As String
        Get
            Return _Summary
        End Get
        Set
            Me.ReportPropertyChanging("Summary")
            _Summary = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Summary")
        End Set
    End Property
    Private _Summary As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set
            Me.ReportPropertyChanging("Description")
            ' This Description accepts Nothing, unlike the required Description on the
            ' shipping-rate entity.
            _Description = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property Featured() As Boolean
        Get
            Return _Featured
        End Get
        Set
            Me.ReportPropertyChanging("Featured")
            ' Featured and Archived are plain flags; setting one changes only its own field.
            _Featured = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Featured")
        End Set
    End Property
    Private _Featured As Boolean
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property Archived() As Boolean
        Get
            Return _Archived
        End Get
        Set
            Me.ReportPropertyChanging("Archived")
            _Archived = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Archived")
        End Set
    End Property
    Private _Archived As Boolean
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property CreatedByUser() As String
        Get
            Return _CreatedByUser
        End Get
        Set
            Me.ReportPropertyChanging("CreatedByUser")
            ' CreatedByUser is an optional string, and the setter does not fill it in by itself.
            _CreatedByUser = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("CreatedByUser")
        End Set
    End Property
    Private _CreatedByUser As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property CreatedDate() As Nullable(Of DateTime)
        Get
            Return _CreatedDate
        End Get
        Set
            Me.ReportPropertyChanging("CreatedDate")
            ' CreatedDate is Nullable(Of DateTime); Nothing is passed through and stored, and no
            ' date is supplied automatically when a product is created.
            _CreatedDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("CreatedDate")
        End Set
    End Property
    Private _CreatedDate As Nullable(Of DateTime)
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property ProductWeight() As Decimal
        Get
            Return _ProductWeight
        End Get
        Set
            Me.ReportPropertyChanging("ProductWeight")
            _ProductWeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductWeight")
        End Set
    End Property
    ''' <summary>
    ''' The field initializer gives ProductWeight 0.85 on every new instance, including those from
    ''' the factory, which takes no weight argument; because it bypasses the setter, no change is
    ''' reported for that starting value.
    ''' </summary>
    Private _ProductWeight As Decimal = 0.85D
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property SaleStartDate() As Nullable(Of DateTime)
        Get
            Return _SaleStartDate
        End Get
        Set
            Me.ReportPropertyChanging("SaleStartDate")
            ' SaleStartDate and SaleEndDate are independent optional values; neither setter
            ' compares them, so any check that they form a valid window must happen in the caller.
            _SaleStartDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("SaleStartDate")
        End Set
    End Property
    Private _SaleStartDate As Nullable(Of DateTime)
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property SaleEndDate() As Nullable(Of DateTime)
        Get
            Return _SaleEndDate
        End Get
        Set
            Me.ReportPropertyChanging("SaleEndDate")
            _SaleEndDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("SaleEndDate")
        End Set
    End Property
    Private _SaleEndDate As Nullable(Of DateTime)
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property SalePrice() As Nullable(Of Decimal)
        Get
            Return _SalePrice
        End Get
        Set
            Me.ReportPropertyChanging("SalePrice")
            ' SalePrice may be Nothing, which keeps a missing sale price distinct from a sale
            ' price of zero.
            _SalePrice = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("SalePrice")
        End Set
    End Property
    Private _SalePrice As Nullable(Of Decimal)
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property IsDeleted() As Boolean
        Get
            Return _IsDeleted
        End Get
        Set
            Me.ReportPropertyChanging("IsDeleted")
            ' Setting IsDeleted only changes the flag; the entity stays in the context and the
            ' store unless it is deleted through the context.
            _IsDeleted = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("IsDeleted")
        End Set
    End Property
    Private _IsDeleted As Boolean
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property ProductHeight() As Decimal
        Get
            Return _ProductHeight
        End Get
        Set
            Me.ReportPropertyChanging("ProductHeight")
            ' The three dimension properties are non-nullable Decimals that start at zero; unlike
            ' ProductWeight they have no initializer, and the factory takes each of them as an
            ' argument.
            _ProductHeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductHeight")
        End Set
    End Property
    Private _ProductHeight As Decimal
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property ProductLength() As Decimal
        Get
            Return _ProductLength
        End Get
        Set
            Me.ReportPropertyChanging("ProductLength")
            _ProductLength = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductLength")
        End Set
    End Property
    Private _ProductLength As Decimal
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property ProductWidth() As Decimal
        Get
            Return _ProductWidth
        End Get
        Set
            Me.ReportPropertyChanging("ProductWidth")
            _ProductWidth = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductWidth")
        End Set
    End Property
    Private _ProductWidth As Decimal
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property Keywords() As String
        Get
            Return _Keywords
        End Get
        Set
            Me.ReportPropertyChanging("Keywords")
            ' Keywords is held as a single optional string; no splitting or normalising is done
            ' here.
            _Keywords = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Keywords")
        End Set
    End Property
    Private _Keywords As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property StockQuantity() As Integer
        Get
            Return _StockQuantity
        End Get
        Set
            Me.ReportPropertyChanging("StockQuantity")
            ' StockQuantity accepts any Integer, negatives included; the setter only records the
            ' change.
            _StockQuantity = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("StockQuantity")
        End Set
    End Property
    Private _StockQuantity As Integer

    #End Region
    #Region "Navigation Properties"
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(),SoapIgnoreAttribute(),DataMemberAttribute(),EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_CartItems_Store_Products", "Store_CartItems")> _
    Public Property Store_CartItems() As EntityCollection(Of Store_CartItems)
        Get
            ' Returns the live collection for the cart-item end of the
            ' FK_Store_CartItems_Store_Products relationship; adding or removing items on it
            ' changes the relationship in the tracker, not a field of this class.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_CartItems)("StoreModel.FK_Store_CartItems_Store_Products", "Store_CartItems")
        End Get
        Set
            ' A Nothing value is ignored, so assigning Nothing does not clear the cart items; the
            ' setter lets a serializer hand over a deserialized collection.
            If (Not value Is Nothing) Then
                ' InitializeRelatedCollection makes the supplied collection this end of the
                ' relationship in place of the one the manager would otherwise create.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_CartItems)("StoreModel.FK_Store_CartItems_Store_Products", "Store_CartItems", value)
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(),SoapIgnoreAttribute(),DataMemberAttribute(),EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Products_Store_Categories", "Store_Categories")> _
    Public Property Store_Categories() As Store_Categories
        Get
            ' Reads through the category EntityReference; Value is Nothing when no category is
            ' loaded or attached for this product.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories").Value
        End Get
        Set
            ' Assigning Nothing here clears the category relationship, unlike the collection
            ' setters, which ignore Nothing.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories").Value = value
        End Set
    End Property
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <BrowsableAttribute(false),DataMemberAttribute()> _
    Public Property Store_CategoriesReference() As EntityReference(Of Store_Categories)
        Get
            ' Exposes the EntityReference itself so callers can Load it or read its EntityKey;
            ' Browsable(false) hides it from designers.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories")
        End Get
        Set
            ' Nothing is ignored, so the existing reference object stays in place.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories", value)
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(),SoapIgnoreAttribute(),DataMemberAttribute(),EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Reviews_Store_Products", "Store_Reviews")> _
    Public Property Store_Reviews() As EntityCollection(Of Store_Reviews)
        Get
            ' Same pattern as Store_CartItems, for the reviews linked through
            ' FK_Store_Reviews_Store_Products; the Store_Products property on Store_Reviews is the
            ' other end of this relationship.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_Reviews)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Reviews")
        End Get
        Set
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_Reviews)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Reviews", value)
            End If
        End Set
    End Property
    
    #End Region
    
    #Region "Factory Method"
    
    ''' <summary>
    ''' Create a new Store_Products object.
    ''' </summary>
    ''' <param name="productID">Initial value of ProductID.</param>
    ''' <param name="portalID">Initial value of PortalID.</param>
    ''' <param name="unitCost">Initial value of UnitCost.</param>
    ''' <param name="featured">Initial value of Featured.</param>
    ''' <param name="archived">Initial value of Archived.</param>
    ''' <param name="isDeleted">Initial value of IsDeleted.</param>
    ''' <param name="productHeight">Initial value of ProductHeight.</param>
    ''' <param name="productLength">Initial value of ProductLength.</param>
    ''' <param name="productWidth">Initial value of ProductWidth.</param>
    ''' <param name="stockQuantity">Initial value of StockQuantity.</param>
    Public Shared Function CreateStore_Products(ByVal productID As Integer, ByVal portalID As Integer, ByVal unitCost As Decimal, ByVal featured As Boolean, ByVal archived As Boolean, ByVal isDeleted As Boolean, ByVal productHeight As Decimal, ByVal productLength As Decimal, ByVal productWidth As Decimal, ByVal stockQuantity As Integer) As Store_Products
        ' The new product is detached and joins a context only when the caller adds or attaches
        ' it.
        Dim newProduct As New Store_Products()
        ' Each assignment goes through the property setter, so SetValidValue and change reporting
        ' run just as for later edits.
        newProduct.ProductID = productID
        newProduct.PortalID = portalID
        newProduct.UnitCost = unitCost
        newProduct.Featured = featured
        newProduct.Archived = archived
        newProduct.IsDeleted = isDeleted
        newProduct.ProductHeight = productHeight
        newProduct.ProductLength = productLength
        newProduct.ProductWidth = productWidth
        newProduct.StockQuantity = stockQuantity
        ' Optional strings, dates and SalePrice stay Nothing and ProductWeight keeps 0.85; for
        ' example CreateStore_Products(1, 0, 9.99D, False, False, False, 1D, 2D, 3D, 5) yields
        ' UnitCost 9.99, height 1, length 2, width 3, StockQuantity 5 and weight 0.85.
        Return newProduct
    End Function

    #End Region

End Class
