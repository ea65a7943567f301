/*
 * Forwards each call on the _IWMSearchEvents interface to a matching delegate field, one field per
 * interface method. A method with no handler assigned does nothing, so callers can set only the
 * handlers they need.
 */
namespace LorleTia
{    
    
    /// <summary>
    /// ClassInterfaceType.None stops COM from generating a class interface, so only the implemented
    /// _IWMSearchEvents interface is exposed.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class _IWMSearchEvents_SinkHelper : _IWMSearchEvents
    {
        public _IWMSearchEvents_OnSearchEndEventHandler m_OnSearchEndDelegate;
        
        public _IWMSearchEvents_OnEventFiredEventHandler m_OnEventFiredDelegate;
        
        public _IWMSearchEvents_OnEventFiredExEventHandler m_OnEventFiredExDelegate;
        
        public _IWMSearchEvents_OnEventFiredEx64EventHandler m_OnEventFiredEx64Delegate;
        
        public _IWMSearchEvents_OnEventFiredExEx64EventHandler m_OnEventFiredExEx64Delegate;
        
        /// <summary>
        /// Starts at zero, and nothing in this class reads or changes it afterward.
        /// </summary>
        public int m_dwCookie;

        public void OnSearchEnd()
        {
            if ((m_OnSearchEndDelegate != null))
            {
                m_OnSearchEndDelegate();
            }
        }

        public void OnEventFired(int a, string b, object c)
        {
            if ((m_OnEventFiredDelegate != null))
            {
                m_OnEventFiredDelegate(a, b, c);
            }
        }

        /// <summary>
        /// d is passed by ref through to the handler, so any value the handler assigns to it
        /// reaches this method's caller.
        /// </summary>
        public void OnEventFiredEx(int a, string b, object c, ref object d)
        {
            if ((m_OnEventFiredExDelegate != null))
            {
                m_OnEventFiredExDelegate(a, b, c, ref d);
            }
        }

        public void OnEventFiredEx64(long a, string b, object c)
        {
            if ((m_OnEventFiredEx64Delegate != null))
            {
                m_OnEventFiredEx64Delegate(a, b, c);
            }
        }

        /// <summary>
        /// Works like OnEventFiredEx, but the first argument is 64-bit.
        /// </summary>
        public void OnEventFiredExEx64(long a, string b, object c, ref object d)
        {
            if ((m_OnEventFiredExEx64Delegate != null))
            {
                m_OnEventFiredExEx64Delegate(a, b, c, ref d);
            }
        }

        /// <summary>
        /// Being internal, only code in this assembly can create the helper, and every handler
        /// starts out unassigned.
        /// </summary>
        internal _IWMSearchEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnSearchEndDelegate = null;
            m_OnEventFiredDelegate = null;
            m_OnEventFiredExDelegate = null;
            m_OnEventFiredEx64Delegate = null;
            m_OnEventFiredExEx64Delegate = null;
        }
    }
}
