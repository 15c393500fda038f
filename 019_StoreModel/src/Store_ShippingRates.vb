' Defines the Entity Framework entity for a shipping-rate row holding a description, a minimum and
' maximum weight and a cost. It uses the same EntityObject setter pattern as the other store
' entities, reporting each change around a SetValidValue call. It declares no navigation
' properties, so nothing here links it to products or any other entity. The shared factory takes
' every column, since all of them are non-nullable.
Imports System
Imports System.Runtime.Serialization
Imports System.Data.Objects.DataClasses

''' <summary>
''' No Metadata Documentation available.
''' </summary>
<EdmEntityTypeAttribute(NamespaceName:="StoreModel", Name:="Store_ShippingRates"), Serializable(), DataContractAttribute(IsReference:=true)> _
Public Class Store_ShippingRates
    Inherits EntityObject
    #Region "Primitive Properties"
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false), DataMemberAttribute()> _
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set
            Me.ReportPropertyChanging("ID")
            ' ID is the entity key; SetValidValue returns the Integer unchanged, so any value is
            ' accepted.
            _ID = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ID")
        End Set
    End Property
    Private _ID As Integer
    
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
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set
            Me.ReportPropertyChanging("Description")
            ' Unlike the product Description, this one is required: SetValidValue with false
            ' throws a constraint exception when value is Nothing.
            _Description = StructuralObject.SetValidValue(value, false)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property MinWeight() As Decimal
        Get
            Return _MinWeight
        End Get
        Set
            Me.ReportPropertyChanging("MinWeight")
            ' MinWeight and MaxWeight are set independently and nothing here compares them, so a
            ' rate with MinWeight 5 and MaxWeight 2 is stored as given.
            _MinWeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("MinWeight")
        End Set
    End Property
    Private _MinWeight As Decimal
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property MaxWeight() As Decimal
        Get
            Return _MaxWeight
        End Get
        Set
            Me.ReportPropertyChanging("MaxWeight")
            _MaxWeight = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("MaxWeight")
        End Set
    End Property
    Private _MaxWeight As Decimal
    
    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(IsNullable:=false), DataMemberAttribute()> _
    Public Property Cost() As Decimal
        Get
            Return _Cost
        End Get
        Set
            Me.ReportPropertyChanging("Cost")
            ' Cost is a non-nullable Decimal that holds zero until it is set.
            _Cost = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Cost")
        End Set
    End Property
    Private _Cost As Decimal

    #End Region
    #Region "Factory Method"
    
    ''' <summary>
    ''' Create a new Store_ShippingRates object.
    ''' </summary>
    ''' <param name="id">Initial value of ID.</param>
    ''' <param name="portalID">Initial value of PortalID.</param>
    ''' <param name="description">Initial value of Description.</param>
    ''' <param name="minWeight">Initial value of MinWeight.</param>
    ''' <param name="maxWeight">Initial value of MaxWeight.</param>
    ''' <param name="cost">Initial value of Cost.</param>
    Public Shared Function CreateStore_ShippingRates(ByVal id As Integer, ByVal portalID As Integer, ByVal description As String, ByVal minWeight As Decimal, ByVal maxWeight As Decimal, ByVal cost As Decimal) As Store_ShippingRates
        ' Every property is required, so the factory sets all six through their setters.
        Dim newRate As New Store_ShippingRates()
        newRate.ID = id
        newRate.PortalID = portalID
        ' Passing Nothing for description throws at this assignment, before any rate is returned.
        newRate.Description = description
        newRate.MinWeight = minWeight
        newRate.MaxWeight = maxWeight
        newRate.Cost = cost
        ' The rate is detached and is tracked only after the caller adds it to a context.
        Return newRate
    End Function

    #End Region
    
End Class
