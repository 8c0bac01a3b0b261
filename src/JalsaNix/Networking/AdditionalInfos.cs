namespace JalsaNix.Networking
{
    /// <summary>
    /// Three status codes for a customer lookup, numbered zero to two.
    /// </summary>
    public enum AdditionalInfos
    {
        CustomerNotFound = 0,
        EmailNotConfirmed = 1,
        Ok = 2
    }
}
