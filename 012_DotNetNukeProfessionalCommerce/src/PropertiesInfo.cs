namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// A property a shopper fills in for a product (ObjectType 0, ObjectOwnerKey = the product id).
    /// DataType is text, or "list|ListName" / "list-multi|ListName" for values from a platform list.
    /// </summary>
    public class PropertiesInfo
    {
        public int PropertyDefId { get; set; }
        public int PortalId { get; set; }
        public int ObjectType { get; set; }
        public string ObjectOwnerKey { get; set; }
        public string PropertyName { get; set; }
        public string DataType { get; set; }
        public string DefaultValue { get; set; }
        public bool IsRequired { get; set; }
        public bool IsEnabled { get; set; }
        public string ValidationExpression { get; set; }
        public string ValidationAction { get; set; }
        public int SortPriority { get; set; }
    }
}
