/*
 * Forwards _IWMObjectEvents callbacks to managed delegates. Each of the ten interface methods
 * checks its matching public delegate field and, if the field is set, invokes it with the same
 * arguments; otherwise the call returns without doing anything. The delegates are public fields,
 * so any holder of an instance can attach, replace or clear a handler between calls. The
 * constructor is internal, so only code in this assembly can create an instance, and it starts
 * every field at null or zero. ClassInterfaceType.None exposes only the implemented interface to
 * COM, not an automatically generated class interface.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;
    
    /// <summary>
    /// Interop implementation for _IWMObjectEvents interface.
    /// </summary>
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _IWMObjectEvents_SinkHelper : _IWMObjectEvents
    {
        // Event cookie.
        public int m_dwCookie;
        
        // _IWMObjectEvents_OnDeleteEndEventHandler delegate.
        public _IWMObjectEvents_OnDeleteEndEventHandler m_OnDeleteEndDelegate;
        
        // _IWMObjectEvents_OnSaveEndEventHandler delegate.
        public _IWMObjectEvents_OnSaveEndEventHandler m_OnSaveEndDelegate;
        
        // _IWMObjectEvents_OnLockEndEventHandler delegate.
        public _IWMObjectEvents_OnLockEndEventHandler m_OnLockEndDelegate;
        
        // _IWMObjectEvents_OnUnlockEndEventHandler delegate.
        public _IWMObjectEvents_OnUnlockEndEventHandler m_OnUnlockEndDelegate;
        
        // _IWMObjectEvents_OnSetDirtyEndEventHandler delegate.
        public _IWMObjectEvents_OnSetDirtyEndEventHandler m_OnSetDirtyEndDelegate;
        
        // _IWMObjectEvents_OnTypeChangedEventHandler delegate.
        public _IWMObjectEvents_OnTypeChangedEventHandler m_OnTypeChangedDelegate;
        
        // _IWMObjectEvents_OnEventFiredEventHandler delegate.
        public _IWMObjectEvents_OnEventFiredEventHandler m_OnEventFiredDelegate;
        
        // _IWMObjectEvents_OnEventFiredExEventHandler delegate.
        public _IWMObjectEvents_OnEventFiredExEventHandler m_OnEventFiredExDelegate;
        
        // _IWMObjectEvents_OnEventFiredEx64EventHandler delegate.
        public _IWMObjectEvents_OnEventFiredEx64EventHandler m_OnEventFiredEx64Delegate;
        
        // _IWMObjectEvents_OnEventFiredExEx64EventHandler delegate.
        public _IWMObjectEvents_OnEventFiredExEx64EventHandler m_OnEventFiredExEx64Delegate;
        
        // Handles IWMObjectEvents::OnDeleteEnd
        public void OnDeleteEnd()
        {
            // A null field means no handler is attached, so the event is dropped rather than
            // raising a NullReferenceException back to the caller.
            if ((this.m_OnDeleteEndDelegate != null))
            {
                // The call runs synchronously on the caller's thread, so this method returns only
                // after the handler finishes.
                this.m_OnDeleteEndDelegate();
            }
        }
        
        // Handles IWMObjectEvents::OnSaveEnd
        public void OnSaveEnd()
        {
            if ((this.m_OnSaveEndDelegate != null))
            {
                this.m_OnSaveEndDelegate();
            }
        }
        
        // Handles IWMObjectEvents::OnLockEnd
        public void OnLockEnd()
        {
            if ((this.m_OnLockEndDelegate != null))
            {
                this.m_OnLockEndDelegate();
            }
        }
        
        // Handles IWMObjectEvents::OnUnlockEnd
        public void OnUnlockEnd()
        {
            if ((this.m_OnUnlockEndDelegate != null))
            {
                this.m_OnUnlockEndDelegate();
            }
        }
        
        // Handles IWMObjectEvents::OnSetDirtyEnd
        public void OnSetDirtyEnd()
        {
            // The five parameterless events all follow the same pattern: test the field, then
            // invoke it.
            if ((this.m_OnSetDirtyEndDelegate != null))
            {
                this.m_OnSetDirtyEndDelegate();
            }
        }
        
        // Handles IWMObjectEvents::OnTypeChanged
        public void OnTypeChanged()
        {
            if ((this.m_OnTypeChangedDelegate != null))
            {
                this.m_OnTypeChangedDelegate();
            }
        }
        
        // Handles IWMObjectEvents::OnEventFired
        public void OnEventFired(int a, string b, object c)
        {
            if ((this.m_OnEventFiredDelegate != null))
            {
                // The three arguments go to the handler unchanged, and any exception the handler
                // throws propagates back to the caller.
                this.m_OnEventFiredDelegate(a, b, c);
            }
        }
        
        // Handles IWMObjectEvents::OnEventFiredEx
        public void OnEventFiredEx(int a, string b, object c, ref object d)
        {
            // Like OnEventFired, but with a fourth by-reference argument.
            if ((this.m_OnEventFiredExDelegate != null))
            {
                // Because d is passed by ref, a value the handler assigns to d is written back
                // through this method's own ref parameter to the caller. With no handler, d keeps
                // its incoming value.
                this.m_OnEventFiredExDelegate(a, b, c, ref d);
            }
        }
        
        // Handles IWMObjectEvents::OnEventFiredEx64
        public void OnEventFiredEx64(long a, string b, object c)
        {
            // The Ex64 variants differ from OnEventFired and OnEventFiredEx only in taking a long
            // first argument instead of an int.
            if ((this.m_OnEventFiredEx64Delegate != null))
            {
                this.m_OnEventFiredEx64Delegate(a, b, c);
            }
        }
        
        // Handles IWMObjectEvents::OnEventFiredExEx64
        public void OnEventFiredExEx64(long a, string b, object c, ref object d)
        {
            if ((this.m_OnEventFiredExEx64Delegate != null))
            {
                // As in OnEventFiredEx, a value the handler assigns to d flows back to the caller.
                this.m_OnEventFiredExEx64Delegate(a, b, c, ref d);
            }
        }
        
        // Creates a new _IWMObjectEvents_SinkHelper instance.
        internal _IWMObjectEvents_SinkHelper()
        {
            // These assignments repeat the default field values, so each callback stays a no-op
            // until its delegate field is set.
            this.m_dwCookie = 0;
            this.m_OnDeleteEndDelegate = null;
            this.m_OnSaveEndDelegate = null;
            this.m_OnLockEndDelegate = null;
            this.m_OnUnlockEndDelegate = null;
            this.m_OnSetDirtyEndDelegate = null;
            this.m_OnTypeChangedDelegate = null;
            this.m_OnEventFiredDelegate = null;
            this.m_OnEventFiredExDelegate = null;
            this.m_OnEventFiredEx64Delegate = null;
            this.m_OnEventFiredExEx64Delegate = null;
        }
    }
}
