// Stand-in for the Prinemex client's search library. A search profile is a document of the store
// that Store.cs describes, with one "key=value" a line:
//   TargetProgID=WMOSrch.WMIndexSearch   which search runs it
//   ExSettings=7                         search settings, 0 when missing
//   Text=word                            a document whose name or an index value holds the word
//   ObjectType=Invoice                   a document of that object type
//   Index.DocNo=42                       a document with that value in the index
// A search finds the documents that match every criterion of its profile.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using LorleTia;

namespace WMOSRCHLib
{
    public class WMOSearchController
    {
        public string SearchProfileTargetProgID { get; private set; }
        public int SearchProfileExSettings { get; private set; }

        public void CheckSearchProfile(string path)
        {
            var profile = Profile.Read(Store.Open(), path);
            SearchProfileTargetProgID = profile.TryGetValue("TargetProgID", out var id) ? id : "";
            SearchProfileExSettings = profile.TryGetValue("ExSettings", out var settings) ? int.Parse(settings) : 0;
        }
    }

    static class Profile
    {
        public static Dictionary<string, string> Read(Store store, string path)
        {
            var full = store.Resolve(path);
            if (!Store.IsDocument(full)) throw new COMException($"Search profile {path} does not exist");
            return File.ReadAllLines(full).Where(l => l.Contains("="))
                .ToDictionary(l => l.Substring(0, l.IndexOf('=')).Trim(), l => l.Substring(l.IndexOf('=') + 1).Trim(), StringComparer.OrdinalIgnoreCase);
        }
    }

    public abstract class WMSearchBase
    {
        Dictionary<string, string> _criteria = new Dictionary<string, string>();

        public IWMSession2 WMSession { get; set; }
        public string SearchProfilePath { get; set; }

        public void ClearSearch() => _criteria = new Dictionary<string, string>();

        public void LoadSearchProfile(string name) =>
            _criteria = Profile.Read(((WMSession)WMSession).LoggedIn, (SearchProfilePath ?? "") + "/" + name);

        public WMSearch GetSearch() => new WMSearch((WMSession)WMSession, _criteria);
    }

    [ProgId("WMOSrch.WMQuickSearch")]
    public class WMQuickSearch : WMSearchBase { }

    [ProgId("WMOSrch.WMIndexSearch")]
    public class WMIndexSearch : WMSearchBase { }

    [ProgId("WMOSrch.WMObjectTypeSearch")]
    public class WMObjectTypeSearch : WMSearchBase { }

    public class WMSearch
    {
        readonly WMSession _session;
        readonly Dictionary<string, string> _criteria;

        internal WMSearch(WMSession session, Dictionary<string, string> criteria)
        {
            _session = session;
            _criteria = criteria;
        }

        public WMObjects Execute()
        {
            var store = _session.LoggedIn;
            return new WMObjects(store.AllDocuments().Where(Matches).Select(f => new WMObject(store, WMEntity.WMEntityDocument, f)));
        }

        bool Matches(string document)
        {
            var meta = Meta.Load(document);
            foreach (var criterion in _criteria)
            {
                string key = criterion.Key, value = criterion.Value;
                bool ok;
                if (key.Equals("Text", StringComparison.OrdinalIgnoreCase))
                    ok = Contains(Path.GetFileName(document), value) || meta.Values.Values.SelectMany(v => v).Any(v => Contains(v, value));
                else if (key.Equals("ObjectType", StringComparison.OrdinalIgnoreCase))
                    ok = meta.ObjectType.Equals(value, StringComparison.OrdinalIgnoreCase);
                else if (key.StartsWith("Index.", StringComparison.OrdinalIgnoreCase))
                    ok = meta.Values.TryGetValue(key.Substring(6), out var values) && values.Any(v => v.Equals(value, StringComparison.OrdinalIgnoreCase));
                else continue;
                if (!ok) return false;
            }
            return true;
        }

        static bool Contains(string text, string word) => text.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0;
    }
}
