/*
 * Signs a PDF in place through a native signing client library that sits next to the executable,
 * and reports the outcome as the process exit code. Main takes the command-line arguments into
 * static fields and passes them to SignDocs, which converts the port and calls SignBySmartSign.
 * That method loads the library, resolves its CheckConnection and Sign exports as delegates,
 * checks the host before signing, and frees the library on each path it returns from. Progress and
 * failures go to a text log beside the assembly through Write2Log.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SignPDF
{
    public class SignPDF
    {
        /// <summary>
        /// Matches the library's CheckConnection export, which is called with StdCall and receives
        /// its strings as UTF-16; a true result lets signing go ahead.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public delegate bool dCheckConnection(string szHost, UInt32 uPort);

        /// <summary>
        /// Matches the library's Sign export, and its result is the signing outcome returned by
        /// SignBySmartSign.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        public delegate bool dSign(string szHost, UInt32 uPort, string szDocIn, string szDocOut);

        #region DLL methods

        /// <summary>
        /// The path is passed by reference in the VB string form, and a zero result means the
        /// library did not load.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Auto, EntryPoint = "LoadLibrary")]
        private static extern int LoadLibrary([MarshalAs(UnmanagedType.VBByRefStr)]ref string LibFilePath);

        [DllImport("kernel32", SetLastError = true, ExactSpelling = true, CharSet = CharSet.Ansi, EntryPoint = "GetLastError")]
        private static extern Int64 GetLastError();

        [DllImport("kernel32", SetLastError = true, ExactSpelling = true, CharSet = CharSet.Ansi, EntryPoint = "GetProcAddress")]
        private static extern int GetProcAddress(int ModuleHandle, [MarshalAs(UnmanagedType.VBByRefStr)]ref string ProcName);

        [DllImport("kernel32", SetLastError = true, ExactSpelling = true, CharSet = CharSet.Ansi, EntryPoint = "FreeLibrary")]
        private static extern int FreeLibrary(int ModuleHandle);

        #endregion

        #region Class members

        /// <summary>
        /// These fields hold the command-line values that Main stores before it calls SignDocs.
        /// </summary>
        private static string m_sIP = "";
        private static string m_sPort = "";
        private static string m_sChannel = "";
        private static string m_sPath = "";
        private static bool m_bSigned = false;

        #endregion

        [STAThread]
        public static int Main(string[] args)
        {
            int iRet = default;

            try
            {
                // The arguments are expected in the order document path, host, port, channel; with
                // fewer than four, the indexing throws and the catch below logs the message.
                m_sIP = args[1];
                m_sPort = args[2];
                m_sChannel = args[3];
                m_sPath = args[0];
                if( SignDocs(m_sPath, m_sIP, m_sPort, m_sChannel))
                    iRet = 0;
                else
                    iRet = -1;
            }
            catch (Exception ex)
            {
                // An exception here only gets logged, and iRet keeps its initial value.
                My.MyProject.Application.Log.WriteEntry(ex.Message, TraceEventType.Error);
            }
            return iRet;
        }

        public static bool IsDocSigned()
        {
            return m_bSigned;
        }

        public static bool SignDocs(string sDoc, string sIP, string sPort, string sChannel)
        {
            bool functionReturnValue = false;
            string sLogText = "";
            try
            {
                sLogText = "SignerPath empty Trying to sign with SmartSign";
                // The port text is parsed and then cast to uint in a checked context, so "8080"
                // gives 8080, while "-1" overflows and "abc" fails to parse; both exceptions land
                // in the catch, which returns false.
                functionReturnValue = SignBySmartSign(sIP,
                                    checked((uint)Convert.ToInt32(sPort)), 
                                    sChannel, 
                                    sDoc, 
                                    sDoc);
            }
            catch (Exception ex)
            {
                functionReturnValue = false;
            }

            return functionReturnValue;
        }
        
        private static bool SignBySmartSign(string szHost, uint uPort, string szChannel, string szDocIn, string szDocOut)
        {
            // The client library has to sit in the same folder as the running assembly.
            string sPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "SmartSignClientDLL.dll");
            
            Write2Log("SignBySmartSign SmartSignClientDLL.dll Path: " + sPath);
            IntPtr handle = (IntPtr)LoadLibrary(ref sPath);

            if (handle == IntPtr.Zero)
            {
                var err = GetLastError();
                Write2Log("SignBySmartSign: Failed to load library SmartSignClientDLL.dll");
                return false;
            }


            // The handle is narrowed to int because the GetProcAddress and FreeLibrary
            // declarations above take an int module handle.
            int hModule = (int)handle;
            string functionName = "CheckConnection";
            IntPtr checkPtr = (IntPtr)GetProcAddress(hModule, ref functionName);
            functionName = "Sign";
            IntPtr signPtr = (IntPtr)GetProcAddress(hModule, ref functionName);

            // Both exports are required, and the library is freed before this early return.
            if (checkPtr == IntPtr.Zero || signPtr == IntPtr.Zero)
            {
                FreeLibrary(hModule);
                Write2Log("SignBySmartSign: Failed to use SmartSignClientDLL.dll");
                return false;
            }

            var check = Marshal.GetDelegateForFunctionPointer<dCheckConnection>(checkPtr);
            var sign = Marshal.GetDelegateForFunctionPointer<dSign>(signPtr);

            // The host is checked before any signing attempt, and the library is released if the
            // check fails.
            if (!check(szHost, uPort))
            {
                Write2Log("SignBySmartSign: Failed to connect to host");
                FreeLibrary(hModule);
                return false;
            }

            bool bSign = false;
            try
            {
                bSign = sign(szHost + ":" + szChannel, uPort, szDocIn, szDocIn);
            }
            catch (Exception ex)
            {
                // After an exception, the call is retried once after a one-second pause; a second
                // exception leaves this method and makes SignDocs return false.
                System.Threading.Thread.Sleep(1000);
                bSign = sign(szHost + ":" + szChannel, uPort, szDocIn, szDocIn);
            }
            FreeLibrary(hModule);

            return bSign;
        }

        private static void Write2Log(string msg)
        {
            // Log into a file named after the executing assembly with a ".log" suffix
            string path, sPath;
            // Each entry starts with the current time and the user name.
            msg = Conversions.ToString(DateTime.Now) + " " + Environment.UserName + ":" + msg;
            sPath = Assembly.GetExecutingAssembly().Location;
            // The log sits beside the assembly, so "SignPDF.exe" logs to "SignPDF.exe.log".
            path = sPath + ".log";
            try
            {
                if (!File.Exists(path))
                {
                    using (var stream = new StreamWriter(new FileStream(path, FileMode.Create, FileAccess.Write)))
                    {
                        stream.WriteLine(msg);
                    }
                }
                else
                {
                    // FileMode.Open keeps the existing content, and the seek to the end makes the
                    // new line an append.
                    using (var stream = new StreamWriter(new FileStream(path, FileMode.Open, FileAccess.Write)))
                    {
                        stream.BaseStream.Seek(0, SeekOrigin.End);
                        stream.WriteLine(msg);
                    }
                }
            }
            catch (Exception ex)
            {
                // A logging failure is written to the application log so that unattended runs
                // are not blocked.
                My.MyProject.Application.Log.WriteEntry(sPath + " : " + ex.Message, TraceEventType.Error);
            }
        }
    }
}
