namespace abaData32
{
    /// <summary>
    /// The licence library's data object (abaData32.data) as 015 (Security.ValidateMdeDevice) reads it: the registry place
    /// of the device registrations and the password their key is made from. The password is the vendor's and is not part
    /// of this build; the place is not known either, so both stay empty. The device check runs only after a licence
    /// check, which refuses without a valid licence (abaLicense).
    /// </summary>
    public class data
    {
        public string gsPassword { get; } = string.Empty;
        public string gsRegistryPath { get; } = string.Empty;
        public string gsRegistryOrdner { get; } = string.Empty;
    }
}
