// Stand-in for the Prinemex document server, which can't be had here. The store is a folder named
// by the environment variable PRINEMEX_STORE:
//   definition.txt  server name, users, groups, indices with their type codes, object types with
//                   their indices and choice lists with their items, one "key=value" a line
//   files/          the folders and documents of the server, as real folders and files; beside each
//                   document or folder NAME, NAME.wmmeta holds its object type, index values, doc id,
//                   versions and lifecycle state, and NAME.wmvN the content of version N
//   lastdocid       the last doc id given out
// Paths take \ and / alike and match case-insensitively; a path holding a drive letter (W:\A or
// W:/A) maps below files/, as a mapped drive would.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace LorleTia
{
    internal sealed class Store
    {
        public const string DefaultObjectType = "Standard";
        public static readonly string[] SystemVariables = { "dwDocID", "dwVersionID" };
        static readonly StringComparer IgnoreCase = StringComparer.OrdinalIgnoreCase;

        public readonly string Root;
        public string Server = "";
        public readonly List<string> Users = new List<string>(), Groups = new List<string>();
        public readonly Dictionary<string, int> Indices = new Dictionary<string, int>(IgnoreCase);
        public readonly Dictionary<string, List<string>> ObjectTypes = new Dictionary<string, List<string>>(IgnoreCase);
        public readonly Dictionary<string, List<string>> ChoiceLists = new Dictionary<string, List<string>>(IgnoreCase);

        Store(string root)
        {
            Root = root;
            foreach (var line in File.ReadAllLines(Path.Combine(root, "definition.txt")))
            {
                int eq = line.IndexOf('=');
                if (eq < 0 || line.TrimStart().StartsWith("#")) continue;
                string key = line.Substring(0, eq).Trim(), value = line.Substring(eq + 1).Trim();
                string[] parts = value.Split(new[] { ';' }, 2);
                var list = parts.Length > 1 ? parts[1].Split(',').Select(s => s.Trim()).Where(s => s.Length > 0).ToList() : new List<string>();
                switch (key.ToLowerInvariant())
                {
                    case "server": Server = value; break;
                    case "user": Users.Add(value); break;
                    case "group": Groups.Add(value); break;
                    case "index": Indices[parts[0].Trim()] = int.Parse(parts[1].Trim(), CultureInfo.InvariantCulture); break;
                    case "objecttype": ObjectTypes[parts[0].Trim()] = list; break;
                    case "choicelist": ChoiceLists[parts[0].Trim()] = list; break;
                    default: throw new InvalidDataException("Unknown definition key " + key);
                }
            }
        }

        public static Store Open()
        {
            string root = Environment.GetEnvironmentVariable("PRINEMEX_STORE");
            if (string.IsNullOrEmpty(root)) throw new InvalidOperationException("The Prinemex server is not reachable: PRINEMEX_STORE is not set");
            return new Store(root);
        }

        public string Files => Path.Combine(Root, "files");

        public static string[] Segments(string path)
        {
            path = (path ?? "").Replace('\\', '/');
            var drive = Regex.Match(path, "[A-Za-z]:/");
            if (drive.Success) path = path.Substring(drive.Index + 3);
            return path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>The full path on disk, matching existing segments case-insensitively.</summary>
        public string Resolve(string path)
        {
            string full = Files;
            foreach (var segment in Segments(path))
            {
                string match = Directory.Exists(full) ? Directory.EnumerateFileSystemEntries(full).FirstOrDefault(e => IgnoreCase.Equals(Path.GetFileName(e), segment)) : null;
                full = match ?? Path.Combine(full, segment);
            }
            return full;
        }

        public string ServerPath(string full) => "\\" + full.Substring(Files.Length).Trim('/').Replace('/', '\\');

        public static bool IsDocument(string full) => !Regex.IsMatch(full, @"\.wm(meta|v\d+)$") && File.Exists(full);

        public IEnumerable<string> AllDocuments() => Directory.EnumerateFiles(Files, "*", SearchOption.AllDirectories).Where(IsDocument);

        public bool Defined(WMEntity entity, string name)
        {
            switch (entity)
            {
                case WMEntity.WMEntityObjectType: return ObjectTypes.ContainsKey(name);
                case WMEntity.WMEntityAttribute: return Indices.ContainsKey(name);
                case WMEntity.WMEntityChoiceList: return ChoiceLists.ContainsKey(name);
                case WMEntity.WMEntityUser: return Users.Contains(name, IgnoreCase);
                case WMEntity.WMEntityUserGroup: return Groups.Contains(name, IgnoreCase);
                default: return false;
            }
        }

        public IEnumerable<string> Names(WMEntity entity)
        {
            switch (entity)
            {
                case WMEntity.WMEntityObjectType: return ObjectTypes.Keys;
                case WMEntity.WMEntityAttribute: return Indices.Keys;
                case WMEntity.WMEntityChoiceList: return ChoiceLists.Keys;
                case WMEntity.WMEntityUser: return Users;
                case WMEntity.WMEntityUserGroup: return Groups;
                default: throw new ArgumentException("No named objects of entity " + entity);
            }
        }

        public int NextDocId()
        {
            string file = Path.Combine(Root, "lastdocid");
            int id = File.Exists(file) ? int.Parse(File.ReadAllText(file).Trim(), CultureInfo.InvariantCulture) + 1 : 1;
            File.WriteAllText(file, id.ToString(CultureInfo.InvariantCulture));
            return id;
        }

        /// <summary>Parses a stored value by the base type in the low 12 bits of the index type.</summary>
        public static object Parse(int type, string value)
        {
            var c = CultureInfo.InvariantCulture;
            switch (type & 4095)
            {
                case 2: return int.Parse(value, c);
                case 3: case 6: case 9: return double.Parse(value, c);
                case 4: return bool.Parse(value);
                case 5: case 7: return DateTime.Parse(value, c, DateTimeStyles.RoundtripKind);
                case 8: return decimal.Parse(value, c);
                case 11: return long.Parse(value, c);
                default: return value;
            }
        }

        public static string Format(object value)
        {
            if (value is System.Runtime.InteropServices.CurrencyWrapper currency) value = currency.WrappedObject;
            if (value is DateTime date) return date.ToString("o", CultureInfo.InvariantCulture);
            return value is IFormattable formattable ? formattable.ToString(null, CultureInfo.InvariantCulture) : value.ToString();
        }
    }

    /// <summary>The persisted state of one document or folder (NAME.wmmeta).</summary>
    internal sealed class Meta
    {
        public string ObjectType = Store.DefaultObjectType;
        public int DocId;
        public bool Archived;
        public readonly SortedDictionary<int, DateTime> PeriodEnds = new SortedDictionary<int, DateTime>();
        public readonly SortedDictionary<int, string> Versions = new SortedDictionary<int, string>();
        public readonly Dictionary<string, List<string>> Values = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);

        public static Meta Load(string full)
        {
            var meta = new Meta();
            if (!File.Exists(full + ".wmmeta")) return meta;
            foreach (var line in File.ReadAllLines(full + ".wmmeta"))
            {
                int eq = line.IndexOf('=');
                string key = line.Substring(0, eq), value = line.Substring(eq + 1);
                int dot = key.IndexOf('.');
                string name = dot < 0 ? "" : key.Substring(dot + 1);
                switch (dot < 0 ? key : key.Substring(0, dot))
                {
                    case "ObjectType": meta.ObjectType = value; break;
                    case "DocId": meta.DocId = int.Parse(value, CultureInfo.InvariantCulture); break;
                    case "Archived": meta.Archived = bool.Parse(value); break;
                    case "PeriodEnd": meta.PeriodEnds[int.Parse(name)] = DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind); break;
                    case "Version": meta.Versions[int.Parse(name)] = value; break;
                    case "Index":
                        if (!meta.Values.TryGetValue(name, out var list)) meta.Values[name] = list = new List<string>();
                        list.Add(value);
                        break;
                }
            }
            return meta;
        }

        public void Save(string full)
        {
            var lines = new List<string> { "ObjectType=" + ObjectType, "DocId=" + DocId, "Archived=" + Archived };
            lines.AddRange(PeriodEnds.Select(p => $"PeriodEnd.{p.Key}={Store.Format(p.Value)}"));
            lines.AddRange(Versions.Select(v => $"Version.{v.Key}={v.Value}"));
            lines.AddRange(Values.SelectMany(v => v.Value.Select(value => $"Index.{v.Key}={value}")));
            File.WriteAllLines(full + ".wmmeta", lines);
        }
    }
}
