// STAND-IN for the ActiveDs COM library's name translator (there is no COM on these machines).
// It converts directory names for real, between a distinguished name (type 1, e.g. OU=Sales,DC=contoso,DC=com)
// and a canonical name (type 2, e.g. contoso.com/Sales), without asking any directory server.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ActiveDs
{
    public interface NameTranslate
    {
        void Init(int lnSetType, string bstrADsPath);
        void Set(int lnSetType, string bstrADsPath);
        string Get(int lnFormatType);
    }

    public class NameTranslateClass : NameTranslate
    {
        private const int DistinguishedName = 1;
        private const int CanonicalName = 2;
        private string distinguishedName;

        /// <summary>
        /// Both arguments are ignored and nothing is bound, unlike ActiveDs, whose Init connects to
        /// the domain, server or global catalog it names.
        /// </summary>
        public void Init(int lnSetType, string bstrADsPath) { }

        public void Set(int lnSetType, string bstrADsPath)
        {
            // Only type 1 is accepted here; ActiveDs also takes canonical, NT4 and other name
            // types in Set.
            if (lnSetType != DistinguishedName) throw new ArgumentException("Only distinguished names (type 1) can be set.");
            if (Parts(bstrADsPath).Any(p => p.Length != 2)) throw new ArgumentException("Not a distinguished name: " + bstrADsPath);
            distinguishedName = bstrADsPath;
        }

        public string Get(int lnFormatType)
        {
            if (distinguishedName == null) throw new InvalidOperationException("No name was set.");
            switch (lnFormatType)
            {
                case DistinguishedName:
                    return distinguishedName;
                case CanonicalName:
                    List<string[]> parts = Parts(distinguishedName);
                    string domain = string.Join(".", parts.Where(IsDomain).Select(p => p[1]));
                    IEnumerable<string> path = parts.Where(p => !IsDomain(p)).Select(p => p[1]).Reverse();
                    return domain + "/" + string.Join("/", path);
                default:
                    throw new ArgumentException("Unsupported name type " + lnFormatType);
            }
        }

        private static bool IsDomain(string[] part) { return part[0].Equals("DC", StringComparison.OrdinalIgnoreCase); }

        /// <summary>Splits a distinguished name into its attribute/value pairs, honouring backslash escapes.</summary>
        private static List<string[]> Parts(string dn)
        {
            List<string> rdns = new List<string>();
            string current = "";
            for (int i = 0; i < dn.Length; i++)
            {
                if (dn[i] == '\\' && i + 1 < dn.Length) current += dn[++i];
                else if (dn[i] == ',') { rdns.Add(current); current = ""; }
                else current += dn[i];
            }
            rdns.Add(current);
            return rdns.Select(r => r.Split(new[] { '=' }, 2).Select(x => x.Trim()).ToArray()).ToList();
        }
    }
}
