// Stand-in for the Prinemex client's object interop (LorleTia): documents, folders, versions and
// the definitions of the store that Store.cs describes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace LorleTia
{
    public interface IWMObject2
    {
        string aName { get; }
        string aPath { get; }
        bool aLocked { get; }
        int aPart { get; }
        WMObjects aVersions { get; }
        WMObject aObjectType { get; set; }
        object aWMLifeCycle { get; }
        object GetVariableValue(string name);
        void SetVariableValue(string name, object value);
        WMObjectVariableNames GetVariableNames(int kind, bool flag);
        WMObjectRelation GetWMObjectRelationByName(string name);
        void LockFor(int editMode);
        void @lock();
        void unlock();
        void Save();
        void Delete();
        WMStream OpenStream(string name, int mode);
        void CreateVersion2(bool flag, string history, string comment);
        void MoveToArchivePool();
    }

    public interface IWMObject6 : IWMObject2 { }

    /// <summary>
    /// A document, folder or version is kept by its full path on disk; an object type, index
    /// (attribute), type attribute, choice list, user or group by its name in the definition.
    /// </summary>
    public class WMObject : IWMObject6
    {
        const int TypeAttribute = -1;
        const int PartVersioned = 128;

        readonly Store _store;
        readonly int _entity;
        readonly string _key;
        readonly Meta _meta;
        readonly WMObject _document;
        readonly int _version;

        internal WMObject(Store store, WMEntity entity, string key) : this(store, (int)entity, key) { }

        WMObject(Store store, int entity, string key, WMObject document = null, int version = 0)
        {
            _store = store;
            _entity = entity;
            _key = key;
            _document = document;
            _version = version;
            if (IsStored && document == null) _meta = Meta.Load(key);
        }

        bool IsStored => _entity == (int)WMEntity.WMEntityDocument || _entity == (int)WMEntity.WMEntityFolder;

        Meta Stored => _meta ?? throw new COMException("Only documents and folders hold this");

        string VersionFile(int version) => _key + ".wmv" + version;

        public string aName => _document?.aName ?? (IsStored ? Path.GetFileName(_key) : _key);

        public string aPath => IsStored ? _store.ServerPath(_key) : throw new COMException("Only documents and folders have a path");

        /// <summary>Locks are the server's: every object of the same document or folder sees them.</summary>
        static readonly HashSet<string> Locks = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public bool aLocked
        {
            get => Locks.Contains(_key);
            internal set { if (value) Locks.Add(_key); else Locks.Remove(_key); }
        }

        public int aPart => Stored.Versions.Count > 0 ? PartVersioned : 0;

        public WMObjects aVersions => new WMObjects(Stored.Versions.Keys.Select(v => new WMObject(_store, _entity, VersionFile(v), this, v)));

        public WMObject aObjectType
        {
            get => new WMObject(_store, WMEntity.WMEntityObjectType, Stored.ObjectType);
            set
            {
                if (value == null || value._entity != (int)WMEntity.WMEntityObjectType) throw new ArgumentException("Not an object type");
                Stored.ObjectType = value._key;
            }
        }

        public object aWMLifeCycle => new WMLifeCycle(Stored);

        public object GetVariableValue(string name)
        {
            switch (name)
            {
                case "dwDocID": return (_document ?? this).Stored.DocId;
                case "dwVersionID": return _version;
                case "dwAttrType" when _entity == (int)WMEntity.WMEntityAttribute: return _store.Indices[_key];
                case "vItems" when _entity == (int)WMEntity.WMEntityChoiceList: return _store.ChoiceLists[_key].ToArray<object>();
            }
            int type = IndexType(name);
            if (!Stored.Values.TryGetValue(name, out var values) || values.Count == 0) return null;
            if ((type & 4096) == 0) return Store.Parse(type, values[0]);
            return values.Select(v => Store.Parse(type, v)).ToArray();
        }

        /// <summary>Takes a single value or, for a vector, an array; Nothing clears the index. Kept by Save.</summary>
        public void SetVariableValue(string name, object value)
        {
            int type = IndexType(name);
            var values = value == null ? new List<string>()
                : value is IEnumerable list && !(value is string) ? list.Cast<object>().Where(v => v != null).Select(Store.Format).ToList()
                : new List<string> { Store.Format(value) };
            foreach (var v in values) Store.Parse(type, v);
            Stored.Values[name] = values;
        }

        int IndexType(string name) =>
            _store.Indices.TryGetValue(name, out int type) ? type : throw new COMException($"Index {name} does not exist");

        /// <summary>Kind 1 names the system variables, kind 2 the indices of an object type.</summary>
        public WMObjectVariableNames GetVariableNames(int kind, bool flag)
        {
            if (_entity != (int)WMEntity.WMEntityObjectType) throw new COMException("Only object types name variables");
            return new WMObjectVariableNames(kind == 1 ? Store.SystemVariables.ToList() : _store.ObjectTypes[_key]);
        }

        /// <summary>An object type's "TypeAttributes", and a type attribute's "Attribute".</summary>
        public WMObjectRelation GetWMObjectRelationByName(string name)
        {
            if (_entity == (int)WMEntity.WMEntityObjectType && name == "TypeAttributes")
                return new WMObjectRelation(_store.ObjectTypes[_key].Select(i => new WMObject(_store, TypeAttribute, i)));
            if (_entity == TypeAttribute && name == "Attribute")
                return new WMObjectRelation(new[] { new WMObject(_store, WMEntity.WMEntityAttribute, _key) });
            throw new COMException($"No relation {name}");
        }

        public void LockFor(int editMode) => @lock();

        public void @lock()
        {
            if (!Locks.Add(_key)) throw new COMException($"{aName} is locked");
        }

        public void unlock() => aLocked = false;

        public void Save() => Stored.Save(_key);

        public void Delete()
        {
            if (_document != null)
            {
                File.Delete(_key);
                _document.Stored.Versions.Remove(_version);
                _document.Save();
                return;
            }
            if (_entity == (int)WMEntity.WMEntityFolder) Directory.Delete(_key, true);
            else
            {
                foreach (int version in Stored.Versions.Keys) File.Delete(VersionFile(version));
                File.Delete(_key);
            }
            File.Delete(_key + ".wmmeta");
            aLocked = false;
        }

        /// <summary>Mode 1 reads, mode 2 reads and writes the content.</summary>
        public WMStream OpenStream(string name, int mode)
        {
            if (name != "BinaryObject" || _entity != (int)WMEntity.WMEntityDocument) throw new COMException($"No stream {name}");
            return new WMStream(_key, mode == 2);
        }

        /// <summary>Keeps the current content as the next version, with the comment.</summary>
        public void CreateVersion2(bool flag, string history, string comment)
        {
            int version = Stored.Versions.Keys.DefaultIfEmpty(0).Max() + 1;
            File.Copy(_key, VersionFile(version));
            Stored.Versions[version] = comment;
            Save();
        }

        public void MoveToArchivePool()
        {
            Stored.Archived = true;
            Save();
        }
    }

    /// <summary>The lifecycle of a document; the end dates are kept by the document's Save.</summary>
    public class WMLifeCycle
    {
        readonly Meta _meta;

        internal WMLifeCycle(Meta meta) { _meta = meta; }

        public void SetPeriodEndDate(int period, DateTime date) => _meta.PeriodEnds[period] = date;
    }

    public class WMObjects : IEnumerable
    {
        readonly List<WMObject> _items;

        internal WMObjects(IEnumerable<WMObject> items) { _items = items.ToList(); }

        public int Count => _items.Count;

        public WMObject Item(int index) => _items[index];

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public class WMObjectRelation : WMObjects
    {
        internal WMObjectRelation(IEnumerable<WMObject> items) : base(items) { }
    }

    public class WMObjectVariableNames
    {
        readonly List<string> _names;

        internal WMObjectVariableNames(List<string> names) { _names = names; }

        public int Count => _names.Count;

        public string Item(int index) => _names[index];
    }

    /// <summary>The content of a document; a writable stream writes it back on Flush or Close.</summary>
    public class WMStream
    {
        readonly string _file;
        internal readonly bool Writable;
        internal byte[] Content;

        internal WMStream(string file, bool writable)
        {
            _file = file;
            Writable = writable;
            Content = File.ReadAllBytes(file);
        }

        public void Flush()
        {
            if (Writable) File.WriteAllBytes(_file, Content);
        }

        public void Close() => Flush();
    }
}
