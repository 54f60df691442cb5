/*
 * Appends a timestamped line, in code page 932, to an hourly file under _log. It opens and closes
 * the file on every call and silently ignores any failure.
 */
using System;
using System.Text;
using System.IO;

namespace btnaviReqHandler {
	internal class DebugLog {
		internal DebugLog() {
		}

		internal static void _DebugPrint(string data)
		{
			StreamWriter			sw = null;
			string					fn;
			string					str;
			DateTime				now = DateTime.Now;

			fn = "_log\\reqlog" + now.ToString("yyyyMMddHH") + ".txt";

			try {
				sw = new StreamWriter(fn, true, Encoding.GetEncoding(932));
				str = now.ToString("HH:mm:ss.fff")+"\t[.netlib]\t"+data;
				sw.Write(str);
				sw.Flush();
			}
			catch {
			}
			finally {
				if( sw != null ) {
					sw.Close();
				}
			}
		}
	}
}
