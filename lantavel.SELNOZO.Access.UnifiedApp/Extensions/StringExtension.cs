using System;
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using Xamarin.Forms.Internals;

namespace lantavel.SELNOZO.Access.UnifiedApp.Extensions
{
    internal static class StringExtension
    {
        /// <summary>
        /// returns true if string is null or empty
        /// </summary>
        internal static bool IsNullOrEmpty(this string stringToCheck)
        {
            // Only null or "" make this true, because both checks must pass. Whitespace such as "
            // " gives false.
            return string.IsNullOrEmpty(stringToCheck) && string.IsNullOrWhiteSpace(stringToCheck);
        }

        /// <summary>
        /// returns true if string is equal null or empty or whitespace
        /// </summary>
        internal static bool IsNulEmptyOrWhiteSpace(this string stringToCheck)
        {
            if (string.IsNullOrEmpty(stringToCheck))
            {
                return true;
            }
            if (string.IsNullOrWhiteSpace(stringToCheck))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// AddZeroPrefixToVersion
        /// </summary>
		/// <param name="number">int - Number to calculate</param>
		/// <param name="places">int - Places of the number</param>
		/// <returns>int with addition of 0</returns>
        internal static string AddZeroPrefixToVersion(this int number, int places)
        {
            // Negative numbers are treated as "0". For example, 7 with places 3 gives "007". A
            // number longer than places is returned unchanged.
            string num = number < 0 ? "0" : number.ToString();

            string leadingZeroes = "";
            for (int i = 0; i < places - num.Length; i++)
            {
                leadingZeroes = leadingZeroes + "0";
            }

            return leadingZeroes + num;
        }

		/// <summary>
		/// GetFiles
		/// returns IEnumerable of files, if the string contains a string seperator to handle multiple files
		/// string.GetFiles
		/// </summary>
		/// <returns>string array files</returns>
		internal static IEnumerable<string> GetFiles(this string stringToParse)
        {
            // Splits on the file separator. Empty segments are kept, and a null string throws.
            var files = stringToParse.Split(ImagePathConstants.FILE_SEPARATOR_CHAR);
            List<string> items = new List<string>();
            files.ForEach((string item) =>
            {
                items.Add(item);
            });
            return items;
        }

		/// <summary>
		/// Mask a string like a password
		/// </summary>
		/// <param name="password">string - password to mask</param>
		/// <returns>masked password or empty value</returns>
		internal static string Mask(this string password)
		{
			if (string.IsNullOrEmpty(password))
			{
				return "";
			}

			// A one-character value is returned as it is, because masking needs a distinct first
			// and last character.
			if (password.Length < 2)
			{
				return password;
			}

			try
			{
				// Keeps the first and last characters, so "secret" becomes "s***t".
				return $"{password[0]}***{password[password.Length - 1]}";
			}
			catch
			{
				return "***";
			}
		}

		/// <summary>
		/// FixUrl
		/// </summary>
		/// given service url or fake ticket server url is checked for the end and an uri is constructed by the checks
		/// <param name="url">string to check</param>
		/// <returns>service or ticket service url</returns>
		internal static string FixUrl(this string url)
        {
            try
            {
                if (string.IsNullOrEmpty(url))
                {
                    return url;
                }

                // The endings are checked case-insensitively, and the replacement below swaps the
                // "mobileservice.svc" ending in any casing.
                if (url.ToLower().EndsWith("service.asmx"))
                {
                    return new Uri(url).ToString();
                }

                if (url.ToLower().EndsWith("mobileservice.svc"))
                {
                    return new Uri(url.Substring(0, url.Length - "mobileservice.svc".Length) + "service.asmx").ToString();
                }

                if (url.ToLower().EndsWith("/"))
                {
                    return new Uri(url + "service.asmx").ToString();
                }

                return new Uri(url + "/service.asmx").ToString();
            }
            catch (Exception ex)
            {
                Singleton<Services.Logger>.Instance.Error("StringExtension.FixUrl - " + ex.Message);
                // An invalid URI is logged and the input comes back unchanged.
                return url;
            }
        }

		/// <summary>
		/// check if a string is empty or null and then return a string or the passed second string
		/// StringValue or Empty
		/// </summary>
		/// <param name="str">string - String to check if is empty or null</param>
		/// <param name="val">string - String to return if str is null</param>
		/// <returns></returns>
        internal static string EmptyOrValue(this string str, string val)
        {
            // Returns val for null, "" for an empty string, and the string itself otherwise.
            if (str == null)
            {
                return val;
            }
            if (str.Equals(""))
            {
                return "";
            }
            return str;
        }
    }
}
