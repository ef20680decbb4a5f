namespace GarmeVik.Models
{
    [Flags]
    public enum Product
    {
        Elnono = 1,
        PaperlessShop = 2,
        CNCOperator = 4
    }
}
