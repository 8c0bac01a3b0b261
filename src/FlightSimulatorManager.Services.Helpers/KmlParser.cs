/*
 * Pulls country, city and province names out of a KML geocoding reply. The constructor binds the
 * address prefix once, and each GetInformations call reuses that namespace manager for XPath
 * queries on a freshly parsed document.
 */
using System.Collections.Generic;
using System.Xml;

namespace FlightSimulatorManager.Services.Helpers
{
	public class KmlParser
	{
		XmlNamespaceManager nsmgr;
		public KmlParser()
		{
			nsmgr = new XmlNamespaceManager(new NameTable());
			nsmgr.AddNamespace("google", "http://earth.google.com/kml/2.0");
			nsmgr.AddNamespace("address", "urn:oasis:names:tc:ciq:xsdschema:xAL:2.0");
		}

		public Dictionary<string, string> GetInformations(string kmlCode)
		{
			// All three keys always exist, left empty when the reply lacks the element, so callers
			// can index them directly.
			Dictionary<string, string> utilInfo = new Dictionary<string, string>();
			utilInfo.Add("Country", string.Empty);
			utilInfo.Add("City", string.Empty);
			utilInfo.Add("Province", string.Empty);

			// See for remarks http://code.google.com/intl/it-IT/apis/kml/documentation/extendeddata.html#address

			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.LoadXml(kmlCode);

			// Each // query returns the first match in document order, wherever it sits in the
			// tree.
			XmlNode node = xmlDoc.SelectSingleNode("//address:CountryName", nsmgr);
			if (node != null)
				utilInfo["Country"] = node.InnerText;

			node = xmlDoc.SelectSingleNode("//address:LocalityName", nsmgr);
			if (node != null)
				utilInfo["City"] = node.InnerText;

			node = xmlDoc.SelectSingleNode("//address:SubAdministrativeAreaName", nsmgr);
			if (node != null)
				utilInfo["Province"] = node.InnerText;

			return utilInfo;
		}

	}
}
