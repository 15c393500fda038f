Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Xml.Serialization


<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_ShippingRates"),  _
 DataContractAttribute(IsReference:=true),  _
 Serializable()>  _
Partial Public Class Store_ShippingRates
    Inherits EntityObject
    
    #Region "Factory Method"
    
    '''<summary>
    '''Create a new Store_ShippingRates object.
    '''</summary>
    '''<param name="id">Initial value of the ID property.</param>
    '''<param name="portalID">Initial value of the PortalID property.</param>
    '''<param name="description">Initial value of the Description property.</param>
    '''<param name="minWeight">Initial value of the MinWeight property.</param>
    '''<param name="maxWeight">Initial value of the MaxWeight property.</param>
    '''<param name="cost">Initial value of the Cost property.</param>
    Public Shared Function CreateStore_ShippingRates(ByVal id As Integer, ByVal portalID As Integer, ByVal description As String, ByVal minWeight As Decimal, ByVal maxWeight As Decimal, ByVal cost As Decimal) As Store_ShippingRates
        ' Every column is non-nullable, so all six values are required. A Nothing description
        ' throws a ConstraintException here. This entity has no navigation properties and
        ' refers to a site only through PortalID.
        Dim newShippingRate As Store_ShippingRates = New Store_ShippingRates()
        newShippingRate.ID = id
        newShippingRate.PortalID = portalID
        newShippingRate.Description = description
        newShippingRate.MinWeight = minWeight
        newShippingRate.MaxWeight = maxWeight
        newShippingRate.Cost = cost
        Return newShippingRate
    End Function
    
    #End Region
    #Region "Primitive Properties"
    
    '''<summary>
    '''There are no comments for Property ID in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get
        Set
            If (Me._ID <> value) Then
                Me.OnIDChanging(value)
                ' Runs before the field changes so the tracker keeps the original key. Changing ID
                ' on an attached entity that is not in the Added state throws.
                Me.ReportPropertyChanging("ID")
                Me._ID = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
                Me.OnIDChanged
            End If
        End Set
    End Property
    Private _ID As Integer
    Partial Private Sub OnIDChanging(ByVal value As Integer)
    End Sub
    Partial Private Sub OnIDChanged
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
            Me.OnPortalIDChanging(value)
            Me.ReportPropertyChanging("PortalID")
            ' Any Integer is accepted; no check against existing sites is made here.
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
    '''There are no comments for Property Description in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set
            Me.OnDescriptionChanging(value)
            Me.ReportPropertyChanging("Description")
            ' false rejects Nothing with a ConstraintException and keeps the old description.
            ' An empty string is still accepted.
            Me._Description = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("Description")
            Me.OnDescriptionChanged
        End Set
    End Property
    Private _Description As String
    Partial Private Sub OnDescriptionChanging(ByVal value As String)
    End Sub
    Partial Private Sub OnDescriptionChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property MinWeight in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property MinWeight() As Decimal
        Get
            Return Me._MinWeight
        End Get
        Set
            Me.OnMinWeightChanging(value)
            Me.ReportPropertyChanging("MinWeight")
            ' Decimal keeps weights exact, so bounds such as 0.5 and 2.5 compare without
            ' rounding error. Each bound is set on its own. Whether a range includes its end
            ' points, or how overlapping ranges are resolved, is not decided in this class.
            Me._MinWeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("MinWeight")
            Me.OnMinWeightChanged
        End Set
    End Property
    Private _MinWeight As Decimal
    Partial Private Sub OnMinWeightChanging(ByVal value As Decimal)
    End Sub
    Partial Private Sub OnMinWeightChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property MaxWeight in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property MaxWeight() As Decimal
        Get
            Return Me._MaxWeight
        End Get
        Set
            Me.OnMaxWeightChanging(value)
            Me.ReportPropertyChanging("MaxWeight")
            ' Stored independently of MinWeight. A value below MinWeight is not rejected here,
            ' so set both bounds before relying on the range.
            Me._MaxWeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("MaxWeight")
            Me.OnMaxWeightChanged
        End Set
    End Property
    Private _MaxWeight As Decimal
    Partial Private Sub OnMaxWeightChanging(ByVal value As Decimal)
    End Sub
    Partial Private Sub OnMaxWeightChanged
    End Sub
    
    '''<summary>
    '''There are no comments for Property Cost in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property Cost() As Decimal
        Get
            Return Me._Cost
        End Get
        Set
            Me.OnCostChanging(value)
            Me.ReportPropertyChanging("Cost")
            ' Any Decimal, including zero or a negative amount, is stored as given with no
            ' rounding.
            Me._Cost = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Cost")
            Me.OnCostChanged
        End Set
    End Property
    Private _Cost As Decimal
    Partial Private Sub OnCostChanging(ByVal value As Decimal)
    End Sub
    Partial Private Sub OnCostChanged
    End Sub
    
    #End Region
End Class
