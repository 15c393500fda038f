' The model's schema and associations, which the navigation properties look up at run time.
Imports System.Data.Metadata.Edm
Imports System.Data.Objects.DataClasses

<Assembly: EdmSchemaAttribute()>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_CartItems_Store_Cart", "Store_Cart", RelationshipMultiplicity.One, GetType(StoreModel.Store_Cart), "Store_CartItems", RelationshipMultiplicity.Many, GetType(StoreModel.Store_CartItems))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_CartItems_Store_Products", "Store_Products", RelationshipMultiplicity.One, GetType(StoreModel.Store_Products), "Store_CartItems", RelationshipMultiplicity.Many, GetType(StoreModel.Store_CartItems))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_Categories_Store_Categories", "Store_Categories", RelationshipMultiplicity.ZeroOrOne, GetType(StoreModel.Store_Categories), "Store_Categories1", RelationshipMultiplicity.Many, GetType(StoreModel.Store_Categories))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_Products_Store_Categories", "Store_Categories", RelationshipMultiplicity.ZeroOrOne, GetType(StoreModel.Store_Categories), "Store_Products", RelationshipMultiplicity.Many, GetType(StoreModel.Store_Products))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_OrderDetails_Store_Orders", "Store_Orders", RelationshipMultiplicity.One, GetType(StoreModel.Store_Orders), "Store_OrderDetails", RelationshipMultiplicity.Many, GetType(StoreModel.Store_OrderDetails))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_Orders_Store_Orders", "Store_Orders", RelationshipMultiplicity.One, GetType(StoreModel.Store_Orders), "Store_Orders1", RelationshipMultiplicity.ZeroOrOne, GetType(StoreModel.Store_Orders))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_Orders_Store_OrderStatus", "Store_OrderStatus", RelationshipMultiplicity.ZeroOrOne, GetType(StoreModel.Store_OrderStatus), "Store_Orders", RelationshipMultiplicity.Many, GetType(StoreModel.Store_Orders))>
<Assembly: EdmRelationshipAttribute("StoreModel", "FK_Store_Reviews_Store_Products", "Store_Products", RelationshipMultiplicity.One, GetType(StoreModel.Store_Products), "Store_Reviews", RelationshipMultiplicity.Many, GetType(StoreModel.Store_Reviews))>
