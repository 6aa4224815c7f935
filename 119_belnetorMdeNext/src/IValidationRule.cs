namespace belnetor.Mde.Next
{
    /// <summary>A check of one entered value with the message shown when it fails.</summary>
    public interface IValidationRule
    {
        string ValidationMessage { get; set; }
        bool Validate(object value);
    }
}
