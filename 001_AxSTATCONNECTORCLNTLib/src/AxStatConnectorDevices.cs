/*
 * Wraps two ActiveX controls, each identified by a CLSID, as Windows Forms controls so managed
 * code can host them and call into them. Each wrapper passes its CLSID to AxHost. Once the control
 * is created, AxHost calls AttachInterfaces, which casts the hosted object to a COM interface and
 * stores it in the ocx field. Each method and property then forwards to that field and throws
 * InvalidActiveXStateException while it is null. The BackColor, Font and ForeColor overrides are
 * the exception: they fall back to the base AxHost values instead. Colors and fonts are converted
 * between .NET and OLE forms on the way through.
 */
using StatConnectorCommonLib;
using STATCONNECTORCLNTLib;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace AxSTATCONNECTORCLNTLib
{
    /// <summary>
    /// The attribute and the string passed to the base constructor name the same CLSID, and AxHost
    /// uses the constructor argument to create the control.
    /// </summary>
    [AxHost.ClsidAttribute("{18c8b667-81a2-11d3-9254-00e09812f727}")]
    [DesignTimeVisible(true)]
    public class AxStatConnectorCharacterDevice : AxHost
    {
        /// <summary>
        /// Null until AttachInterfaces succeeds, and it stays null if the cast fails, so every
        /// member below checks it first.
        /// </summary>
        private IStatConnectorCharacterDevice ocx;

        public AxStatConnectorCharacterDevice() : base("18c8b667-81a2-11d3-9254-00e09812f727")
        {
        }

        public virtual void WriteString(string bstrLine)
        {
            if (ocx == null)
            {
                throw new AxHost.InvalidActiveXStateException("WriteString", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.WriteString(bstrLine);
        }

        /// <summary>
        /// Same forwarding as WriteString, with lLevel passed through unchanged.
        /// </summary>
        public virtual void WriteStringLevel(string bstrLine, int lLevel)
        {
            if (ocx == null)
            {
                throw new AxHost.InvalidActiveXStateException("WriteStringLevel", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.WriteStringLevel(bstrLine, lLevel);
        }

        public virtual void Clear()
        {
            if (ocx == null)
            {
                throw new AxHost.InvalidActiveXStateException("Clear", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.Clear();
        }

        protected override void AttachInterfaces()
        {
            try
            {
                // Any exception from GetOcx or the cast is swallowed and leaves ocx null, so
                // callers get InvalidActiveXStateException on their first call rather than an
                // error at attach time.
                ocx = (IStatConnectorCharacterDevice)GetOcx();
            }
            catch (Exception)
            {
            }
        }
    }

    [AxHost.ClsidAttribute("{bb285eae-a0d3-4ca5-b24f-a5b8277153ac}")]
    [DesignTimeVisible(true)]
    public class AxStatConnectorGraphicsDevice : AxHost
    {
        private IStatConnectorGraphicsDeviceCtl ocx;

        public AxStatConnectorGraphicsDevice() : base("bb285eae-a0d3-4ca5-b24f-a5b8277153ac")
        {
        }

        /// <summary>
        /// -501 is the standard OLE dispatch ID for the stock back color property, just as -503,
        /// -510, -512, -513 and -518 below are the stock border color, fill color, font, fore color
        /// and caption IDs.
        /// </summary>
        [DispId(-501)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [ComAliasName("System.UInt32")]
        [Browsable(true)]
        public override Color BackColor
        {
            get
            {
                // Reads from the control only when it is attached and AxHost reports its
                // properties valid. Otherwise the value held by the base control is returned, so
                // this getter does not raise the not-attached exception.
                if (ocx != null && base.PropsValid())
                {
                    return GetColorFromOleColor(ocx.BackColor);
                }
                return base.BackColor;
            }
            set
            {
                // The value is stored on the base first so the fallback in the getter stays in
                // step. When no control is attached, the base is the only place it is kept.
                base.BackColor = value;
                if (ocx != null)
                {
                    ocx.BackColor = GetOleColorFromColor(value);
                }
            }
        }

        [DispId(-503)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [ComAliasName("System.UInt32")]
        public virtual Color BorderColor
        {
            get
            {
                // Unlike BackColor, this property has no base fallback, so both getter and setter
                // throw when the control is not attached.
                if (ocx == null)
                {
                    throw new InvalidActiveXStateException("BorderColor", ActiveXInvokeKind.PropertyGet);
                }
                return GetColorFromOleColor(ocx.BorderColor);
            }
            set
            {
                if (ocx == null)
                {
                    throw new InvalidActiveXStateException("BorderColor", ActiveXInvokeKind.PropertySet);
                }
                ocx.BorderColor = GetOleColorFromColor(value);
            }
        }

        [DispId(-510)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [ComAliasName("System.UInt32")]
        public virtual Color FillColor
        {
            get
            {
                if (ocx == null)
                {
                    throw new InvalidActiveXStateException("FillColor", ActiveXInvokeKind.PropertyGet);
                }
                return GetColorFromOleColor(ocx.FillColor);
            }
            set
            {
                if (ocx == null)
                {
                    throw new InvalidActiveXStateException("FillColor", ActiveXInvokeKind.PropertySet);
                }
                ocx.FillColor = GetOleColorFromColor(value);
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(true)]
        [DispId(-512)]
        [ComAliasName("stdole.IFontDisp")]
        public override Font Font
        {
            get
            {
                if (ocx != null && base.PropsValid())
                {
                    return GetFontFromIFont(ocx.Font);
                }
                return base.Font;
            }
            set
            {
                // Same order as BackColor: the base is set first, then the font is converted with
                // GetIFontFromFont and pushed to the control.
                base.Font = value;
                if (ocx != null)
                {
                    // The cast matches the stdole.IFontDisp alias declared on this property.
                    ocx.Font = (stdole.IFontDisp)GetIFontFromFont(value);
                }
            }
        }

        [ComAliasName("System.UInt32")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DispId(-513)]
        [Browsable(true)]
        public override Color ForeColor
        {
            get
            {
                if (ocx != null && base.PropsValid())
                {
                    return GetColorFromOleColor(ocx.ForeColor);
                }
                return base.ForeColor;
            }
            set
            {
                base.ForeColor = value;
                if (ocx != null)
                {
                    ocx.ForeColor = GetOleColorFromColor(value);
                }
            }
        }

        [DispId(-518)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual string Caption
        {
            get
            {
                if (ocx == null)
                {
                    throw new InvalidActiveXStateException("Caption", ActiveXInvokeKind.PropertyGet);
                }
                return ocx.Caption;
            }
            set
            {
                if (ocx == null)
                {
                    throw new InvalidActiveXStateException("Caption", ActiveXInvokeKind.PropertySet);
                }
                ocx.Caption = value;
            }
        }

        /// <summary>
        /// Returns whatever ISGFX object the control hands back; the wrapper adds only the
        /// attachment check.
        /// </summary>
        public virtual ISGFX GetGFX()
        {
            if (ocx == null)
            {
                throw new InvalidActiveXStateException("GetGFX", ActiveXInvokeKind.MethodInvoke);
            }
            return ocx.GetGFX();
        }

        protected override void AttachInterfaces()
        {
            try
            {
                // Fails silently in the same way as the character device. If the cast fails, ocx
                // stays null and every member except the three ambient overrides throws.
                ocx = (IStatConnectorGraphicsDeviceCtl)GetOcx();
            }
            catch (Exception)
            {
            }
        }
    }
}
