using System.Linq;

namespace JalsaNix.ViewModels.Messages
{
    /// <summary>
    /// Abstract so only concrete message types get sent; it adds no members, so receivers must
    /// check the derived type.
    /// </summary>
    public abstract class BaseMessage
    {
        // this class will serve as the base class upon which other messages will inherit from
        // different messages should inherit from BaseMessage and can either have different values or no values
        // when empty, these messages should either have an empty constructor or a well defined static values that will
        // be used for default values when sent

    }
}
