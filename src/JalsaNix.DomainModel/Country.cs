namespace JalsaNix.DomainModel
{
    /// <summary>
    /// A country of the ISO list: its two-letter code and its name.
    /// </summary>
    public class Country
    {
        public string Code { get; set; }
        public string Name { get; set; }
    }
}
