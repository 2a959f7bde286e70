using System;
using System.Text.RegularExpressions;
using System.Net.Mail;

namespace SolroTia.Util
{
   /// <summary>
   /// ToString yields Value, so list controls display the text rather than the key.
   /// </summary>
   internal class KeyValuePair
	{
		public int Key;
		public string Value;

		public KeyValuePair( int key, string value )
		{
			Key = key;
			Value = value;
		}

	   public override string ToString()
	   {
		   return Value;
	   }
	}

   public static class UserInputValidator
   {

	  public static bool ValidPhoneNumber(string phoneNumber)
	  {
		 // Strips formatting first: "(555) 123-4567" becomes "5551234567". Dots are not stripped,
		 // so "555.123.4567" fails. Null input throws.
		 string strippedPhoneNumberString = phoneNumber.Replace("(", "").Replace(")", "").Replace("-", "").Replace(" ", "").Trim();

		 //	Allow blank phone number - meaning - no phone number is entered
		 if (strippedPhoneNumberString.Length == 0) return true;

		 //	Must be exactly 10 or 0 chars
		 if (strippedPhoneNumberString.Length != 10) return false;

		 //	Must be all numbers
		 if (IsDigitsOnly(strippedPhoneNumberString) == false) return false;

		 return true;
	  }

	  public static bool ValidEmailAddress(string emailAddressString)
		{
			//	Allow blank email address - meaning - no email address is entered
			if (emailAddressString.Length == 0) return true;

			bool valid = true;

			// Any exception from MailAddress counts as invalid.
			try {
			   new MailAddress(emailAddressString);
			} catch {
			   valid = false;
			}
			return valid;
		}

	  public static bool ValidZipCode( string zipCode )
		{
			//	Allow blank zip code - meaning - no zip code is entered
			if (zipCode.Length == 0) return true;

			if (zipCode.Length != 5) return false;

			if (IsDigitsOnly(zipCode) == false) return false;

			return true;
		}


	  public static bool IsWeightInKilograms(string weight)
		{
			//	Allow blank weight - meaning - no weight entered
			if (weight.Length == 0) return true;

			bool valid = true;
			try
			{
				// Parsed with the current culture, with no range check, so "-3" passes.
				float.Parse(weight);
			}
			catch
			{
				valid = false;
			}

			return valid;
		}

	   public static bool ValidUrl(string url)
	   {
		  // Not anchored: a match anywhere in url passes.
		  return new Regex(@"(https?):\/\/(([-_.\w]{4,}|\d{1,3})\.{0,1})+(:\d*)?(\/[-_,\.#|!~*\w`\/]+)*(\/$)?").IsMatch(url);
	   }

	   public static bool IsDigitsOnly( string toTest )
		{
			return new Regex(@"^[0-9]+$").IsMatch(toTest);
		}

	   public static bool IsInitialLetters(string toTest)
	   {
		  // Exactly three ASCII letters.
		  return new Regex(@"^[a-zA-Z]{3}$").IsMatch(toTest);

	   }
   }
}
