using System;
using System.Net;

namespace FlightSimulatorManager.Services.Helpers
{
	/// <summary>
	/// A prelevare le informazioni del paese
	/// </summary>
	public class GoogleMapLookupContry : ILookupCountry
	{
		KmlParser parser = new KmlParser();

		public GeographicalInformation GetGeographicalInformation(double latitude, double longitude)
		{
			var result = new GeographicalInformation();

			try
			{
				string mapkey = "YOUR_GOOGLE_MAPS_API_KEY";
				string outputFormat = "kml"; // formato della rispota

				// ToString uses the current culture, which may write a comma as the decimal
				// separator. Swapping it for a dot keeps the query readable, so "45,5" becomes
				// "45.5".
				string f_lat = latitude.ToString().Replace(',', '.');
				string f_lng = longitude.ToString().Replace(',', '.');
				string url = string.Format("http://maps.google.com/maps/geo?q={0},{1}&output={2}&sensor=false&key={3}", f_lat, f_lng, outputFormat, mapkey);

				WebRequest req = WebRequest.Create(url);
				WebResponse response = req.GetResponse();

				string kmlCode = ServiceHelper.GetStringResponse(response);
				// Closing hands the connection back; left open, the third lookup waits for a free one.
				response.Close();

				// carico le informazioni nell'oggetto ritornato
				var geoInfo = parser.GetInformations(kmlCode);
				// The parser always seeds these three keys, so the indexers cannot throw a
				// missing-key exception.
				result.Country = geoInfo["Country"];
				result.City = geoInfo["City"];
				result.Province = geoInfo["Province"];
			}
			catch (Exception)// not throw
			{
				// Any network or parsing failure returns the result as it stands, usually empty,
				// so callers never see an exception.
				return result;
			}

			return result;

		}
	}
}
