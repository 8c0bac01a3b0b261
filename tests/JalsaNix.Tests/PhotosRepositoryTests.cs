/*
 * Checks that PhotosRepository, a static list of photo paths, keeps only files that exist and
 * stops adding once Limit paths are held. Limit is saved and restored, and the list is cleared
 * afterwards, because both are shared by the whole process.
 */
using System.IO;
using JalsaNix.Styles.Helpers;
using Xunit;

namespace JalsaNix.Tests
{
    public class PhotosRepositoryTests
    {
        [Fact]
        public void KeepsExistingPhotosUpToTheLimit()
        {
            // Nothing in this process has touched the repository before.
            Assert.Empty(PhotosRepository.Photos);
            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            var limit = PhotosRepository.Limit;
            try
            {
                // The list is cleared anyway, and Limit is lowered to 2 so that three existing
                // files overflow it.
                PhotosRepository.ClearPhotos();
                PhotosRepository.Limit = 2;
                for (int i = 0; i < 3; i++)
                {
                    File.WriteAllText(Path.Combine(folder, i + ".jpg"), "x");
                    PhotosRepository.AddPhoto(Path.Combine(folder, i + ".jpg"));
                }
                // A path with no file behind it is skipped.
                PhotosRepository.AddPhoto(Path.Combine(folder, "missing.jpg"));

                // Order follows the adds; the third file is dropped by the limit.
                Assert.Equal(new[] { Path.Combine(folder, "0.jpg"), Path.Combine(folder, "1.jpg") }, PhotosRepository.Photos);
            }
            finally
            {
                PhotosRepository.Limit = limit;
                PhotosRepository.ClearPhotos();
                Directory.Delete(folder, true);
            }
        }
    }
}
