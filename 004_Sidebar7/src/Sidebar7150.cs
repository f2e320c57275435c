/*
 * Exposes a COM object that script code uses to start and stop a native sidebar through P/Invoke,
 * picking the 32-bit or 64-bit native DLL at run time. CheckVersion must run before Init and
 * Dispose, because it sets Is64 by trying the 32-bit entry point first. Init keeps a script
 * callback object and passes a delegate to native code. Native code calls that delegate
 * (Localized) to get translated text written into its buffer.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Reflection;

namespace Sidebar7
{
    [ComVisibleAttribute(true)]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    [Guid("E4A81149-C0F8-408d-858E-DAAE0B2D1C55")]
    [ProgIdAttribute("Sidebar7.Sidebar7150")]

    public class Sidebar7150 : IDisposable
    {
        const int Version = 150;
        const string NativeDLL32 = "Sidebar7.32.150.dll";
        const string NativeDLL64 = "Sidebar7.64.150.dll";
        /// <summary>
        /// Stays false unless the 32-bit version check throws, so calling Init before CheckVersion
        /// always takes the 32-bit path.
        /// </summary>
        bool Is64;

        [DllImport(NativeDLL32, SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false)]
        static extern bool CreateNative32(LocalizedProc Callback, string GadgetPath, int SidebarWidth, int TopSpace);
        [DllImport(NativeDLL32, SetLastError = false, ThrowOnUnmappableChar = false)]
        static extern void ReleaseNative32();
        [DllImport(NativeDLL32, SetLastError = false, ThrowOnUnmappableChar = false)]
        static extern void CheckVersionNative32(int Version);

        [DllImport(NativeDLL64, SetLastError = false, CharSet = CharSet.Unicode, ThrowOnUnmappableChar = false)]
        static extern bool CreateNative64(LocalizedProc Callback, string GadgetPath, int SidebarWidth, int TopSpace);
        [DllImport(NativeDLL64, SetLastError = false, ThrowOnUnmappableChar = false)]
        static extern void ReleaseNative64();
        [DllImport(NativeDLL64, SetLastError = false, ThrowOnUnmappableChar = false)]
        static extern void CheckVersionNative64(int Version);
        
        public void Init(object jsLocalized, string GadgetPath, int SidebarWidth, int TopSpace)
        {
            this.jsLocalized = jsLocalized;
            // The delegate is kept in a field so the garbage collector does not collect it while
            // native code still holds its function pointer.
            LocalizedCallback = new LocalizedProc(Localized);
            if (Is64)
                CreateNative64(LocalizedCallback, GadgetPath, SidebarWidth, TopSpace);
            else
                CreateNative32(LocalizedCallback, GadgetPath, SidebarWidth, TopSpace);
        }
        public void Dispose()
        {
            if (Is64)
                ReleaseNative64();
            else
                ReleaseNative32();
        }
        public void CheckVersion(int Version)
        {
            // A mismatch only shows a message; the method then goes on to check the native DLL.
            if (Sidebar7150.Version != Version)
                MessageBox.Show("Version " + Version + " (Javascript) ungleich " + Sidebar7150.Version + " (.NET)", "7 Sidebar");
            try
            {
                CheckVersionNative32(Sidebar7150.Version);
            }
            catch (Exception)
            {
                Is64 = true;
                try
                {
                    CheckVersionNative64(Sidebar7150.Version);
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Only x86 and x64 are supported\nException: " + ex.Message, "7 Sidebar");
                }
            }
        }

        object jsLocalized;
        LocalizedProc LocalizedCallback;
        delegate void LocalizedProc(string Name, IntPtr Local);
        internal void Localized(string Name, IntPtr Local)
        {
            string translation;
            try
            {
                Type type = jsLocalized.GetType();
                // An empty member name with InvokeMethod calls the script object's default member,
                // which runs the script function itself with Name.
                translation = (string)type.InvokeMember("", BindingFlags.InvokeMethod, null, jsLocalized, new object[] { Name });
            }
            catch (Exception ex)
            {
                // On failure the native side receives the name and the error text instead of a
                // translation.
                translation = Name + ": " + ex.Message;
            }
            if (translation != null)
                Marshal.Copy(translation.ToCharArray(), 0, Local, Math.Min(translation.Length, 1024 - 1));
        }
    }
}
