/*
 * Hosts a COM ActiveX control in Windows Forms through AxHost and passes property reads, writes
 * and method calls straight through to it. AxHost calls AttachInterfaces to fetch the control's
 * interface into ocx, and CreateSink to hook an event sink to the control's event interface;
 * DetachSink undoes that hook. Each public member first checks ocx and throws
 * InvalidActiveXStateException while it is null, so none of them can be used before the control is
 * created and attached.
 */
namespace AxPACTwareHelper
{
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using System.Runtime.InteropServices;
    
    
    [AxHost.ClsidAttribute("{2a9558c8-2677-4881-a4c9-6049dc9cc027}")]
    [DesignTimeVisibleAttribute(true)]
    public class AxctrlControlContainer : AxHost
    {
        
        /// <summary>
        /// Stays null until AttachInterfaces succeeds; every member below tests it before calling
        /// the control.
        /// </summary>
        private PACTwareHelper._ctrlControlContainer ocx;
        
        private AxctrlControlContainerEventMulticaster eventMulticaster;
        
        /// <summary>
        /// Set by CreateSink when the event connection is made and released by DetachSink.
        /// </summary>
        private AxHost.ConnectionPointCookie cookie;
        
        /// <summary>
        /// The string passed to the base constructor is the same CLSID as the class attribute;
        /// AxHost uses it to create the ActiveX object.
        /// </summary>
        public AxctrlControlContainer() : 
                base("2a9558c8-2677-4881-a4c9-6049dc9cc027")
        {
        }
        
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DispIdAttribute(1745027074)]
        public virtual object DynControl
        {
            get
            {
                if ((ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("DynControl", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.DynControl;
            }
        }

        /// <summary>
        /// Write-only and hidden from the property grid and designer serialization, so it can only
        /// be set in code once the control exists.
        /// </summary>
        [DispIdAttribute(1745027073)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual int FixedWidth
        {
            set
            {
                if ((ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("FixedWidth", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.FixedWidth = value;
            }
        }

        [DispIdAttribute(1745027072)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual int FixedHeight
        {
            set
            {
                if ((ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("FixedHeight", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.FixedHeight = value;
            }
        }
        
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DispIdAttribute(1745027077)]
        public virtual string LastError
        {
            get
            {
                if ((ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("LastError", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.LastError;
            }
        }
        
        public virtual void UpdateSizeableState()
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("UpdateSizeableState", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.UpdateSizeableState();
        }
        
        public virtual void SetSizeableState(bool flag)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("SetSizeableState", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.SetSizeableState(flag);
        }
        
        /// <summary>
        /// Passes the class name through unchanged and returns whatever object the control gives
        /// back.
        /// </summary>
        public virtual object SetControl(string clsname)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("SetControl", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return ocx.SetControl(clsname);
        }
        
        public virtual void RemoveControl()
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("RemoveControl", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.RemoveControl();
        }
        
        /// <summary>
        /// Builds the sink and connects it to the control's event interface; any exception is
        /// caught, so a failed connection leaves the control working without events.
        /// </summary>
        protected override void CreateSink()
        {
            try
            {
                this.eventMulticaster = new AxctrlControlContainerEventMulticaster(this);
                this.cookie = new AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(PACTwareHelper.__ctrlControlContainer));
            }
            catch (System.Exception )
            {
            }
        }
        
        protected override void DetachSink()
        {
            try
            {
                // If CreateSink never set cookie, the resulting exception is caught here as well.
                this.cookie.Disconnect();
            }
            catch (System.Exception )
            {
            }
        }
        
        protected override void AttachInterfaces()
        {
            try
            {
                // If GetOcx returns an object that does not implement this interface, the cast
                // throws, the exception is caught and ocx stays null, so later member calls throw
                // InvalidActiveXStateException.
                this.ocx = ((PACTwareHelper._ctrlControlContainer)(this.GetOcx()));
            }
            catch (System.Exception )
            {
            }
        }
    }
    
    /// <summary>
    /// Implements the control's event interface and is passed as the sink in CreateSink; it keeps
    /// the wrapper that created it as parent.
    /// </summary>
    public class AxctrlControlContainerEventMulticaster : PACTwareHelper.__ctrlControlContainer
    {
        
        private AxctrlControlContainer parent;
        
        public AxctrlControlContainerEventMulticaster(AxctrlControlContainer parent)
        {
            this.parent = parent;
        }
    }
}
