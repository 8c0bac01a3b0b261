/*
 * Collects KML coordinate entries and renders them as text, one entry per line, for insertion into
 * a KML template.
 */
namespace JalsaNix.Helpers
{
    using System.Collections.Generic;
    using System.Text;

    internal class KmlElementInfoList : List<KmlElementInfo>
    {
        #region Public Properties

        #endregion

        #region Public Methods

        /// <summary>
        /// Ends every entry, including the last, with a newline; an empty list gives an empty
        /// string.
        /// </summary>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();

            foreach (KmlElementInfo kmlElementInfo in this)
            {
                builder.AppendLine(kmlElementInfo.ToString());
            }

            return builder.ToString();
        }

        #endregion

        #region Private Methods
        #endregion
    }
}
