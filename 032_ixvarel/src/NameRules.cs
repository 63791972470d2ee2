using System;
using ixvarel.Logger;
using System.Text.RegularExpressions;

namespace ixvarel
{
	public class NameRules
	{
		/* Rules:
		 * 
		 * 1)The character set used in the domain name is
		 * A-Z a-z 0-9 - (minus)
		 * 
		 * 2) Domain names are not case sensitive.
		 * 
		 * 3) A domain name may not begin or end with a hyphen.
		 * 
		 * 4) At a minimum, the stripped-down DNS standard requires
		 * that all domain names must be 63 octets (bytes) or less
		 * and be composed of at least two segments.
		 * 
		 * 5) RFC 1035, the document that defines the basic format of the DNS
		 * namespace, does not prevent an entirely numeric top level domain,
		 * it does allow top level domains to start with a number.
		 * In fact, due to the requirements of the DNS database,
		 * no TLD can ever exist that matches the text representation of an 
		 * IP address.
		 * 
		 * Formally, registration rules for domain names are contained in RFCs but corporations 
		 * are free to follow or ignore these rules.
		 * We will be mainly concerned with following these rules, since they are 
		 * used around the world.  
		 * Following rules are defined in RFC 1035/3696:
		 * Generally, valid labels must be in the form of "letter-digit-hyphen".
		 * More specifically:
		 * 
		 * 1) The length of any one label is limited to between 1 and 63 octets.
		 * 
		 * 2) A full domain name is limited to 255 octets (including the separators).
		 * 
		 * 3) A label must start with a letter.
		 * 
		 * 4) A label must end with a letter or digit.
		 * 
		 * 5) A label is case insensitive. (The label "EXAMPLE" is identical to "example".)
		 * 
		 * 6) The only characters allowed in a label are letters, digits and the hyphen.
		 * 
		 * 7) All characters in a domain name must be between 0x21 ("!") and 0x7e ("~").
		 *    Case is not significant.
		 *    
		 *    
		 * 
		 * 
		 *
		 * 
		 * Email name check:
		 * 
		 * 1) Any upper and lower case letter
		 *	 a-z,A-Z
		 *
		 * 2) Any digit 
		 *	 0-9
		 *
		 * 3) Sign '-' (hyphen)
		 *
		 * 4) All symbols of email names must be arranged so that
		 *	 - wo dots dont stand nearly ('.');
		 *	 - email name dont begin with a dot;
		 *	 - email name dont finish with a dot;
		 *	 - name dont begin with a hyphen;
		 *	 - name dont finish with a hyphen
		 *
		 * 5) Example of valid email name to_my_e_mail.55
		 * 
		 */

		public static bool IsCorrectDomainName(string domainName)
		{
			if (domainName == null)
				throw new ArgumentNullException("domainName");
			if (domainName == string.Empty)
				throw new ArgumentException("domainName");

			try
			{
				return Regex.IsMatch(domainName, @"^[A-Za-z0-9]([A-Za-z0-9\-]{0,61}[A-Za-z0-9]){0,1}(\.[A-Za-z0-9]([A-Za-z0-9\-]{0,61}[A-Za-z0-9]){0,1}){1,}$");
			}
			catch (Exception e)
			{
				Logger.Logger.IgnoreError(e);
				return false;
			}
		}

		/// <summary>
		/// If an '@' is present, the part after it must pass IsCorrectDomainName and only the part
		/// before it is matched by the name pattern. Without an '@', the whole string is treated as
		/// the local name.
		/// </summary>
		public static bool IsCorrectEmailName(string emailName)
		{
			if (emailName == null)
				throw new ArgumentNullException("emailName");
			if (emailName == string.Empty)
				throw new ArgumentException("emailName");

			try
			{
				int atIndex = emailName.IndexOf('@');
				if (atIndex >= 0)
				{
					String domainName = emailName.Substring(atIndex + 1);
					emailName = emailName.Remove(atIndex, emailName.Length - atIndex);

					if (!IsCorrectDomainName(domainName))
						return false;
				}

                // The first character may not be '+' or '.', and dots may not be doubled or
                // trailing; \w also admits underscore and Unicode letters.
                return Regex.IsMatch(emailName, @"^[\w\-][\w\+\-]*(\.[\w\+\-]+)*$");
			}
			catch (Exception e)
			{
				Logger.Logger.IgnoreError(e);
				return false;
			}
		}

		public static bool IsValidEmail(string email)
		{
			if (email == null)
				throw new ArgumentNullException("email");
			if (email == string.Empty)
				throw new ArgumentException("email");

			try
			{
				// The domain ends either in a 2 to 4 letter label or in a bracketed dotted IPv4
				// form.
				return Regex.IsMatch(email, @"^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$"); 
			}
			catch (Exception e)
			{
				Logger.Logger.IgnoreError(e);
				return false;
			}
		}
	}
}
