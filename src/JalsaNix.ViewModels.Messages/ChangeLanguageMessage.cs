using JalsaNix.ViewModels;


namespace JalsaNix.ViewModels.Messages
{
    /// <summary>
    /// Carries no values, so the shared Empty instance can stand in for every send.
    /// </summary>
    public class ChangeLanguageMessage : BaseMessage
    {
        // the following static member will be used when creating 
        // an empty change language message.
        public static ChangeLanguageMessage Empty = new ChangeLanguageMessage();
    }
}
