' Defines an Entity Framework entity for a store product, mapped to the StoreModel entity type
' Store_Products, plus two display strings built from its fields. Each scalar value lives in a
' private backing field, and each setter wraps the write in ReportPropertyChanging and
' ReportPropertyChanged so the owning context's change tracker sees both the old and the new
' value. Related cart items, the category and the reviews are kept in no field here; they are
' fetched from the RelationshipManager by relationship name and role name, so those strings must
' match the model's associations. The factory fills every non-nullable scalar except
' ProductWeight, which keeps its field default.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
''' <summary>
''' The EdmEntityType attribute binds the class to the model entity by namespace and name.
''' DataContract with IsReference True writes each object once and refers to it by id after that, so
''' a product reached again through its cart items or reviews does not recurse without end.
''' </summary>
<Serializable()> _
<EdmEntityType(NamespaceName:="StoreModel", Name:="Store_Products")> _
<DataContract(IsReference:=True)> _
Public Class Store_Products
    Inherits EntityObject
    ''' <summary>
    ''' Trims only ModelName, then joins it to ProductNumber with one space: ModelName "Widget  "
    ''' and ProductNumber "A-100" give "Widget A-100". A Nothing ProductNumber counts as empty under
    ''' &amp;, which leaves a trailing space. ModelName must not be Nothing, or Trim throws.
    ''' </summary>
    Public ReadOnly Property SKU() As String
        Get
            Return Me.ModelName.Trim & " " & Me.ProductNumber
        End Get
    End Property
    ''' <summary>
    ''' Same string as SKU, but upper-cased as a whole by UCase: "Widget a-100" becomes "WIDGET
    ''' A-100". It has the same rule that ModelName must be set.
    ''' </summary>
    Public ReadOnly Property FullNameAlpha() As String
        Get
            Return UCase(Me.ModelName.Trim & " " & Me.ProductNumber)
        End Get
    End Property
#Region "Factory Method"

    ''' <summary>
    ''' Takes exactly the scalar properties marked IsNullable False, except ProductWeight, so a new
    ''' product has every required column filled. ProductWeight keeps its field default of 0.85. The
    ''' string, date and sale-price properties stay Nothing until set.
    ''' </summary>
    Public Shared Function CreateStore_Products(productID As Integer, portalID As Integer, unitCost As Decimal, featured As Boolean, archived As Boolean, isDeleted As Boolean, productHeight As Decimal, productLength As Decimal, productWidth As Decimal, stockQuantity As Integer) As Store_Products
        Dim store_Products As Store_Products = New Store_Products
        ' Values go through the property setters, so change events fire. For ProductID, a value of
        ' 0 matches the new instance's default and raises none.
        store_Products.ProductID = productID
        store_Products.PortalID = portalID
        store_Products.UnitCost = unitCost
        store_Products.Featured = featured
        store_Products.Archived = archived
        store_Products.IsDeleted = isDeleted
        store_Products.ProductHeight = productHeight
        store_Products.ProductLength = productLength
        store_Products.ProductWidth = productWidth
        store_Products.StockQuantity = stockQuantity
        Return store_Products
    End Function
#End Region
#Region "Primitive Properties"

    ''' <summary>
    ''' The entity key. The RelationshipManager links related entities to a product by this value.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMember()> _
    Public Property ProductID() As Integer
        Get
            Return _ProductID
        End Get
        Set(ByVal value As Integer)
            ' Assigning the current key again is a no-op and raises no change events. Every other
            ' setter here reports a change even when the value is the same.
            If (Me._ProductID <> value) Then
                ' Changing must come before the field write so the tracker can read the original
                ' value. Changed comes after, so listeners see the new one.
                Me.ReportPropertyChanging("ProductID")
                Me._ProductID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ProductID")
            End If
        End Set
    End Property
    Private _ProductID As Integer
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property PortalID() As Integer
        Get
            Return _PortalID
        End Get
        Set(ByVal value As Integer)
            ' There is no equality check here, so assigning the same PortalID still marks the
            ' property as changed in the tracker.
            Me.ReportPropertyChanging("PortalID")
            Me._PortalID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("PortalID")
        End Set
    End Property
    Private _PortalID As Integer
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property Manufacturer() As String
        Get
            Return _Manufacturer
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Manufacturer")
            ' The second argument True lets Nothing through. The other string properties use the
            ' same call, so all of them accept Nothing.
            Me._Manufacturer = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Manufacturer")
        End Set
    End Property
    Private _Manufacturer As String
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property ProductNumber() As String
        Get
            Return _ProductNumber
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("ProductNumber")
            Me._ProductNumber = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("ProductNumber")
        End Set
    End Property
    Private _ProductNumber As String
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property ModelName() As String
        Get
            Return _ModelName
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("ModelName")
            Me._ModelName = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("ModelName")
        End Set
    End Property
    Private _ModelName As String
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property ProductImage() As String
        Get
            Return _ProductImage
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("ProductImage")
            Me._ProductImage = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("ProductImage")
        End Set
    End Property
    Private _ProductImage As String
    
    ''' <summary>
    ''' A required decimal. The optional sale price is kept apart in SalePrice.
    ''' </summary>
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property UnitCost() As Decimal
        Get
            Return _UnitCost
        End Get
        Set(ByVal value As Decimal)
            Me.ReportPropertyChanging("UnitCost")
            Me._UnitCost = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("UnitCost")
        End Set
    End Property
    Private _UnitCost As Decimal
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property Summary() As String
        Get
            Return _Summary
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Summary")
            Me._Summary = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Summary")
        End Set
    End Property
    Private _Summary As String
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Description")
            Me._Description = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property Featured() As Boolean
        Get
            Return _Featured
        End Get
        Set(ByVal value As Boolean)
            Me.ReportPropertyChanging("Featured")
            Me._Featured = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Featured")
        End Set
    End Property
    Private _Featured As Boolean
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property Archived() As Boolean
        Get
            Return _Archived
        End Get
        Set(ByVal value As Boolean)
            Me.ReportPropertyChanging("Archived")
            Me._Archived = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Archived")
        End Set
    End Property
    Private _Archived As Boolean
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property CreatedByUser() As String
        Get
            Return _CreatedByUser
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("CreatedByUser")
            Me._CreatedByUser = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("CreatedByUser")
        End Set
    End Property
    Private _CreatedByUser As String
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property CreatedDate() As Global.System.Nullable(Of Date)
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As Global.System.Nullable(Of Date))
            Me.ReportPropertyChanging("CreatedDate")
            Me._CreatedDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("CreatedDate")
        End Set
    End Property
    Private _CreatedDate As Global.System.Nullable(Of Date)
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property ProductWeight() As Decimal
        Get
            Return _ProductWeight
        End Get
        Set(ByVal value As Decimal)
            Me.ReportPropertyChanging("ProductWeight")
            Me._ProductWeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductWeight")
        End Set
    End Property
    ''' <summary>
    ''' The initializer runs for every new instance, so a product built with New or the factory
    ''' weighs 0.85 until ProductWeight is assigned.
    ''' </summary>
    Private _ProductWeight As Decimal = 0.85D
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property SaleStartDate() As Global.System.Nullable(Of Date)
        Get
            Return _SaleStartDate
        End Get
        Set(ByVal value As Global.System.Nullable(Of Date))
            Me.ReportPropertyChanging("SaleStartDate")
            Me._SaleStartDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("SaleStartDate")
        End Set
    End Property
    Private _SaleStartDate As Global.System.Nullable(Of Date)
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property SaleEndDate() As Global.System.Nullable(Of Date)
        Get
            Return _SaleEndDate
        End Get
        Set(ByVal value As Global.System.Nullable(Of Date))
            Me.ReportPropertyChanging("SaleEndDate")
            Me._SaleEndDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("SaleEndDate")
        End Set
    End Property
    Private _SaleEndDate As Global.System.Nullable(Of Date)
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property SalePrice() As Global.System.Nullable(Of Decimal)
        Get
            Return _SalePrice
        End Get
        Set(ByVal value As Global.System.Nullable(Of Decimal))
            Me.ReportPropertyChanging("SalePrice")
            Me._SalePrice = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("SalePrice")
        End Set
    End Property
    Private _SalePrice As Global.System.Nullable(Of Decimal)
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property IsDeleted() As Boolean
        Get
            Return _IsDeleted
        End Get
        Set(ByVal value As Boolean)
            Me.ReportPropertyChanging("IsDeleted")
            Me._IsDeleted = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("IsDeleted")
        End Set
    End Property
    Private _IsDeleted As Boolean
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property ProductHeight() As Decimal
        Get
            Return _ProductHeight
        End Get
        Set(ByVal value As Decimal)
            Me.ReportPropertyChanging("ProductHeight")
            Me._ProductHeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductHeight")
        End Set
    End Property
    Private _ProductHeight As Decimal
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property ProductLength() As Decimal
        Get
            Return _ProductLength
        End Get
        Set(ByVal value As Decimal)
            Me.ReportPropertyChanging("ProductLength")
            Me._ProductLength = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductLength")
        End Set
    End Property
    Private _ProductLength As Decimal
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property ProductWidth() As Decimal
        Get
            Return _ProductWidth
        End Get
        Set(ByVal value As Decimal)
            Me.ReportPropertyChanging("ProductWidth")
            Me._ProductWidth = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ProductWidth")
        End Set
    End Property
    Private _ProductWidth As Decimal
    
    <EdmScalarProperty()> _
    <DataMember()> _
    Public Property Keywords() As String
        Get
            Return _Keywords
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Keywords")
            Me._Keywords = StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Keywords")
        End Set
    End Property
    Private _Keywords As String
    
    <EdmScalarProperty(IsNullable:=False)> _
    <DataMember()> _
    Public Property StockQuantity() As Integer
        Get
            Return _StockQuantity
        End Get
        Set(ByVal value As Integer)
            Me.ReportPropertyChanging("StockQuantity")
            Me._StockQuantity = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("StockQuantity")
        End Set
    End Property
    Private _StockQuantity As Integer
#End Region
#Region "Navigation Properties"

    ''' <summary>
    ''' The first attribute argument is the model namespace, the second the association and the
    ''' third the target role. The same names are rebuilt in the getter and setter strings, prefixed
    ''' with the namespace. XmlIgnore and SoapIgnore keep this property out of XML and SOAP output,
    ''' while DataMember keeps it in DataContract serialization.
    ''' </summary>
    <EdmRelationshipNavigationProperty("StoreModel", "FK_Store_CartItems_Store_Products", "Store_CartItems")> _
    <DataMember()> _
    <SoapIgnore()> _
    <XmlIgnore()> _
    Public Property Store_CartItems() As EntityCollection(Of Store_CartItems)
        Get
            ' Returns the collection the RelationshipManager keeps for this end of the
            ' association. Adding or removing items through it changes the relationship.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_CartItems)("StoreModel.FK_Store_CartItems_Store_Products", "Store_CartItems")
        End Get
        Set(ByVal value  As EntityCollection(Of Store_CartItems)) 
            ' A Nothing value is ignored, so the existing collection stays in place. A non-null
            ' one is handed to InitializeRelatedCollection, as happens when a deserialized graph
            ' is rebuilt.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_CartItems)("StoreModel.FK_Store_CartItems_Store_Products", "Store_CartItems", value)
            End If
        End Set
    End Property

    <EdmRelationshipNavigationProperty("StoreModel", "FK_Store_Products_Store_Categories", "Store_Categories")> _
    <DataMember()> _
    <SoapIgnore()> _
    <XmlIgnore()> _
    Public Property Store_Categories() As Store_Categories
        Get
           ' Reads the Value of the same EntityReference that Store_CategoriesReference exposes.
           ' The result is Nothing when no category is related or loaded.
           Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories").Value
        End Get
        Set(ByVal value As Store_Categories)
                ' Unlike the reference setter, this one has no Nothing guard. Assigning Nothing
                ' clears the product's category relationship.
                CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable False hides this from designer property grids. The EntityReference gives access to
    ''' the category link itself, for example its EntityKey or loading it, rather than only to the
    ''' related object.
    ''' </summary>
    <Browsable(False)> _
    <DataMember()> _
     Public Property Store_CategoriesReference() As EntityReference(Of Store_Categories)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories")
        End Get
        Set(ByVal value As EntityReference(Of Store_Categories))
            ' A Nothing value is ignored. A non-null reference replaces the one the
            ' RelationshipManager holds for this role.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Products_Store_Categories", "Store_Categories", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same pattern as Store_CartItems, for the reviews association. The serializer
    ''' attributes are listed in a different order, which has no effect.
    ''' </summary>
    <EdmRelationshipNavigationProperty("StoreModel", "FK_Store_Reviews_Store_Products", "Store_Reviews")> _
    <DataMember()> _
    <XmlIgnore()> _
    <SoapIgnore()> _
     Public Property Store_Reviews() As EntityCollection(Of Store_Reviews)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_Reviews)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Reviews")
        End Get
        Set(ByVal value  As EntityCollection(Of Store_Reviews)) 
            ' As with cart items, Nothing is ignored, and a supplied collection is attached
            ' through InitializeRelatedCollection.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_Reviews)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Reviews", value)
            End If
        End Set
    End Property
#End Region
End Class
