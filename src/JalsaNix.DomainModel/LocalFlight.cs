/*
 * Wraps a file on disk as a bindable flight entry. Name, time and size are read from the FileInfo
 * given to the constructor, while the photo flag and count are set from outside and raise change
 * notices.
 */
using System;
using System.IO;

namespace JalsaNix.DomainModel
{
    public class LocalFlight : GalaSoft.MvvmLight.ObservableObject
    {
        public FileInfo FileInfo { get; private set; }
        public string Name => FileInfo.Name;
        public DateTime LastWriteTime => FileInfo.LastWriteTime;
        public long Length => FileInfo.Length;

        public LocalFlight(FileInfo fi)
        {
            FileInfo = fi;
        }

        private bool hasPhotos;
        public bool HasPhotos
        {
            get { return hasPhotos; }
            set { hasPhotos = value; RaisePropertyChanged("HasPhotos"); }
        }

        private int photosCount;

        public int PhotosCount
        {
            get { return photosCount; }
            set { photosCount = value; RaisePropertyChanged("PhotosCount"); }
        }

        /// <summary>
        /// Re-raises only the HasPhotos notice, so callers can refresh that binding without
        /// changing its value.
        /// </summary>
        public void RaisePropertyChanged()
        {
            RaisePropertyChanged("HasPhotos");
        }
    }
}
