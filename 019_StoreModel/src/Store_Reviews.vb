' Defines the Entity Framework entity for a product review, built on EntityObject with the same
' setter pattern as the product entity: report the pending change, validate through
' StructuralObject.SetValidValue, store the backing field, report the completed change. Each
' review links to one product through the FK_Store_Reviews_Store_Products relationship, which the
' product sees as its Store_Reviews collection. The shared factory creates a detached review
' holding only the required columns.
Imports System
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Data.Objects.DataClasses

''' <summary>
''' No Metadata Documentation available.
''' </summary>
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Reviews"), Serializable(), DataContractAttribute(IsReference:=true)> _
Public Class Store_Reviews
    Inherits EntityObject
    #Region "Primitive Properties"
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false), DataMemberAttribute()> _
    Public Property ReviewID() As Integer
        Get
            Return _ReviewID
        End Get
        Set
            Me.ReportPropertyChanging("ReviewID")
            ' ReviewID is the entity key; as with the other value-type setters, SetValidValue
            ' passes the Integer through unchanged.
            _ReviewID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ReviewID")
        End Set
    End Property
    Private _ReviewID As Integer
    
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
            _PortalID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("PortalID")
        End Set
    End Property
    Private _PortalID As Integer
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set
            Me.ReportPropertyChanging("UserName")
            ' The false argument makes SetValidValue throw a constraint exception when value is
            ' Nothing, matching the non-nullable UserName column, so a missing user name fails at
            ' assignment rather than at save.
            _UserName = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("UserName")
        End Set
    End Property
    Private _UserName As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property Rating() As Integer
        Get
            Return _Rating
        End Get
        Set
            Me.ReportPropertyChanging("Rating")
            ' Rating is stored as given; nothing here limits it to a range, so any bounds must be
            ' applied by callers.
            _Rating = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Rating")
        End Set
    End Property
    Private _Rating As Integer
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(), DataMemberAttribute()> _
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set
            Me.ReportPropertyChanging("Comments")
            ' Comments passes true, so Nothing is allowed and a review may carry no text.
            _Comments = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Comments")
        End Set
    End Property
    Private _Comments As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property Authorized() As Boolean
        Get
            Return _Authorized
        End Get
        Set
            Me.ReportPropertyChanging("Authorized")
            ' Authorized is a plain flag; the factory requires it, so a new review starts with
            ' whatever approval state the caller passes.
            _Authorized = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Authorized")
        End Set
    End Property
    Private _Authorized As Boolean
    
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
            _CreatedDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("CreatedDate")
        End Set
    End Property
    Private _CreatedDate As Nullable(Of DateTime)

    #End Region
    #Region "Navigation Properties"
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnoreAttribute(),SoapIgnoreAttribute(),DataMemberAttribute(),EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Reviews_Store_Products", "Store_Products")> _
    Public Property Store_Products() As Store_Products
        Get
            ' Value is Nothing when no product is loaded or attached for this review.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products").Value
        End Get
        Set
            ' Setting this moves the review to another product on the same relationship the
            ' product's Store_Reviews collection uses; assigning Nothing detaches the review from
            ' its product.
            CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products").Value = value
        End Set
    End Property
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <BrowsableAttribute(false),DataMemberAttribute()> _
    Public Property Store_ProductsReference() As EntityReference(Of Store_Products)
        Get
            ' Returns the EntityReference itself, for Load calls or access to the related key.
            Return CType(Me, IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products")
        End Get
        Set
            ' Nothing is ignored, leaving the current reference in place.
            If (Not value Is Nothing) Then
                CType(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products", value)
            End If
        End Set
    End Property
    
    #End Region
    
    #Region "Factory Method"
    
    ''' <summary>
    ''' Create a new Store_Reviews object.
    ''' </summary>
    ''' <param name="reviewID">Initial value of ReviewID.</param>
    ''' <param name="portalID">Initial value of PortalID.</param>
    ''' <param name="userName">Initial value of UserName.</param>
    ''' <param name="rating">Initial value of Rating.</param>
    ''' <param name="authorized">Initial value of Authorized.</param>
    Public Shared Function CreateStore_Reviews(ByVal reviewID As Integer, ByVal portalID As Integer, ByVal userName As String, ByVal rating As Integer, ByVal authorized As Boolean) As Store_Reviews
        Dim newReview As New Store_Reviews()
        newReview.ReviewID = reviewID
        newReview.PortalID = portalID
        ' This runs the UserName setter, so passing Nothing for userName throws here and no review
        ' is returned; for example CreateStore_Reviews(1, 0, Nothing, 5, True) fails at this line.
        newReview.UserName = userName
        newReview.Rating = rating
        newReview.Authorized = authorized
        ' Comments and CreatedDate stay Nothing, and no product is linked until the caller sets
        ' Store_Products.
        Return newReview
    End Function

    #End Region

End Class
