namespace belnetor.Data.Configuration
{
    /// <summary>
    /// One setting row of abaSysConfig (Tree/Token/Property is the key).
    /// </summary>
    public class ConfigItem
    {
        public string Tree { get; set; } = "";
        public string Token { get; set; } = "";
        public string Property { get; set; } = "";
        public string Value { get; set; } = "";

        public override string ToString() => $"{Tree}:{Token}:{Property}";
    }
}
