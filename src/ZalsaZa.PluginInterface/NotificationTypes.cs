/*
 * Kinds of notification: an ordinary message or an error.
 */
namespace ZalsaZa.PluginInterface {
    public enum NotificationTypes {
        Standard,
        Error,
    }
}
