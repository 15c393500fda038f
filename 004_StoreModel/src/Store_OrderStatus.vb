' Defines an Entity Framework entity for one order-status row: an integer key, a required text and
' an integer ordering value, plus the Store_Orders collection linked through the
' FK_Store_Orders_Store_OrderStatus relationship. Every scalar setter runs the same sequence: a
' partial Changing hook, ReportPropertyChanging, validation by StructuralObject.SetValidValue,
' ReportPropertyChanged, then a partial Changed hook. This sequence lets the object context's
' change tracker see each assignment. The shared factory fills all three scalars in one call. The
' order collection is never stored in a field and is fetched from the relationship manager on each
' read.
Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Xml.Serialization


<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_OrderStatus"),  _
 DataContractAttribute(IsReference:=true),  _
 Serializable()>  _
Partial Public Class Store_OrderStatus
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Store_OrderStatus object.
    '''</summary>
    '''<param name="orderStatusID">Initial value of the OrderStatusID property.</param>
    '''<param name="orderStatusText">Initial value of the OrderStatusText property.</param>
    '''<param name="listOrder">Initial value of the ListOrder property.</param>
    Public Shared Function CreateStore_OrderStatus(ByVal orderStatusID As Integer, ByVal orderStatusText As String, ByVal listOrder As Integer) As Store_OrderStatus
        ' Starts from a detached object holding default values, so each assignment below runs
        ' through its setter with validation and change reporting.
        Dim newOrderStatus As Store_OrderStatus = New Store_OrderStatus()
        newOrderStatus.OrderStatusID = orderStatusID
        ' A Nothing orderStatusText throws here, because the setter validates OrderStatusText as
        ' non-nullable.
        newOrderStatus.OrderStatusText = orderStatusText
        newOrderStatus.ListOrder = listOrder
        Return newOrderStatus
    End Function
    
    #End Region
    #Region "Primitive Properties"
    
    '''<summary>
    '''There are no comments for Property OrderStatusID in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderStatusID() As Integer
        Get
            Return Me._OrderStatusID
        End Get
        Set
            ' Assigning the key the entity already holds does nothing. A different key is
            ' reported, and Entity Framework refuses a key change on an entity its context already
            ' tracks.
            If (Me._OrderStatusID <> value) Then
                ' The hook runs before the tracker is told, so a partial implementation can throw
                ' to reject the value while nothing is recorded yet.
                Me.OnOrderStatusIDChanging(value)
                Me.ReportPropertyChanging("OrderStatusID")
                Me._OrderStatusID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("OrderStatusID")
                Me.OnOrderStatusIDChanged
            End If
        End Set
    End Property
    Private _OrderStatusID As Integer
    Partial Private Sub OnOrderStatusIDChanging(ByVal value As Integer)
    End Sub
    Partial Private Sub OnOrderStatusIDChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property OrderStatusText in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property OrderStatusText() As String
        Get
            Return Me._OrderStatusText
        End Get
        Set
            ' Unlike the key setter, this one has no equality check, so assigning the same text
            ' still reports a change.
            Me.OnOrderStatusTextChanging(value)
            Me.ReportPropertyChanging("OrderStatusText")
            ' The false argument makes SetValidValue throw on Nothing, so this setter never stores
            ' Nothing.
            Me._OrderStatusText = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("OrderStatusText")
            Me.OnOrderStatusTextChanged
        End Set
    End Property
    Private _OrderStatusText As String
    Partial Private Sub OnOrderStatusTextChanging(ByVal value As String)
    End Sub
    Partial Private Sub OnOrderStatusTextChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property ListOrder in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ListOrder() As Integer
        Get
            Return Me._ListOrder
        End Get
        Set
            Me.OnListOrderChanging(value)
            Me.ReportPropertyChanging("ListOrder")
            ' The Integer overload returns the value unchanged and enforces no range, so negative
            ' values are stored as given.
            Me._ListOrder = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ListOrder")
            Me.OnListOrderChanged
        End Set
    End Property
    Private _ListOrder As Integer
    Partial Private Sub OnListOrderChanging(ByVal value As Integer)
    End Sub
    Partial Private Sub OnListOrderChanged
    End Sub
    
    #End Region
    #Region "Navigation Properties"
    
    '''<summary>
    '''There are no comments for Store_Orders in the schema.
    '''</summary>
    <XmlIgnoreAttribute(),  _
     SoapIgnoreAttribute(),  _
     DataMemberAttribute(),  _
     EdmRelationshipNavigationPropertyAttribute("StoreModel", "FK_Store_Orders_Store_OrderStatus", "Store_Orders")>  _
    Public Property Store_Orders() As EntityCollection(Of Store_Orders)
        Get
            ' The relationship manager is queried on every read; the collection holds only the
            ' orders loaded or attached so far.
            Return CType(Me,IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_Orders")
        End Get
        Set
            ' Assigning Nothing is silently ignored and leaves the current collection in place.
            If (Not (value) Is Nothing) Then
                CType(Me,IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of Store_Orders)("StoreModel.FK_Store_Orders_Store_OrderStatus", "Store_Orders", value)
            End If
        End Set
    End Property
    
    #End Region
End Class
