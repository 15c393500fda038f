' Defines a category entity for Entity Framework's ObjectContext. Its columns are a key, a portal
' number, optional text columns, two required flags, an optional date, an optional order number
' and three relationships. Categories link to one another through one self-referencing
' relationship, exposed as a collection at one end and a single reference at the other. They also
' link to products through a one-to-many relationship. Scalar setters call a changing hook, report
' the change, store the value via StructuralObject.SetValidValue, report again and call a changed
' hook; each string column passes True as the nullability flag and so accepts Nothing.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Categories")> _
<DataContractAttribute(IsReference:=True)> _
Partial Public Class Store_Categories
    Inherits EntityObject
    #Region "Factory Method"
    ''' <summary>
    ''' Sets the key, PortalID and the two flags, which are the non-nullable columns; name,
    ''' description, message, creator, date and OrderID stay Nothing. CreateStore_Categories(0, 3,
    ''' False, False) leaves CategoryID at its default with no notification, while PortalID,
    ''' Archived and IsDeleted each report a change.
    ''' </summary>
    Public Shared Function CreateStore_Categories(ByVal categoryID As Global.System.Int32, ByVal portalID As Global.System.Int32, ByVal archived As Global.System.Boolean, ByVal isDeleted As Global.System.Boolean) As Store_Categories
        Dim category As New Store_Categories()
        category.CategoryID = categoryID
        category.PortalID = portalID
        category.Archived = archived
        category.IsDeleted = isDeleted
        Return category
    End Function
    #End Region
    #Region "Primitive Properties"
    ''' <summary>
    ''' Entity key of the category; it is the only property in this class whose setter is guarded by
    ''' a comparison.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property CategoryID() As Global.System.Int32
        Get
            Return _CategoryID
        End Get
        Set(ByVal value As Global.System.Int32)
            ' An unchanged key never reaches ReportPropertyChanging, so reassigning the same
            ' number to an attached category causes no change-tracker call at all.
            If (_CategoryID <> value) Then
                OnCategoryIDChanging(value)
                ReportPropertyChanging("CategoryID")
                _CategoryID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("CategoryID")
                OnCategoryIDChanged()
            End If
        End Set
    End Property
    Private _CategoryID As Global.System.Int32
    Partial Private Sub OnCategoryIDChanging(ByVal value As Global.System.Int32)
    End Sub
    Partial Private Sub OnCategoryIDChanged()
    End Sub

    ''' <summary>
    ''' PortalID is required and unguarded, so every assignment, including one of the same number,
    ''' is reported.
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
    ''' No IsNullable argument, so the column allows Nothing, consistent with the True passed to
    ''' SetValidValue below.
    ''' </summary>
    <EdmScalarPropertyAttribute()> _
    <DataMemberAttribute()> _
    Public Property CategoryName() As Global.System.String
        Get
            Return _CategoryName
        End Get
        Set(ByVal value As Global.System.String)
            OnCategoryNameChanging(value)
            ReportPropertyChanging("CategoryName")
            ' The second argument True lets SetValidValue return Nothing unchanged instead of
            ' raising ConstraintException.
            _CategoryName = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("CategoryName")
            OnCategoryNameChanged()
        End Set
    End Property
    Private _CategoryName As Global.System.String
    Partial Private Sub OnCategoryNameChanging(ByVal value As Global.System.String)
    End Sub
    Partial Private Sub OnCategoryNameChanged()
    End Sub

    <EdmScalarPropertyAttribute()> _
    <DataMemberAttribute()> _
    Public Property CategoryDescription() As Global.System.String
        Get
            Return _CategoryDescription
        End Get
        Set(ByVal value As Global.System.String)
            OnCategoryDescriptionChanging(value)
            ReportPropertyChanging("CategoryDescription")
            ' Same nullable string handling as CategoryName; the value is stored as given.
            _CategoryDescription = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("CategoryDescription")
            OnCategoryDescriptionChanged()
        End Set
    End Property
    Private _CategoryDescription As Global.System.String
    Partial Private Sub OnCategoryDescriptionChanging(ByVal value As Global.System.String)
    End Sub
    Partial Private Sub OnCategoryDescriptionChanged()
    End Sub

    <EdmScalarPropertyAttribute()> _
    <DataMemberAttribute()> _
    Public Property Message() As Global.System.String
        Get
            Return _Message
        End Get
        Set(ByVal value As Global.System.String)
            OnMessageChanging(value)
            ReportPropertyChanging("Message")
            ' Message follows the same nullable string pattern, with no length or content check in
            ' this class.
            _Message = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Message")
            OnMessageChanged()
        End Set
    End Property
    Private _Message As Global.System.String
    Partial Private Sub OnMessageChanging(ByVal value As Global.System.String)
    End Sub
    Partial Private Sub OnMessageChanged()
    End Sub

    ''' <summary>
    ''' Archived is a required Boolean; a category created with New instead of the factory holds
    ''' False until assigned.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property Archived() As Global.System.Boolean
        Get
            Return _Archived
        End Get
        Set(ByVal value As Global.System.Boolean)
            OnArchivedChanging(value)
            ReportPropertyChanging("Archived")
            _Archived = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Archived")
            OnArchivedChanged()
        End Set
    End Property
    Private _Archived As Global.System.Boolean
    Partial Private Sub OnArchivedChanging(ByVal value As Global.System.Boolean)
    End Sub
    Partial Private Sub OnArchivedChanged()
    End Sub

    <EdmScalarPropertyAttribute()> _
    <DataMemberAttribute()> _
    Public Property CreatedByUser() As Global.System.String
        Get
            Return _CreatedByUser
        End Get
        Set(ByVal value As Global.System.String)
            OnCreatedByUserChanging(value)
            ReportPropertyChanging("CreatedByUser")
            ' Creator name is an optional string, stored through the same nullable path as the
            ' other text columns.
            _CreatedByUser = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("CreatedByUser")
            OnCreatedByUserChanged()
        End Set
    End Property
    Private _CreatedByUser As Global.System.String
    Partial Private Sub OnCreatedByUserChanging(ByVal value As Global.System.String)
    End Sub
    Partial Private Sub OnCreatedByUserChanged()
    End Sub

    ''' <summary>
    ''' CreatedDate is Nullable(Of DateTime), so it can be left empty; HasValue tells whether a date
    ''' was set.
    ''' </summary>
    <EdmScalarPropertyAttribute()> _
    <DataMemberAttribute()> _
    Public Property CreatedDate() As Global.System.Nullable(Of Global.System.DateTime)
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As Global.System.Nullable(Of Global.System.DateTime))
            OnCreatedDateChanging(value)
            ReportPropertyChanging("CreatedDate")
            ' The Nullable overload of SetValidValue passes the value through, Nothing included.
            _CreatedDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("CreatedDate")
            OnCreatedDateChanged()
        End Set
    End Property
    Private _CreatedDate As Global.System.Nullable(Of Global.System.DateTime)
    Partial Private Sub OnCreatedDateChanging(ByVal value As Global.System.Nullable(Of Global.System.DateTime))
    End Sub
    Partial Private Sub OnCreatedDateChanged()
    End Sub

    ''' <summary>
    ''' An optional integer column with no navigation property attached to it, so nothing in this
    ''' class ties it to an order entity.
    ''' </summary>
    <EdmScalarPropertyAttribute()> _
    <DataMemberAttribute()> _
    Public Property OrderID() As Global.System.Nullable(Of Global.System.Int32)
        Get
            Return _OrderID
        End Get
        Set(ByVal value As Global.System.Nullable(Of Global.System.Int32))
            OnOrderIDChanging(value)
            ReportPropertyChanging("OrderID")
            _OrderID = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("OrderID")
            OnOrderIDChanged()
        End Set
    End Property
    Private _OrderID As Global.System.Nullable(Of Global.System.Int32)
    Partial Private Sub OnOrderIDChanging(ByVal value As Global.System.Nullable(Of Global.System.Int32))
    End Sub
    Partial Private Sub OnOrderIDChanged()
    End Sub

    ''' <summary>
    ''' IsDeleted is a required flag supplied by the factory; this class only stores it and acts on
    ''' it in no other way.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property IsDeleted() As Global.System.Boolean
        Get
            Return _IsDeleted
        End Get
        Set(ByVal value As Global.System.Boolean)
            OnIsDeletedChanging(value)
            ReportPropertyChanging("IsDeleted")
            _IsDeleted = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsDeleted")
            OnIsDeletedChanged()
        End Set
    End Property
    Private _IsDeleted As Global.System.Boolean
    Partial Private Sub OnIsDeletedChanging(ByVal value As Global.System.Boolean)
    End Sub
    Partial Private Sub OnIsDeletedChanged()
    End Sub

    #End Region
    #Region "Navigation Properties"
    ''' <summary>
    ''' Collection end of the self-referencing relationship: it holds the categories whose
    ''' single-valued end of the same relationship refers to this one.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Categories_Store_Categories", "Store_Categories1")> _
    Public Property Store_Categories1() As EntityCollection(Of Store_Categories)
        Get
            ' GetRelatedCollection returns the collection held for this entity, creating it on
            ' first use, so the result is an empty collection rather than Nothing when no
            ' categories are related.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_Categories)("StoreModel.FK_Store_Categories_Store_Categories", "Store_Categories1")
        End Get
        Set(ByVal value As EntityCollection(Of Store_Categories))
            ' Nothing is ignored; a non-Nothing collection, as from deserialization, is bound to
            ' this entity by InitializeRelatedCollection.
            If value IsNot Nothing Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_Categories)("StoreModel.FK_Store_Categories_Store_Categories", "Store_Categories1", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Single-valued end of the same relationship, reached through role "Store_Categories". If
    ''' A.Store_Categories2 is set to B, A appears in B.Store_Categories1.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Categories_Store_Categories", "Store_Categories")> _
    Public Property Store_Categories2() As Store_Categories
        Get
            ' Nothing when this category has no related category at the single-valued end.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Categories_Store_Categories", "Store_Categories").Value
        End Get
        Set(ByVal value As Store_Categories)
            ' Assigning Nothing removes this category from the relationship; assigning another
            ' category replaces any previous one.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Categories_Store_Categories", "Store_Categories").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from designers and property grids; exposes the EntityReference for Load or for
    ''' reading the related category's EntityKey.
    ''' </summary>
    <BrowsableAttribute(False)> _
    <DataMemberAttribute()> _
    Public Property Store_Categories2Reference() As EntityReference(Of Store_Categories)
        Get
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Categories_Store_Categories", "Store_Categories")
        End Get
        Set(ByVal value As EntityReference(Of Store_Categories))
            If value IsNot Nothing Then
                ' Binds a reference supplied from outside to this entity under the
                ' self-referencing relationship and its "Store_Categories" role.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Categories)("StoreModel.FK_Store_Categories_Store_Categories", "Store_Categories", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' One-to-many link to products; the collection holds the products related to this category.
    ''' </summary>
    <XmlIgnore()> _
    <SoapIgnore()> _
    <DataMemberAttribute()> _
    <EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Products_Store_Categories", "Store_Products")> _
    Public Property Store_Products() As EntityCollection(Of Store_Products)
        Get
            ' Empty rather than Nothing when no products are related; adding or removing a product
            ' here also changes that product's side of the relationship.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_Products)("StoreModel.FK_Store_Products_Store_Categories", "Store_Products")
        End Get
        Set(ByVal value As EntityCollection(Of Store_Products))
            If value IsNot Nothing Then
                ' Only a non-Nothing collection is bound, so the existing one is never replaced
                ' with Nothing.
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_Products)("StoreModel.FK_Store_Products_Store_Categories", "Store_Products", value)
            End If
        End Set
    End Property
    #End Region
End Class
