namespace GarmeVik.ViewModels
{
    public class EmailAddress
    {
        public string Email { get; set; }
        public string Name { get; set; }
    }
}
