/*
 * Reads a whole response body into a UTF-8 string, growing a byte buffer as chunks arrive; any
 * exception yields the empty string instead.
 */
using System;
using System.IO;
using System.Net;
using System.Text;

namespace FlightSimulatorManager.Services.Helpers
{
	public static class ServiceHelper
	{
		public static string GetStringResponse(WebResponse response)
		{
			string result = string.Empty;
			UTF8Encoding encoding = new UTF8Encoding();

			try
			{
				byte[] receiveBytes = new byte[10 * 1024]; // 10 KB
				// The 2048 seeds the loop and sizes the first read; after that each read asks for
				// as many bytes as the previous one returned, and a read of zero ends the loop.
				int bytesRead = 2048;
				int bytesCounter = 0;
				int countReceived = 0;
				Stream stream = response.GetResponseStream();

				while (bytesRead > 0)
				{
					// The buffer starts at 10 KB and doubles whenever the next read might not fit.
					if (countReceived + bytesRead > receiveBytes.Length)
					{
						Array.Resize(ref receiveBytes, receiveBytes.Length * 2);
					}
					bytesRead = stream.Read(receiveBytes, countReceived, bytesRead);
					countReceived = countReceived + bytesRead;
					bytesCounter = bytesCounter + bytesRead;
				}

				byte[] resultBytes = new byte[bytesCounter];
				Buffer.BlockCopy(receiveBytes, 0, resultBytes, 0, bytesCounter);
				result = encoding.GetString(resultBytes);
			}
			catch (Exception)// not throw
			{
			}

			return result;
		}
	}
}
