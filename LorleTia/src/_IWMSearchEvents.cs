/*
 * Declares the hidden, dispatch-only COM source interface that a sink implements to hear a
 * search's events: its end, and generic fired events whose first argument is 32-bit or, in the 64
 * forms, 64-bit.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;


    /// <summary>
    /// Source interface of a search's events; _IWMSearchEvents_SinkHelper implements it.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface _IWMSearchEvents
    {
        void OnSearchEnd();
        void OnEventFired(int a, string b, object c);
        void OnEventFiredEx(int a, string b, object c, ref object d);
        void OnEventFiredEx64(long a, string b, object c);
        void OnEventFiredExEx64(long a, string b, object c, ref object d);
    }
}
