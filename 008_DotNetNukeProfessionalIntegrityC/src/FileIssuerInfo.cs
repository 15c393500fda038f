/*
 * Holds a display name and location for the party that signed the integrity database, either given
 * directly or read from a certificate. The certificate constructor splits the subject
 * distinguished name on commas and picks out the organization, locality, state and country parts.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using DotNetNuke.Professional.IntegrityChecker;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
	public class FileIssuerInfo
	{
		private readonly string _issuer;
		private readonly string _issuerLocation;

		public FileIssuerInfo(string issuer)
			: this(issuer, string.Empty)
		{
		}

		public FileIssuerInfo(string issuer, string issuerLocation)
		{
			_issuer = issuer;
			_issuerLocation = issuerLocation;
		}

		public FileIssuerInfo(X509Certificate2 cert)
		{
            var dist = cert.SubjectName;
            string city = string.Empty;
            string state = string.Empty;
            string country = string.Empty;
            var distNames = dist.Name.Split(new char[] { ',' });
            foreach (var name in distNames)
            {
                var item = name.Trim();
                // O= sets the name, while S= and ST= both fill state; "ST=" never matches the S=
                // test because its second character is T. Without an O= part the name stays null.
                if (item.StartsWith("O="))
                    _issuer = item.Substring(2).Trim();
                else if (item.StartsWith("L="))
                    city = item.Substring(2).Trim();
                else if (item.StartsWith("S="))
                    state = item.Substring(2).Trim();
                else if (item.StartsWith("ST="))
                    state = item.Substring(3).Trim();
                else if (item.StartsWith("C="))
                    country = item.Substring(2).Trim();
            }
            // Present parts are joined with ", " and the trailing separator removed, so L=Paris
            // and C=FR give "Paris, FR"; with none present the location is empty.
            var builder = new StringBuilder();
            if (!string.IsNullOrEmpty(city))
                builder.AppendFormat("{0}, ", city);
            if (!string.IsNullOrEmpty(state))
                builder.AppendFormat("{0}, ", state);
            if (!string.IsNullOrEmpty(country))
                builder.AppendFormat("{0}, ", country);
            if (builder.Length > 2)
                builder.Length -= 2;
            _issuerLocation = builder.ToString();
		}

		public string Issuer
		{
			get { return _issuer; }
		}

        public string IssuerLocation
        {
            get { return _issuerLocation; }
        }
	}
}
