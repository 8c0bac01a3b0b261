/*
 * Holds one process-wide list of photo file paths, created lazily and capped at Limit entries.
 */
using System.Collections.Generic;
using System.IO;
using JalsaNix.DomainModel;

namespace JalsaNix.Styles.Helpers
{
    public static class PhotosRepository
    {
        private static List<string> photos;

        public static List<string> Photos
        {
            get
            {
                if (photos == null)
                {
                    photos = new List<string>();
                }
                return photos;
            }
        }

        public static int PhotosCount
        {
            get
            {
                if (photos == null)
                {
                    photos = new List<string>();
                }
                return photos.Count;
            }
        }

        /// <summary>
        /// Read once when the class first initializes; later changes to the metadata value reach
        /// Limit only through its setter.
        /// </summary>
        public static int Limit { get; set; } = Metadata.Instance.PhotosLimit;

        public static void AddPhoto(string filename)
        {
            // Paths not on disk are ignored without error; duplicates pass, so with Limit 3 the
            // same file can fill all three slots.
            if (!File.Exists(filename))
            {
                return;
            }

            if (photos == null)
            {
                photos = new List<string>();
            }

            // A full list drops new photos silently, also when Limit was lowered below the count.
            if (photos.Count >= Limit)
            {
                return;
            }

            photos.Add(filename);
        }

        public static void ClearPhotos()
        {
            // Clears the existing list in place, so callers holding the list from Photos see it
            // empty.
            if (photos != null)
            {
                photos.Clear();
            }
        }
    }
}
