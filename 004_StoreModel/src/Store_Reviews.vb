' Defines an Entity Framework entity for a review row. It has an integer key, portal and rating
' integers, a required user name, an authorized flag, optional comment text and an optional
' creation date. It also holds a many-to-one link to Store_Products through
' FK_Store_Reviews_Store_Products. Every scalar setter follows one pattern: partial Changing hook,
' ReportPropertyChanging, SetValidValue, ReportPropertyChanged, then partial Changed hook, so the
' change tracker records each assignment. The factory covers only the non-nullable scalars. The
' product is reachable both as the entity and as its EntityReference, and both resolve through the
' same relationship name and role.
Imports System
Imports System.ComponentModel
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Xml.Serialization


<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_Reviews"),  _
 DataContractAttribute(IsReference:=true),  _
 Serializable()>  _
Partial Public Class Store_Reviews
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Store_Reviews object.
    '''</summary>
    '''<param name="reviewID">Initial value of the ReviewID property.</param>
    '''<param name="portalID">Initial value of the PortalID property.</param>
    '''<param name="userName">Initial value of the UserName property.</param>
    '''<param name="rating">Initial value of the Rating property.</param>
    '''<param name="authorized">Initial value of the Authorized property.</param>
    Public Shared Function CreateStore_Reviews(ByVal reviewID As Integer, ByVal portalID As Integer, ByVal userName As String, ByVal rating As Integer, ByVal authorized As Boolean) As Store_Reviews
        ' Comments and CreatedDate stay Nothing and no product is linked, because the factory sets
        ' none of them.
        Dim newReview As Store_Reviews = New Store_Reviews()
        newReview.ReviewID = reviewID
        newReview.PortalID = portalID
        ' A Nothing userName throws here, because UserName is validated as non-nullable.
        newReview.UserName = userName
        ' Neither the factory nor the setter limits the range, so a rating of 0 or 11 is stored as
        ' given.
        newReview.Rating = rating
        newReview.Authorized = authorized
        Return newReview
    End Function
    
    #End Region
    #Region "Primitive Properties"
    
    '''<summary>
    '''There are no comments for Property ReviewID in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ReviewID() As Integer
        Get
            Return Me._ReviewID
        End Get
        Set
            ' Re-assigning the current ReviewID has no effect. Only a different key is reported,
            ' and the context refuses that change for an entity it already tracks.
            If (Me._ReviewID <> value) Then
                ' This runs before the tracker is notified, so a partial implementation can throw
                ' and leave both the field and the tracked state unchanged.
                Me.OnReviewIDChanging(value)
                Me.ReportPropertyChanging("ReviewID")
                Me._ReviewID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ReviewID")
                Me.OnReviewIDChanged
            End If
        End Set
    End Property
    Private _ReviewID As Integer
    Partial Private Sub OnReviewIDChanging(ByVal value As Integer)
    End Sub
    Partial Private Sub OnReviewIDChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property PortalID in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property PortalID() As Integer
        Get
            Return Me._PortalID
        End Get
        Set
            ' No equality test guards this setter, so writing the same PortalID still raises both
            ' notifications.
            Me.OnPortalIDChanging(value)
            Me.ReportPropertyChanging("PortalID")
            Me._PortalID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("PortalID")
            Me.OnPortalIDChanged
        End Set
    End Property
    Private _PortalID As Integer
    Partial Private Sub OnPortalIDChanging(ByVal value As Integer)
    End Sub
    Partial Private Sub OnPortalIDChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property UserName in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set
            Me.OnUserNameChanging(value)
            Me.ReportPropertyChanging("UserName")
            ' The false argument makes SetValidValue throw for Nothing, so UserName cannot become
            ' Nothing through this setter.
            Me._UserName = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("UserName")
            Me.OnUserNameChanged
        End Set
    End Property
    Private _UserName As String
    Partial Private Sub OnUserNameChanging(ByVal value As String)
    End Sub
    Partial Private Sub OnUserNameChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property Rating in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Rating() As Integer
        Get
            Return Me._Rating
        End Get
        Set
            Me.OnRatingChanging(value)
            Me.ReportPropertyChanging("Rating")
            Me._Rating = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Rating")
            Me.OnRatingChanged
        End Set
    End Property
    Private _Rating As Integer
    Partial Private Sub OnRatingChanging(ByVal value As Integer)
    End Sub
    Partial Private Sub OnRatingChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property Comments in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(),  _
     DataMemberAttribute()>  _
    Public Property Comments() As String
        Get
            Return Me._Comments
        End Get
        Set
            Me.OnCommentsChanging(value)
            Me.ReportPropertyChanging("Comments")
            ' True allows Nothing here, so a review may carry no comment text, unlike UserName.
            Me._Comments = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Comments")
            Me.OnCommentsChanged
        End Set
    End Property
    Private _Comments As String
    Partial Private Sub OnCommentsChanging(ByVal value As String)
    End Sub
    Partial Private Sub OnCommentsChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property Authorized in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Authorized() As Boolean
        Get
            Return Me._Authorized
        End Get
        Set
            Me.OnAuthorizedChanging(value)
            Me.ReportPropertyChanging("Authorized")
            ' A new object starts with False here until this setter runs.
            Me._Authorized = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Authorized")
            Me.OnAuthorizedChanged
        End Set
    End Property
    Private _Authorized As Boolean
    Partial Private Sub OnAuthorizedChanging(ByVal value As Boolean)
    End Sub
    Partial Private Sub OnAuthorizedChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property CreatedDate in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(),  _
     DataMemberAttribute()>  _
    Public Property CreatedDate() As Global.System.Nullable(Of Date)
        Get
            Return Me._CreatedDate
        End Get
        Set
            Me.OnCreatedDateChanging(value)
            Me.ReportPropertyChanging("CreatedDate")
            ' The Nullable(Of Date) overload keeps Nothing as Nothing, so an unset date stays
            ' distinct from any real date.
            Me._CreatedDate = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("CreatedDate")
            Me.OnCreatedDateChanged
        End Set
    End Property
    Private _CreatedDate As Global.System.Nullable(Of Date)
    Partial Private Sub OnCreatedDateChanging(ByVal value As Global.System.Nullable(Of Date))
    End Sub
    Partial Private Sub OnCreatedDateChanged
    End Sub
    
    #End Region
    #Region "Navigation Properties"
    
    '''<summary>
    '''There are no comments for Store_Products in the schema.
    '''</summary>
    <XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute(),  _
     EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Reviews_Store_Products", "Store_Products")>  _
    Public Property Store_Products() As Store_Products
        Get
            ' Returns Nothing when no product is related or none has been loaded into the
            ' reference. This property is skipped by XML and SOAP serialization.
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products").Value
        End Get
        Set
            ' Assigning Nothing clears this review's link to a product; assigning a product
            ' replaces any earlier one.
            CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products").Value = value
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Store_Products in the schema.
    '''</summary>
    <BrowsableAttribute(false),  _
     DataMemberAttribute()>  _
    Public Property Store_ProductsReference() As EntityReference(Of Store_Products)
        Get
            ' Exposes the EntityReference itself, giving access to loading and reference state
            ' that the plain Store_Products property hides.
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products")
        End Get
        Set
            ' A Nothing value is ignored, so the existing reference is kept.
            If (Not (value) Is Nothing) Then
                ' Uses the same relationship name and role as both getters, so the two navigation
                ' properties keep describing one link.
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedReference(Of Store_Products)("StoreModel.FK_Store_Reviews_Store_Products", "Store_Products", value)
            End If
        End Set
    End Property
    
    #End Region
End Class
