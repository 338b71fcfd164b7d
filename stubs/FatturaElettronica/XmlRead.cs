// Stands in for the FatturaElettronica library's XML reading core: FatturaPA 1.2 elements found by
// local name (the root is in the v1.2 namespace, its children unqualified), values in the schema's formats.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace FatturaElettronica
{
    internal interface IXmlRead { void Read(XElement e); }

    internal static class XmlRead
    {
        internal static XElement C(this XElement p, string n) => p?.Elements().FirstOrDefault(e => e.Name.LocalName == n);
        internal static IEnumerable<XElement> All(this XElement p, string n) =>
            p == null ? Enumerable.Empty<XElement>() : p.Elements().Where(e => e.Name.LocalName == n);
        internal static string S(this XElement p, string n) => p.C(n)?.Value;
        internal static decimal? D(this XElement p, string n) =>
            p.S(n) is string s ? decimal.Parse(s.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture) : (decimal?)null;
        internal static int? I(this XElement p, string n) =>
            p.S(n) is string s ? int.Parse(s.Trim(), CultureInfo.InvariantCulture) : (int?)null;
        internal static DateTime? T(this XElement p, string n) =>
            p.S(n) is string s ? XmlConvert.ToDateTime(s.Trim(), XmlDateTimeSerializationMode.Unspecified) : (DateTime?)null;

        // Fills t from child n when present; t keeps its defaults otherwise.
        internal static T O<T>(this XElement p, string n, T t) where T : IXmlRead
        {
            var c = p.C(n);
            if (c != null) t.Read(c);
            return t;
        }

        internal static List<T> L<T>(this XElement p, string n) where T : IXmlRead, new() =>
            p.All(n).Select(e => { var t = new T(); t.Read(e); return t; }).ToList();
    }
}
