namespace DotNetNuke.Professional.Commerce.Orders
{
    /// <summary>Kinds of order, logged with an order's post log entries.</summary>
    public enum OrderType
    {
        StandardOrder = 0,
        Subscription = 1
    }
}
