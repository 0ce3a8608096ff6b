namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A currency a designer can pick: display name, culture name (or ISO code), symbol and the
    /// culture's positive/negative currency patterns.
    /// </summary>
    public class CurrencySymbol
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public string Symbol { get; set; }
        public int PositivePattern { get; set; }
        public int NegativePattern { get; set; }
    }
}
