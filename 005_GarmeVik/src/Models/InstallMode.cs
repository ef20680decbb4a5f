namespace GarmeVik.Models
{
    public enum InstallMode
    {
        Install,
        Update
    }
}
