using System;

using weldaVo.IWInterfaces;
using weldaVo.Utilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Base of the Office document objects. The defaults read the native document late bound
    /// (FullName, Saved, ReadOnly, Activate, Close), which the document types of all hosts have.
    /// </summary>
    public abstract class WOfficeDocument : IWOfficeDocument
    {
        /// <summary>
        /// true when Dispose releases the native document.
        /// </summary>
        protected bool ReleaseComObjectOnDispose { get; set; }

        public abstract object NativeObject { get; }

        /// <summary>
        /// The application of the document; null where the document does not give it.
        /// </summary>
        public virtual IWOfficeApplication OfficeApplication => null;

        public virtual string GetFullName(bool nativeName)
        {
            dynamic native = NativeObject;
            return native == null ? string.Empty : (string)native.FullName;
        }

        public virtual int ActiveWindowHwnd => 0;
        public virtual object ActiveWindow => null;
        public virtual string GetWMailFileProperties(string matchingEmail) => string.Empty;
        public virtual string RemoveWMailFileProperties(string matchingEmail) => string.Empty;
        public virtual bool IsOperatingInsideOtherContainer() => false;

        public virtual bool Saved
        {
            get { return ((dynamic)NativeObject).Saved; }
            set { ((dynamic)NativeObject).Saved = value; }
        }

        public virtual bool IsReadOnly => ((dynamic)NativeObject).ReadOnly;
        public virtual bool IsCompatibilityMode => false;
        public virtual bool IsVisible => true;

        public virtual void Activate()
        {
            ((dynamic)NativeObject).Activate();
        }

        /// <summary>
        /// Closes the native document without saving.
        /// </summary>
        public virtual bool Close(bool closeHiddenFile)
        {
            ((dynamic)NativeObject).Close();
            return true;
        }

        protected virtual void OnCreateComInstance()
        {
            Log.Debug($"{GetType().Name}: the native document is released on dispose");
        }

        protected void DisposeComInstance(object native)
        {
            ComUtil.ComRelease(native);
        }

        #region IDisposable Support
        protected virtual void Dispose(bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
