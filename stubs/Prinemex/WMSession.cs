// Stand-in for the Prinemex client's session interop (LorleTia): a session works on the store that
// Store.cs describes.
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace LorleTia
{
    public enum WMEntity
    {
        WMEntityDocument = 1,
        ENTITY_DOCUMENT = 1,
        WMEntityFolder = 2,
        WMEntityAttribute = 3,
        WMEntityChoiceList = 4,
        WMEntityUser = 5,
        WMEntityUserGroup = 6,
        WMEntityObjectType = 10
    }

    public enum WMObjectEditMode { WMOEM_NONE = 0 }

    /// <summary>Base value types of an index; a vector adds 4096.</summary>
    public enum WM_ATTR_VALUE_TYPE { Undefined = 0, String = 1, Integer = 2, Float = 3, Boolean = 4, Date = 5 }

    public interface IWMSession2
    {
        bool aLoggedin { get; }
        void SwitchEvents(int events, bool on);
        WMObject GetWMObjectByName(WMEntity entity, string name);
        WMObject GetWMObjectByPath(WMEntity entity, string path);
        WMObject GetNewWMObjectFS(WMEntity entity, string path, int editMode);
        WMObjects GetAllObjects(WMEntity entity);
        WMObjects GetWMObjectTypes(WMEntity entity);
        bool WMObjectExists(WMEntity entity, string name, int reserved1, int reserved2);
    }

    /// <summary>
    /// A session is logged in by WMConnect.Login or LoginSession; every call of a session that is
    /// not logged in throws.
    /// </summary>
    [ProgId("Prinemex.WMSession")]
    public class WMSession : IWMSession2
    {
        internal Store Store;
        internal string User;

        public bool aLoggedin => Store != null && Store.Defined(WMEntity.WMEntityUser, User);

        internal Store LoggedIn => aLoggedin ? Store : throw new COMException("The session is not logged in");

        /// <summary>The stand-in fires no events, so there is nothing to switch.</summary>
        public void SwitchEvents(int events, bool on) => _ = LoggedIn;

        public WMObject GetWMObjectByName(WMEntity entity, string name)
        {
            if (!LoggedIn.Defined(entity, name)) throw new COMException($"Object {name} of entity {entity} does not exist");
            return new WMObject(Store, entity, Store.Names(entity).First(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>Nothing when no document or folder stands at the path.</summary>
        public WMObject GetWMObjectByPath(WMEntity entity, string path)
        {
            return WMObjectExists(entity, path, 0, 0) ? new WMObject(Store, entity, Store.Resolve(path)) : null;
        }

        /// <summary>Creates a document or folder whose parent folder exists; an edit mode other than 0 locks it.</summary>
        public WMObject GetNewWMObjectFS(WMEntity entity, string path, int editMode)
        {
            string full = LoggedIn.Resolve(path);
            if (File.Exists(full) || Directory.Exists(full)) throw new COMException($"{path} already exists");
            if (!Directory.Exists(Path.GetDirectoryName(full))) throw new COMException($"The folder of {path} does not exist");
            var meta = new Meta();
            if (entity == WMEntity.WMEntityDocument)
            {
                File.WriteAllBytes(full, new byte[0]);
                meta.DocId = Store.NextDocId();
            }
            else if (entity == WMEntity.WMEntityFolder) Directory.CreateDirectory(full);
            else throw new ArgumentException("Only documents and folders stand at a path");
            meta.Save(full);
            return new WMObject(Store, entity, full) { aLocked = editMode != 0 };
        }

        public WMObjects GetAllObjects(WMEntity entity) =>
            new WMObjects(LoggedIn.Names(entity).Select(n => new WMObject(Store, entity, n)));

        public WMObjects GetWMObjectTypes(WMEntity entity) => GetAllObjects(WMEntity.WMEntityObjectType);

        public bool WMObjectExists(WMEntity entity, string name, int reserved1, int reserved2)
        {
            if (entity == WMEntity.WMEntityDocument) return Store.IsDocument(LoggedIn.Resolve(name));
            if (entity == WMEntity.WMEntityFolder) return Directory.Exists(LoggedIn.Resolve(name));
            return LoggedIn.Defined(entity, name);
        }
    }
}
