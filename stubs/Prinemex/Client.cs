// Stand-in for the Prinemex client's connection, server browser and tool libraries; they work on
// the store that Store.cs describes.
using System;
using System.IO;
using System.Runtime.InteropServices;
using LorleTia;

namespace WMOTOOLLib
{
    public class WMUserIdentity
    {
        public string aServerName { get; set; }
        public string aUserName { get; set; }
        public string aPassword { get; set; }
        public string aDomain { get; set; }
    }

    /// <summary>Moves a document's content between a stream and a file of the client.</summary>
    public class WMFileIO
    {
        public string bstrOriginalFileName { get; set; }
        public WMStream aWMStream { get; set; }
        public WMStream aWMStreamEx { get; set; }

        WMStream Stream => aWMStream ?? aWMStreamEx ?? throw new COMException("No stream");

        public void ImportOriginal(bool wait)
        {
            if (!Stream.Writable) throw new COMException("The stream is read-only");
            Stream.Content = File.ReadAllBytes(bstrOriginalFileName);
        }

        public void ExportOriginal(bool wait) => File.WriteAllBytes(bstrOriginalFileName, Stream.Content);
    }
}

namespace WMOBRWSLib
{
    public interface IServerBrowser
    {
        string GetCurrentServer();
    }

    /// <summary>The server the client is set up for: the store's server name.</summary>
    public class ServerBrowser : IServerBrowser
    {
        public string GetCurrentServer() => Store.Open().Server;
    }
}

namespace WMCNNCTDLLLib
{
    public interface IWMConnect2
    {
        int ModuleId { get; set; }
        WMSession Login(WMOTOOLLib.WMUserIdentity identity);
        void LoginSession(IWMSession2 session);
    }

    /// <summary>
    /// Logs in to the store's server: the server name must be the store's, and the user (the
    /// identity's, else the process's) must be a user of the definition, or the session is not
    /// logged in. Passwords are not checked.
    /// </summary>
    public class WMConnect : IWMConnect2
    {
        WMOTOOLLib.WMUserIdentity _identity;

        public int ModuleId { get; set; }

        public WMSession Login(WMOTOOLLib.WMUserIdentity identity)
        {
            _identity = identity;
            var session = new WMSession();
            LoginSession(session);
            return session;
        }

        public void LoginSession(IWMSession2 session)
        {
            if (_identity == null) throw new COMException("Login first");
            var store = Store.Open();
            if (!string.Equals(store.Server, _identity.aServerName, StringComparison.OrdinalIgnoreCase))
                throw new COMException($"Server {_identity.aServerName} is not reachable");
            var target = (WMSession)session;
            target.Store = store;
            target.User = string.IsNullOrEmpty(_identity.aUserName) ? Environment.UserName : _identity.aUserName;
        }
    }
}
