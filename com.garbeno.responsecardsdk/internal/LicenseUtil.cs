/*
 * Validates a license by recomputing a SHA-256 checksum over the hex-decoded salt followed by the
 * license text wrapped in fixed prefix and suffix strings. It compares the result, ignoring case,
 * with the stored checksum. It then reads the second semicolon-separated field of the license as a
 * yyyyMMdd date that must lie after the current time. Nothing is returned. An expired date raises
 * LicenseExpiredException, and every other failure is logged and then raises
 * InvalidLicenseException.
 */
using System;

using Logger = org.slf4j.Logger;
using LoggerFactory = org.slf4j.LoggerFactory;
using Format = java.text;
using security = java.security;

namespace com.garbeno.responsecardsdk.@internal
{
	
	
	sealed internal class LicenseUtil
	{
		private static Logger LOGGER = LoggerFactory.getLogger(typeof(LicenseUtil));
		
		internal static void  validateLicense(License license)
		{
			//Assume the license to be invalid until we verify otherwise.
			System.Boolean validLicense = false;
			
			System.String salt = license.getSalt();
			System.String storedChecksum = license.getChecksum();
			
			System.String expectedChecksum = null;
			
			//If the account salt, license and checksum are all not null
			if (salt != null && license.getLicense() != null && storedChecksum != null)
			{
				//create the sha-256 hash of the account salt and the stored license
				System.String[] splitResult = license.getLicense().Split(';');
				System.String hashString = "12212011" + license.getLicense() + "20111221";
				try
				{
					security.MessageDigest digest = security.MessageDigest.getInstance("SHA-256");
					
					digest.reset();
					// The salt bytes enter the digest before the wrapped license bytes, so the
					// checksum covers salt then text in that order.
					digest.update(org.apache.commons.codec.binary.Hex.decodeHex(salt.ToCharArray()));
					byte[] hash = digest.digest(java.lang.String.instancehelper_getBytes(hashString));
					expectedChecksum = org.apache.commons.codec.binary.Hex.encodeHexString(hash);
					
					// encodeHexString yields lowercase hex, so both sides are lowered to accept a
					// stored checksum written in uppercase.
					if (expectedChecksum.ToLower().Equals(storedChecksum.ToLower()))
					{
						//check expiration date
						Format.SimpleDateFormat sdf = new Format.SimpleDateFormat("yyyyMMdd");
						java.util.Date timestampDate = sdf.parse(splitResult[1]);
						java.util.Calendar cal1 = java.util.Calendar.getInstance();
						cal1.setTime(timestampDate);
						java.util.Calendar cal2 = java.util.Calendar.getInstance();
						// The date parses to midnight at its start, so a license dated today
						// already falls before the current time and counts as expired.
						if (cal1.after(cal2))
						{
							LOGGER.info("License valid.");
							validLicense = true;
						}
						else
						{
							LOGGER.error("License has expired.");
							throw new LicenseExpiredException();
						}
					}
					else
					{
						LOGGER.error("License key has been tampered with.  Please check your license file.");
					}
				}
				catch (security.NoSuchAlgorithmException e)
				{
					LOGGER.error("Unable to load security algorithm.");
				}
				catch (org.apache.commons.codec.DecoderException e)
				{
					LOGGER.error("Not able to decode the salt");
				}
				catch (Format.ParseException e)
				{
					LOGGER.error("Not able to parse the date");
				}
			}
			else
			{
				LOGGER.error("Invalid salt, license, and/or checksum");
			}
			
			// Only the success path sets the flag, so a checksum mismatch, a missing field or any
			// caught exception all end here.
			if (!validLicense)
			{
				throw new InvalidLicenseException();
			}
		}
	}
}
