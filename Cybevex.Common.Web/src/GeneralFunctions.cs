using System;
using System.IO;
using System.Security.Cryptography;
using System.Drawing;
using System.Drawing.Imaging;

namespace Cybevex.Common.Web
{
	public class GeneralFunctions
	{
		public static byte[] CombineImages(string[] foreAndBackground)
		{
			var foreImage = Convert.FromBase64String(foreAndBackground[0]);
			var backgroundImageBase64 = foreAndBackground[1];

			if (string.IsNullOrEmpty(backgroundImageBase64))
			{
				if (foreImage.Length == 0)
				{
					using (var bmp = new Bitmap(500, 300))
					{
						MemoryStream outputStream = new MemoryStream();
						bmp.Save(outputStream, System.Drawing.Imaging.ImageFormat.Png);
						foreImage = outputStream.ToArray();
					}
				}
			}
			else if (Convert.ToBoolean(foreAndBackground[2]))
			{
				if (foreImage.Length == 0)
				{
					foreImage = Convert.FromBase64String(backgroundImageBase64);
				}
				else
				{
					var streamBackground = new MemoryStream(Convert.FromBase64String(backgroundImageBase64));
					var streamFore = new MemoryStream(foreImage);
					using (Bitmap backgroundImage = new Bitmap(streamBackground))
					{
						using (var canvas = new Bitmap(backgroundImage))
						{
							using (Bitmap foreBitmap = new Bitmap(streamFore))
							{
								using (Graphics backgroundGraphic = Graphics.FromImage(canvas))
								{
									backgroundGraphic.DrawImage(foreBitmap, 0, 0);
								}

								var outputStream = new MemoryStream();
								canvas.Save(outputStream, ImageFormat.Png);
								foreImage = outputStream.ToArray();
							}
						}
					}
				}
			}
			else
			{
				if (foreImage.Length == 0)
				{
					var streamBackground = new MemoryStream(Convert.FromBase64String(backgroundImageBase64));
					using (Bitmap backgroundImage = new Bitmap(streamBackground))
					{
						using (Bitmap canvas = new Bitmap(backgroundImage.Width, backgroundImage.Height))
						{
							MemoryStream outputStream = new MemoryStream();
							canvas.Save(outputStream, System.Drawing.Imaging.ImageFormat.Png);
							foreImage = outputStream.ToArray();
						}
					}
				}
			}

			return foreImage;
		}

		public static string RoutingOptionValueToString(object routingOptionValue)
		{
			if (routingOptionValue is string[])
				return Convert.ToBase64String(CombineImages(routingOptionValue as string[]));
				
			return routingOptionValue.ToString();
		}

		/// <summary>
		/// Generate a GUID using the strong cryptographic RNG.
		/// </summary>
		public static Guid GenerateCryptoGuid()
		{
			byte[] buffer = new byte[16];
			using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
			{
				// Fill in the buffer
				rng.GetBytes(buffer);
			}

			// At this point…
			// The correct value for this octet is [0100xxxx] 
			// — 4 bits from our random generator and 4 bits that define this particular guid as a type-4 one. 

			// a). Take the bits from the random generator.
			// b). Mask out all non-random bits using (& 79) – 79 decimal is binary [01001111]
			// c). Mask in the non-random bits using (|64) 64 decimal is binary [01000000]

			// Set the four most significant bits (bits 12 through 15) of the 
			// time_hi_and_version field to the 4-bit version number.
			// http://en.wikipedia.org/wiki/Globally_Unique_Identifier
			buffer[7] = (byte)((buffer[7] & 0x4f) | 0x40);

			// At this point…
			// The correct value for this octet is [10xxxxxx].
			// — 6 bits from our random generator and 2 bits that define this particular guid as belonging to the RFC 4122 standard.

			// a). Take the bits from the random generator.
			// b). Mask out all non-random bits using (& 191) – 191 decimal is binary [10111111]
			// c). Mask in the non-random bits using (|128) 128 decimal is binary [10000000]

			// Set the two most significant bits (bits 6 and 7) of the
			// clock_seq_hi_and_reserved to zero and one, respectively.
			// http://en.wikipedia.org/wiki/Globally_Unique_Identifier
			buffer[8] = (byte)((buffer[8] & 0xbf) | 0x80);

			return new Guid(buffer);
		}
	}
}
