/*
 * Holds an image's raw bytes, fixed at construction, and a name that raises a change notice each
 * time it is set.
 */
namespace JalsaNix.DomainModel
{
    public class LocalImage : GalaSoft.MvvmLight.ObservableObject
    {
        private string name;
        public byte[] Content { get; private set; }
        public string Name { get { return name; } set { name = value; RaisePropertyChanged("Name"); } }
        public LocalImage(byte[] content)
        {
            Content = content;
        }
    }
}
