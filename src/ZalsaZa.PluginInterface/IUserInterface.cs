/*
 * Host that receives the toolbar and panel items BasePlugin forwards from plugins.
 */
namespace ZalsaZa.PluginInterface {
    public interface IUserInterface {
        void AddToToolbar(object item);
        void AddToPanel(object item);
    }
}
