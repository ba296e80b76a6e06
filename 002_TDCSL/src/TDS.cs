/*
 * Wraps the native TDS.dll entry points for C# callers. The private extern declarations mirror the
 * C functions. The public methods turn .NET strings into NUL-terminated Shift_JIS byte arrays on
 * the way in, and turn fixed-size byte buffers back into strings on the way out. The exports form
 * device I/O groups (Comm and UDrv), a plain message builder and parser, and three parallel
 * member-based families (MD, SM, TS) that build and read items by name. Each _TDCSS* method
 * converts arguments and calls its native counterpart, and each shorter method marked
 * Compatibility forwards to the _TDCSS* form unchanged. The class has no fields, so handles such
 * as fd and md, message buffers and result codes travel only through arguments and return values.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace TDCSL
{
	public partial class TDS
	{
		[DllImport("msvcrt", CallingConvention = CallingConvention.Cdecl)]
		private static extern int printf(string form);

		// I/O Communication
		[DllImport("TDS.dll")]
		private static extern int _TDSCommOpen(int mode, byte[] ini, byte[] nsec, int cbr, int par, int cds, int pas, int cbt, int pat);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommClose(int fd, int mode);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommRecv(int fd, int mode, out int devid, out int sf, out uint xid, byte[] msg, int len, byte[] hd);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommSend(int fd, int mode, int devid, int sf, uint xid, byte[] msg, int len, byte[] hd);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommSendError(int fd, int mode, int devid, int sf, byte[] rhd, int shd, int sdt);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSCommSendComment(int fd, int mode, byte[] comm, byte* file, int line);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommStatus(int fd, int mode);

		// Message Interface
		[DllImport("TDS.dll")]
		private static extern int _TDSMssgInit(int mode, byte[] msg, int xlen, int fds);
		[DllImport("TDS.dll")]
		private static extern int _TDSMssgEnd(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSMssgBuild(int md, int mode, byte[] smsg, int form, int nop, void* item);
		[DllImport("TDS.dll")]
		private static extern int _TDSMssgBuildL(int md, int mode, byte[] smsg, byte[] str);
		[DllImport("TDS.dll")]
		private static extern int _TDSMssgFind(int mode, byte[] msg, int xlen, int fds, byte[] hd, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSMssgExit(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSMssgNext(int md, int mode, byte[] smsg, out int sform, out int sz, out int snop, void* item, int xlen);
		[DllImport("TDS.dll")]
		private static extern int _TDSMssgNextL(int md, int mode, byte[] smsg, out int sform, out int snop, byte[] str, int xlen);

		// Message Interface with Member
		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgInitialize(int mode, int fds, byte[] path);       
		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgTerminate(int md, int mode);

		[DllImport("TDS.dll")]
		private static extern void _TDSMDMssgTableDump(int md, int mode, int fp);			

		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgInit(int md, int mode, byte[] msg, int xlen, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgEnd(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSMDMssgBuild(int md, int mode, byte[] msg, byte[] iname, int not, void* item);

		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgFind(int md, int mode, byte[] msg, int len, int sf, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgExit(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSMDMssgNext(int md, int mode, byte[] smsg, byte[] iname, int not, void* item);

		[DllImport("TDS.dll")]
		private static extern int _TDSMDMssgAutoRes(int md, int mode, byte[] rhd, byte[] smsg, int rlen, int xlen, byte[] rname, byte[] sname, out int sfcode);

		// Savelog Interface with Member
		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgInitialize(int mode, int fds, byte[] path);
		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgTerminate(int md, int mode);

		[DllImport("TDS.dll")]
		private static extern void _TDSSMMssgTableDump(int md, int mode, int fp);			

		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgInit(int md, int mode, byte[] msg, int xlen, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgEnd(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSSMMssgBuild(int md, int mode, byte[] msg, byte[] iname, int not, void* item);

		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgFind(int md, int mode, byte[] msg, int len, int sf, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgExit(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSSMMssgNext(int md, int mode, byte[] smsg, byte[] iname, int not, void* item);

		[DllImport("TDS.dll")]
		private static extern int _TDSSMMssgAutoRes(int md, int mode, byte[] rhd, byte[] smsg, int rlen, int xlen, byte[] rname, byte[] sname, out int sfcode);

		// Protocol Interface with Member
		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgInitialize(int mode, int fds, byte[] path);
		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgTerminate(int md, int mode);

		[DllImport("TDS.dll")]
		private static extern void _TDSTSMssgTableDump(int md, int mode, int fp);			

		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgInit(int md, int mode, byte[] msg, int xlen, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgEnd(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSTSMssgBuild(int md, int mode, byte[] msg, byte[] iname, int not, void* item);

		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgFind(int md, int mode, byte[] msg, int len, int sf, byte[] mname);
		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgExit(int md, int mode, byte[] msg);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSTSMssgNext(int md, int mode, byte[] smsg, byte[] iname, int not, void* item);

		[DllImport("TDS.dll")]
		private static extern int _TDSTSMssgAutoRes(int md, int mode, byte[] rhd, byte[] smsg, int rlen, int xlen, byte[] rname, byte[] sname, out int sfcode);

		// Ini Communication
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvOpen(int mode, byte[] ini, byte[] nsec, int mask);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvClose(int fd, int mode);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvRecv(int fd, int mode, out int devid, out int sf, out uint xid, byte[] msg, int len, byte[] hd);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvSend(int fd, int mode, int devid, int sf, uint xid, byte[] msg, int len, byte[] hd);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvSendError(int fd, int mode, int devid, int sf, byte[] rhd, int shd, int sdt);
		[DllImport("TDS.dll")]
		private static extern unsafe int _TDSUDrvSendComment(int fd, int mode, byte[] comm, byte* file, int line);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvStatus(int fd, int mode);

		// Auxiliary
		static byte[] GetBytes(string str)
		{
			// The array is one byte longer than the encoded length, which leaves a trailing 0 that
			// native code reads as the terminator. For example, "abc" encodes to 3 bytes, so b has
			// 4 bytes and b[3] is 0. An empty string gives a one-byte array holding only the
			// terminator, and a null str throws here before any native call.
			byte[] b = new byte[System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(str) + 1];
			// Encoding writes from index 0 and never reaches the last slot, so that slot keeps its
			// default 0.
			System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(str, 0, str.Length, b, 0);
			return b;
		}
		static string GetString(byte[] str)
		{
			// Scans for the first 0 byte, so leftovers after the terminator in a fixed-size native
			// buffer are ignored. A buffer whose first byte is 0 decodes to an empty string.
			int i = 0;
			while(true)
			{
				if(str[i] == 0) break;
				i++;
			}
			// Only the i bytes before the terminator are decoded. Multibyte Shift_JIS characters
			// survive the scan because Shift_JIS never uses a 0 byte inside a character.
			return System.Text.Encoding.GetEncoding("Shift_JIS").GetString(str, 0, i);		
		}

		/// <summary>
		/// Copies up to and including the first 0 in s, so d needs room for the terminator. The
		/// copy stops on that 0, not on the array's length.
		/// </summary>
		static unsafe void strcpy(byte* d, byte[] s){
			for(int i = 0; ; i++){
				d[i] = s[i];
				if(s[i] == 0) return;
			}
		}

		/// <summary>
		/// Copies a NUL-terminated native string into a managed array. _TDCSSMssgNext calls it only
		/// after writing its own 0 at a known index, so the loop has a stopping point inside the
		/// sized array.
		/// </summary>
		static unsafe void strcpy(byte[] d, byte* s){
			for(int i = 0; ; i++){
				d[i] = s[i];
				if(s[i] == 0) return;
			}
		}

		/// <summary>
		/// For byte data, len counts both bytes and elements, so exactly len elements are copied.
		/// </summary>
		static unsafe void memcpy(byte* d, byte[] s, int len){for(int i = 0; i < len; i++){d[i] = s[i];}}
		/// <summary>
		/// For wider element types, len is still a byte count and is divided by the element size,
		/// dropping any remainder. A len of 10 copies 5 shorts here, but only 2 ints (10/4) in the
		/// int overload and 1 long (10/8) in the long overload.
		/// </summary>
		static unsafe void memcpy(short* d, short[] s, int len){for(int i = 0; i < len/2; i++){d[i] = s[i];}}
		static unsafe void memcpy(ushort* d, ushort[] s, int len){for(int i = 0; i < len/2; i++){d[i] = s[i];}}
		static unsafe void memcpy(int* d, int[] s, int len){for(int i = 0; i < len/4; i++){d[i] = s[i];}}
		static unsafe void memcpy(uint* d, uint[] s, int len){for(int i = 0; i < len/4; i++){d[i] = s[i];}}
		static unsafe void memcpy(long* d, long[] s, int len){for(int i = 0; i < len/8; i++){d[i] = s[i];}}
		static unsafe void memcpy(ulong* d, ulong[] s, int len){for(int i = 0; i < len/8; i++){d[i] = s[i];}}
		static unsafe void memcpy(float* d, float[] s, int len){for(int i = 0; i < len/4; i++){d[i] = s[i];}}
		static unsafe void memcpy(double* d, double[] s, int len){for(int i = 0; i < len/8; i++){d[i] = s[i];}}

		/// <summary>
		/// The reverse-direction overloads read native memory into managed arrays under the same
		/// byte-count rule, with len/2, len/4 or len/8 elements for the wider types.
		/// </summary>
		static unsafe void memcpy(byte[] d, byte* s, int len){for(int i = 0; i < len; i++){d[i] = s[i];}}
		static unsafe void memcpy(short[] d, short* s, int len){for(int i = 0; i < len/2; i++){d[i] = s[i];}}
		static unsafe void memcpy(ushort[] d, ushort* s, int len){for(int i = 0; i < len/2; i++){d[i] = s[i];}}
		static unsafe void memcpy(int[] d, int* s, int len){for(int i = 0; i < len/4; i++){d[i] = s[i];}}
		static unsafe void memcpy(uint[] d, uint* s, int len){for(int i = 0; i < len/4; i++){d[i] = s[i];}}
		static unsafe void memcpy(long[] d, long* s, int len){for(int i = 0; i < len/8; i++){d[i] = s[i];}}
		static unsafe void memcpy(ulong[] d, ulong* s, int len){for(int i = 0; i < len/8; i++){d[i] = s[i];}}
		static unsafe void memcpy(float[] d, float* s, int len){for(int i = 0; i < len/4; i++){d[i] = s[i];}}
		static unsafe void memcpy(double[] d, double* s, int len){for(int i = 0; i < len/8; i++){d[i] = s[i];}}

		// I/O Communication
		public static int _TDCSSCommOpen(int mode, string ini, string nsec)
		{
			// Both names are converted to NUL-terminated Shift_JIS, and the six remaining native
			// parameters are fixed at 0, so callers of this wrapper cannot set them.
			return _TDSCommOpen(mode, TDS.GetBytes(ini), TDS.GetBytes(nsec), 0, 0, 0, 0, 0, 0);
		}
		// Compatibility
		public static int _CommOpen(int mode, string ini, string nsec){ return TDS._TDCSSCommOpen(mode, ini, nsec); }

		/// <summary>
		/// Returns the native code unchanged. This layer keeps no record of open descriptors, so
		/// pairing each open with a close is the caller's job.
		/// </summary>
		public static int _TDCSSCommClose(int fd, int mode){ return _TDSCommClose(fd, mode); }
		// Compatibility
		public static int _CommClose(int fd, int mode){ return TDS._TDCSSCommClose(fd, mode); }

		/// <summary>
		/// The ref on msg and hd does not let the native side replace the arrays. It fills the
		/// arrays the caller already allocated, so both must exist before the call.
		/// </summary>
		public static int _TDCSSCommRecv(int fd, int mode, out int devid, out int sf, out uint xid, ref byte[] msg, int len, ref byte[] hd)
		{
			// The native result code is returned as is, with no checks or translation here.
			return _TDSCommRecv(fd, mode, out devid, out sf, out xid, msg, len, hd);
		}
		// Compatibility
		public static int _CommRecv(int fd, int mode, out int devid, out int sf, out uint xid, ref byte[] msg, int len, ref byte[] hd)
		{
			// Compatibility forwarders like this one add no behavior. They pass msg and hd by ref
			// so the same arrays reach the native call.
			return TDS._TDCSSCommRecv(fd, mode, out devid, out sf, out xid, ref msg, len, ref hd);
		}

		/// <summary>
		/// hd is taken by ref, but only its contents travel to native code, so the caller's array
		/// reference is left as it was.
		/// </summary>
		public static int _TDCSSCommSend(int fd, int mode, int devid, int sf, uint xid, byte[] msg, int len, ref byte[] hd)
		{
			return _TDSCommSend(fd, mode, devid, sf, xid, msg, len, hd);
		}
		// Compatibility
		public static int _CommSend(int fd, int mode, int devid, int sf, uint xid, byte[] msg, int len, ref byte[] hd)
		{
			return TDS._TDCSSCommSend(fd, mode, devid, sf, xid, msg, len, ref hd);
		}

		public static int _TDCSSCommSendError(int fd, int mode, int devid, int sf, byte[] rhd)
		{
			// shd and sdt are passed as 0, so this wrapper exposes only the device, the sf value
			// and the received header.
			return _TDSCommSendError(fd, mode, devid, sf, rhd, 0, 0);
		}
		// Compatibility
		public static int _CommSendError(int fd, int mode, int devid, int sf, byte[] rhd){ return TDS._TDCSSCommSendError(fd, mode, devid, sf, rhd); }

		// Compatibility
		public static int _CommUserComment(int fd, int mode, string comm)
		{
			return _TDCSSCommUserComment(fd, mode, comm);
		}

		/// <summary>
		/// Returns the native status code unchanged; fd is not validated here.
		/// </summary>
		public static int _TDCSSCommStatus(int fd, int mode){ return _TDSCommStatus(fd, mode); }
		// Compatibility
		public static int _CommStatus(int fd, int mode){ return TDS._TDCSSCommStatus(fd, mode); }

		// Message Interface
		public static int _TDCSSMssgInit(int mode, ref byte[] msg, int xlen, int fds)
		{
			// xlen is passed separately and is not compared with msg.Length here, so the caller
			// must keep the two consistent.
			return _TDSMssgInit(mode, msg, xlen, fds);
		}
		// Compatibility
		public static int _MssgInit(int mode, ref byte[] msg, int xlen, int fds)
		{
			return TDS._TDCSSMssgInit(mode, ref msg, xlen, fds);
		}

		/// <summary>
		/// msg is taken by ref but passed by value to native code. Only the array's contents can
		/// change, never which array the caller holds.
		/// </summary>
		public static int _TDCSSMssgEnd(int md, int mode, ref byte[] msg){ return _TDSMssgEnd(md, mode, msg);}
		// Compatibility
		public static int _MssgEnd(int md, int mode, ref byte[] msg){ return TDS._TDCSSMssgEnd(md, mode, ref msg);}

		/// <summary>
		/// item is an untyped pointer, so form and nop alone tell the native side how much to read.
		/// The caller must keep that memory pinned or unmanaged until the call returns.
		/// </summary>
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, void* item)
		{
			return _TDSMssgBuild(md, mode, smsg, form, nop, item);
		}
		// Compatibility
		public static unsafe int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, void* item)
		{
			// Forwards the raw pointer unchanged; no pinning or copying happens in the forwarder.
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		/// <summary>
		/// The string and typed-array overloads are chosen at compile time from the static type of
		/// item, and each forwards to the _TDCSSMssgBuild overload taking that same type.
		/// </summary>
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, string item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, byte[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, short[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, ushort[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, int[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, uint[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, long[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, ulong[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, float[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, double[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}

		/// <summary>
		/// str becomes a NUL-terminated Shift_JIS array. smsg reaches native code as its contents,
		/// so the call can extend the message in place.
		/// </summary>
		public static int _TDCSSMssgBuildL(int md, int mode, ref byte[] smsg, string str)
		{
			return _TDSMssgBuildL(md, mode, smsg, TDS.GetBytes(str));
		}
		// Compatibility
		public static int _MssgBuildL(int md, int mode, ref byte[] smsg, string str)
		{
			return TDS._TDCSSMssgBuildL(md, mode, ref smsg, str);
		}

		public static int _TDCSSMssgFind(int mode, byte[] msg, int xlen, int fds, byte[] hd, out string mname)
		{
			// The message name is read into a fixed 64-byte buffer. mname starts as "" so callers
			// get a defined value even when the find fails.
			byte[] stk = new byte[64]; int rtn = -1;
			mname = "";
			// Only a positive result counts as a find here. Zero or a negative code leaves mname
			// empty, and that code is still returned to the caller.
			if((rtn = _TDSMssgFind(mode, msg, xlen, fds, hd, stk)) > 0)
				mname = TDS.GetString(stk);
			return rtn;		
		}
		// Compatibility
		public static int _MssgFind(int mode, byte[] msg, int xlen, int fds, byte[] hd, out string mname)
		{
			return TDS._TDCSSMssgFind(mode, msg, xlen, fds, hd, out mname);
		}

		/// <summary>
		/// Exit takes msg by value, while End takes it by ref. Both hand native code the same array
		/// contents.
		/// </summary>
		public static int _TDCSSMssgExit(int md, int mode, byte[] msg){ return _TDSMssgExit(md, mode, msg);}
		// Compatibility
		public static int _MssgExit(int md, int mode, byte[] msg){ return TDS._TDCSSMssgExit(md, mode, msg);}

		public static unsafe int _TDCSSMssgNext(int md, int mode, byte[] smsg, out int sform, out int sz, out int snop, void* item, int xlen, out string sitem)
		{
			sitem = ""; int r, i; byte[] s;
			// Unlike the Find wrappers, success here is a result of exactly 0. Any other code
			// skips the string conversion and leaves sitem empty, though the out values are
			// whatever the native call produced.
			if((r = _TDSMssgNext(md, mode, smsg, out sform, out sz, out snop, item, xlen)) == 0){
				// For form codes 16, 17 and 18 the item bytes are also returned as a decoded
				// string in sitem. Other forms leave the data only in item.
				if(sform == 16 || sform == 17 || sform == 18){
					// The item's byte length is size times count, clamped so the terminator fits
					// inside an xlen-byte buffer. With sz 1 and snop 5 and xlen 64, i is 5. With
					// sz 1 and snop 100, i is 63, so the text is cut to 63 bytes. The 0 is then
					// written at index i of the caller's own buffer, so item itself is modified.
					if((i = sz * snop) >= xlen){ i = xlen - 1; }
					((byte*)item)[i] = 0;
					// s is sized i+1, so strcpy, which stops at the first 0, stays inside it. It
					// copies either up to an earlier 0 within the data or up to the one just
					// written.
					s = new byte[i+1]; TDS.strcpy(s, (byte*)item);
					// Only the bytes before the first 0 are decoded as Shift_JIS.
					sitem = TDS.GetString(s);
				}
			}
			return r;
		}
		// Compatibility
		public static unsafe int _MssgNext(int md, int mode, byte[] smsg, out int sform, out int sz, out int snop, void* item, int xlen, out string sitem)
		{
			// Forwards every out parameter, so sitem and the form details reach the caller exactly
			// as _TDCSSMssgNext set them.
			return TDS._TDCSSMssgNext(md, mode, smsg, out sform, out sz, out snop, item, xlen, out sitem);
		}

		public static int _TDCSSMssgNextL(int md, int mode, byte[] smsg, out int sform, out int snop, out string str)
		{
			// A fresh 1024-byte buffer is allocated on each call, and that same size is passed as
			// xlen. The native side is therefore told the capacity the array really has.
			byte[] stk = new byte[1024]; int rtn = -1;
			sform = 0; snop = 0; str = "";
			// Here a result of 0 or more counts as success, so str is decoded even when the native
			// call returns 0. A negative code leaves str empty.
			if((rtn = _TDSMssgNextL(md, mode, smsg, out sform, out snop, stk, 1024)) >= 0){
				str = TDS.GetString(stk);
			}
			return rtn;		
		}
		// Compatibility
		public static int _MssgNextL(int md, int mode, byte[] smsg, out int sform, out int snop, out string str)
		{
			return TDS._TDCSSMssgNextL(md, mode, smsg, out sform, out snop, out str);
		}

		// Message Interface with Member
		public static int _TDCSSMDMssgInitialize(int mode, int fds, string path)
		{
			// path is converted to Shift_JIS, and the native result goes back unexamined. The md
			// values the wrappers below take are likewise passed through unchanged.
			return _TDSMDMssgInitialize(mode, fds, TDS.GetBytes(path));
		}
		// Compatibility
		public static int _MDMssgInitialize(int mode, int fds, string path)
		{
			return TDS._TDCSSMDMssgInitialize(mode, fds, path);
		}

		public static int _TDCSSMDMssgTerminate(int md, int mode){ return _TDSMDMssgTerminate(md, mode); }
		// Compatibility
		public static int _MDMssgTerminate(int md, int mode){ return TDS._TDCSSMDMssgTerminate(md, mode); }

		public static void _TDCSSMDMssgTableDump(int md, int mode){
			// The third native argument is fixed at 0, so the dump target cannot be chosen from
			// C#.
			_TDSMDMssgTableDump(md, mode, 0);
		}
		// Compatibility
		public static void _MDMssgTableDump(int md, int mode){
			TDS._TDCSSMDMssgTableDump(md, mode);
		}

		public static int _TDCSSMDMssgInit(int md, int mode, ref byte[] msg, int xlen, string mname)
		{
			// msg is filled in place by the native call; mname is encoded into a new array on each
			// call.
			return _TDSMDMssgInit(md, mode, msg, xlen, TDS.GetBytes(mname));
		}
		// Compatibility
		public static int _MDMssgInit(int md, int mode, ref byte[] msg, int xlen, string mname)
		{ 
			return TDS._TDCSSMDMssgInit(md, mode, ref msg, xlen, mname);
		}

		public static int _TDCSSMDMssgEnd(int md, int mode, ref byte[] msg){ return _TDSMDMssgEnd(md, mode, msg); }
		// Compatibility
		public static int _MDMssgEnd(int md, int mode, ref byte[] msg){ return TDS._TDCSSMDMssgEnd(md, mode, ref msg); }

		/// <summary>
		/// noi and item follow the same pointer contract as _TDCSSMssgBuild, but the item is named
		/// by iname instead of being described by a form code.
		/// </summary>
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, void* item)
		{
			return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, item);
		}
		// Compatibility
		public static unsafe int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, void* item)
		{ 
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		/// <summary>
		/// Typed overloads dispatch by the static type of item to the _TDCSSMDMssgBuild overload
		/// for that type.
		/// </summary>
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, string item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, byte[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, short[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ushort[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, int[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, uint[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, long[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ulong[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, float[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _MDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, double[] item)
		{
			return TDS._TDCSSMDMssgBuild(md, mode, ref msg, iname, noi, item);
		}

		public static int _TDCSSMDMssgFind(int md, int mode, byte[] msg, int len, int sf, out string mname)
		{
			// Follows the _TDCSSMssgFind pattern: a 64-byte name buffer, with mname left empty
			// unless the native result is positive.
			byte[] stk = new byte[64]; int rtn = -1;
			mname = "";
			if((rtn = _TDSMDMssgFind(md, mode, msg, len, sf, stk)) > 0)
				mname = TDS.GetString(stk);
			return rtn;		
		}
		// Compatibility
		public static int _MDMssgFind(int md, int mode, byte[] msg, int len, int sf, out string mname)
		{ 
			return TDS._TDCSSMDMssgFind(md, mode, msg, len, sf, out mname);
		}

		/// <summary>
		/// Passes msg by value and returns the native code unchanged.
		/// </summary>
		public static int _TDCSSMDMssgExit(int md, int mode, byte[] msg){ return _TDSMDMssgExit(md, mode, msg);}
		// Compatibility
		public static int _MDMssgExit(int md, int mode, byte[] msg){ return TDS._TDCSSMDMssgExit(md, mode, msg); }

		/// <summary>
		/// Passes item exactly as given. The typed overloads below pin managed arrays and then call
		/// this same native function.
		/// </summary>
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, void* item)
		{
			return _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, item);
		}

		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, out string item)
		{
			// The scratch buffer has Math.Max(1024, smsg.Length + 1) bytes. A 500-byte message
			// gets 1024 bytes and a 3000-byte message gets 3001, always one byte more than the
			// message itself.
			byte[] buff = new byte[System.Math.Max(1024, smsg.Length + 1)]; int r; item = ""; 
			// fixed pins buff so the native call can write through ptr without the garbage
			// collector moving the array during the call.
			fixed(byte* ptr = buff){
				// A positive result is the success test for this overload. On zero or a negative
				// result item stays empty, while r is still returned.
				if((r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr)) > 0){
					item = TDS.GetString(buff);
				}
			}
			return r;
		}

		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref byte[] item)
		{
			int r = -1;
			// Pins the caller's array so the native call writes into it directly. A null or empty
			// item reaches native code as a null pointer, since fixed yields null in both cases.
			fixed(byte* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref short[] item)
		{
			int r = -1;
			// The typed overloads differ from the byte one only in element type. not is passed
			// straight through, and the pointer carries no length for the native side.
			fixed(short* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ushort[] item)
		{
			int r = -1;
			fixed(ushort* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref int[] item)
		{
			int r = -1;
			fixed(int* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref uint[] item)
		{
			int r = -1;
			fixed(uint* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref long[] item)
		{
			int r = -1;
			fixed(long* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ulong[] item)
		{
			int r = -1;
			fixed(ulong* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref float[] item)
		{
			int r = -1;
			fixed(float* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSMDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref double[] item)
		{
			int r = -1;
			fixed(double* ptr = item){
				r = _TDSMDMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		// Compatibility
		public static unsafe int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, void* item)
		{
			// Compatibility overloads forward to the _TDCSSMDMssgNext overload of the same shape,
			// keeping ref and out so results reach the caller's variables.
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, out string item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, out item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref byte[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref short[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ushort[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref int[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref uint[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref long[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ulong[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref float[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _MDMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref double[] item)
		{
			return TDS._TDCSSMDMssgNext(md, mode, smsg, iname, not, ref item);
		}

		public static int _TDCSSMDMssgAutoRes(int md, int mode, byte[] rhd, ref byte[] msg, int rlen, int xlen, out string rname, out string sname, out int sf)
		{
			// Two 64-byte buffers collect rname and sname. sf and both names are preset so they
			// hold defined values if the native call fails.
			byte[] stk = new byte[64], btk = new byte[64]; int rtn = -1;
			sf = 0; rname = ""; sname = "";
			// A result of 0 or more counts as success, and then both names are decoded up to their
			// first 0. A negative code leaves them empty, while sf is whatever the out pointer
			// received.
			if((rtn = _TDSMDMssgAutoRes(md, mode, rhd, msg, rlen, xlen, stk, btk, out sf)) >= 0){
				rname = TDS.GetString(stk); sname = TDS.GetString(btk);
			}
			return rtn;
		}
		// Compatibility
		public static int _MDMssgAutoRes(int md, int mode, byte[] rhd, ref byte[] msg, int rlen, int xlen, out string rname, out string sname, out int sf)
		{
			// msg stays a ref so the caller's array is the one the native call fills.
			return TDS._TDCSSMDMssgAutoRes(md, mode, rhd, ref msg, rlen, xlen, out rname, out sname, out sf);
		}

		// Savelog Interface with Member
		public static int _TDCSSSMMssgInitialize(int mode, int fds, string path)
		{
			// SM wrappers repeat the MD pattern against the _TDSSM entry points, with the same
			// Shift_JIS encoding, buffer sizes and success tests.
			return _TDSSMMssgInitialize(mode, fds, TDS.GetBytes(path));
		}
		// Compatibility
		public static int _SMMssgInitialize(int mode, int fds, string path){ return TDS._TDCSSSMMssgInitialize(mode, fds, path); }

		public static int _TDCSSSMMssgTerminate(int md, int mode){ return _TDSSMMssgTerminate(md, mode); }
		// Compatibility
		public static int _SMMssgTerminate(int md, int mode){ return TDS._TDCSSSMMssgTerminate(md, mode); }

		public static void _TDCSSSMMssgTableDump(int md, int mode){
			// As with the MD dump, the third argument is passed as 0.
			_TDSSMMssgTableDump(md, mode, 0);
		}
		// Compatibility
		public static void _SMMssgTableDump(int md, int mode){
			TDS._TDCSSSMMssgTableDump(md, mode);
		}

		public static int _TDCSSSMMssgInit(int md, int mode, ref byte[] msg, int xlen, string mname)
		{
			return _TDSSMMssgInit(md, mode, msg, xlen, TDS.GetBytes(mname));
		}
		// Compatibility
		public static int _SMMssgInit(int md, int mode, ref byte[] msg, int xlen, string mname)
		{
			return TDS._TDCSSSMMssgInit(md, mode, ref msg, xlen, mname);
		}

		public static int _TDCSSSMMssgEnd(int md, int mode, ref byte[] msg){ return _TDSSMMssgEnd(md, mode, msg); }
		// Compatibility
		public static int _SMMssgEnd(int md, int mode, ref byte[] msg){ return TDS._TDCSSSMMssgEnd(md, mode, ref msg); }

		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, void* item)
		{
			// iname is encoded per call; item is forwarded untouched and stays owned by the
			// caller.
			return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, item);
		}
		// Compatibility
		public static unsafe int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, void* item)
		{ 
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		/// <summary>
		/// Typed SM overloads dispatch by the static type of item to the matching _TDCSSSMMssgBuild
		/// overload.
		/// </summary>
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, string item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, byte[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, short[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ushort[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, int[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, uint[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, long[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ulong[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, float[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _SMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, double[] item)
		{
			return TDS._TDCSSSMMssgBuild(md, mode, ref msg, iname, noi, item);
		}

		public static int _TDCSSSMMssgFind(int md, int mode, byte[] msg, int len, int sf, out string mname)
		{
			byte[] stk = new byte[64]; int rtn = -1;
			mname = "";
			// Only a positive result decodes the 64-byte name buffer, as in the other Find
			// wrappers.
			if((rtn = _TDSSMMssgFind(md, mode, msg, len, sf, stk)) > 0)
				mname = TDS.GetString(stk);
			return rtn;		
		}
		// Compatibility
		public static int _SMMssgFind(int md, int mode, byte[] msg, int len, int sf, out string mname)
		{ 
			return TDS._TDCSSSMMssgFind(md, mode, msg, len, sf, out mname);
		}

		/// <summary>
		/// Exit passes msg by value and returns the raw native code.
		/// </summary>
		public static int _TDCSSSMMssgExit(int md, int mode, byte[] msg){ return _TDSSMMssgExit(md, mode, msg);}
		// Compatibility
		public static int _SMMssgExit(int md, int mode, byte[] msg){ return TDS._TDCSSSMMssgExit(md, mode, msg); }

		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, void* item)
		{
			return _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, item);
		}

		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, out string item)
		{
			// Uses the same sizing rule as the MD string overload: Math.Max(1024, smsg.Length + 1)
			// bytes.
			byte[] buff = new byte[System.Math.Max(1024, smsg.Length + 1)]; int r; item = ""; 
			fixed(byte* ptr = buff){
				// Only a positive native result triggers decoding, and decoding stops at the first
				// 0.
				if((r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr)) > 0){
					item = TDS.GetString(buff);
				}
			}
			return r;
		}

		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref byte[] item)
		{
			int r = -1;
			// Writes straight into the pinned caller array. A null or empty array reaches native
			// code as a null pointer.
			fixed(byte* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref short[] item)
		{
			int r = -1;
			fixed(short* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ushort[] item)
		{
			int r = -1;
			fixed(ushort* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref int[] item)
		{
			int r = -1;
			fixed(int* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref uint[] item)
		{
			int r = -1;
			fixed(uint* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref long[] item)
		{
			int r = -1;
			fixed(long* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ulong[] item)
		{
			int r = -1;
			fixed(ulong* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref float[] item)
		{
			int r = -1;
			fixed(float* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSSMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref double[] item)
		{
			int r = -1;
			fixed(double* ptr = item){
				r = _TDSSMMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		// Compatibility
		public static unsafe int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, void* item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, out string item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, out item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref byte[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref short[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ushort[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref int[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref uint[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref long[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ulong[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref float[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _SMMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref double[] item)
		{
			return TDS._TDCSSSMMssgNext(md, mode, smsg, iname, not, ref item);
		}

		public static int _TDCSSSMMssgAutoRes(int md, int mode, byte[] rhd, ref byte[] msg, int rlen, int xlen, out string rname, out string sname, out int sf)
		{
			byte[] stk = new byte[64], btk = new byte[64]; int rtn = -1;
			sf = 0; rname = ""; sname = "";
			// Success here is 0 or more, matching the MD AutoRes wrapper rather than the Find
			// wrappers, which need a positive result.
			if((rtn = _TDSSMMssgAutoRes(md, mode, rhd, msg, rlen, xlen, stk, btk, out sf)) >= 0){
				rname = TDS.GetString(stk); sname = TDS.GetString(btk);
			}
			return rtn;
		}
		// Compatibility
		public static int _SMMssgAutoRes(int md, int mode, byte[] rhd, ref byte[] msg, int rlen, int xlen, out string rname, out string sname, out int sf)
		{
			return TDS._TDCSSSMMssgAutoRes(md, mode, rhd, ref msg, rlen, xlen, out rname, out sname, out sf);
		}

		// Protocol Interface with Member
		public static int _TDCSSTSMssgInit(int md, int mode, ref byte[] msg, int xlen, string mname)
		{
			// TS wrappers follow the MD layout against the _TDSTS entry points, and mname is
			// encoded to Shift_JIS on each call.
			return _TDSTSMssgInit(md, mode, msg, xlen, TDS.GetBytes(mname));
		}
		// Compatibility
		public static int _TSMssgInit(int md, int mode, ref byte[] msg, int xlen, string mname){ return TDS._TDCSSTSMssgInit(md, mode, ref msg, xlen, mname);}

		public static int _TDCSSTSMssgEnd(int md, int mode, ref byte[] msg){ return _TDSTSMssgEnd(md, mode, msg); }
		// Compatibility
		public static int _TSMssgEnd(int md, int mode, ref byte[] msg){ return TDS._TDCSSTSMssgEnd(md, mode, ref msg); }

		public static void _TDCSSTSMssgTableDump(int md, int mode){
			// The dump target is fixed at 0, as in the other families.
			_TDSTSMssgTableDump(md, mode, 0);
		}
		// Compatibility
		public static void _TSMssgTableDump(int md, int mode){
			TDS._TDCSSTSMssgTableDump(md, mode);
		}

		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, void* item)
		{
			// item is forwarded untouched, so the caller must keep it valid through the call.
			return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, item);
		}
		// Compatibility
		public static unsafe int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, void* item)
		{ 
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, string item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, byte[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, short[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ushort[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, int[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, uint[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, long[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ulong[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, float[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}
		public static int _TSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, double[] item)
		{
			return TDS._TDCSSTSMssgBuild(md, mode, ref msg, iname, noi, item);
		}

		public static int _TDCSSTSMssgFind(int md, int mode, byte[] msg, int len, int sf, out string mname)
		{
			byte[] stk = new byte[64]; int rtn = -1;
			mname = "";
			// Only a positive result decodes the name; other results leave mname empty.
			if((rtn = _TDSTSMssgFind(md, mode, msg, len, sf, stk)) > 0)
				mname = TDS.GetString(stk);
			return rtn;		
		}
		// Compatibility
		public static int _TSMssgFind(int md, int mode, byte[] msg, int len, int sf, out string mname)
		{ 
			return TDS._TDCSSTSMssgFind(md, mode, msg, len, sf, out mname);
		}

		/// <summary>
		/// Exit passes msg by value and returns the raw native code.
		/// </summary>
		public static int _TDCSSTSMssgExit(int md, int mode, byte[] msg){ return _TDSTSMssgExit(md, mode, msg);}
		// Compatibility
		public static int _TSMssgExit(int md, int mode, byte[] msg){ return TDS._TDCSSTSMssgExit(md, mode, msg); }

		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, void* item)
		{
			return _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, item);
		}

		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, out string item)
		{
			// The scratch buffer is sized as in the MD and SM string overloads.
			byte[] buff = new byte[System.Math.Max(1024, smsg.Length + 1)]; int r; item = ""; 
			fixed(byte* ptr = buff){
				// Decodes only when the native call returns a positive value.
				if((r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr)) > 0){
					item = TDS.GetString(buff);
				}
			}
			return r;
		}

		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref byte[] item)
		{
			int r = -1;
			fixed(byte* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref short[] item)
		{
			int r = -1;
			fixed(short* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ushort[] item)
		{
			int r = -1;
			fixed(ushort* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref int[] item)
		{
			int r = -1;
			// The array is pinned only for this call. Once fixed ends the array may move, so the
			// native side must not keep ptr after returning.
			fixed(int* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref uint[] item)
		{
			int r = -1;
			fixed(uint* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref long[] item)
		{
			int r = -1;
			fixed(long* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ulong[] item)
		{
			int r = -1;
			fixed(ulong* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref float[] item)
		{
			int r = -1;
			fixed(float* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		public static unsafe int _TDCSSTSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref double[] item)
		{
			int r = -1;
			fixed(double* ptr = item){
				r = _TDSTSMssgNext(md, mode, smsg, TDS.GetBytes(iname), not, ptr);
			}
			return r;
		}
		// Compatibility
		public static unsafe int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, void* item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, out string item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, out item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref byte[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref short[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ushort[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref int[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref uint[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref long[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref ulong[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref float[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}
		public static int _TSMssgNext(int md, int mode, byte[] smsg, string iname, int not, ref double[] item)
		{
			return TDS._TDCSSTSMssgNext(md, mode, smsg, iname, not, ref item);
		}

		public static int _TDCSSTSMssgAutoRes(int md, int mode, byte[] rhd, ref byte[] msg, int rlen, int xlen, out string rname, out string sname, out int sf)
		{
			byte[] stk = new byte[64], btk = new byte[64]; int rtn = -1;
			sf = 0; rname = ""; sname = "";
			// A result of 0 or more means success, and the names are decoded from their 64-byte
			// buffers up to the first 0.
			if((rtn = _TDSTSMssgAutoRes(md, mode, rhd, msg, rlen, xlen, stk, btk, out sf)) >= 0){
				rname = TDS.GetString(stk); sname = TDS.GetString(btk);
			}
			return rtn;
		}
		// Compatibility
		public static int _TSMssgAutoRes(int md, int mode, byte[] rhd, ref byte[] msg, int rlen, int xlen, out string rname, out string sname, out int sf)
		{
			return TDS._TDCSSTSMssgAutoRes(md, mode, rhd, ref msg, rlen, xlen, out rname, out sname, out sf);
		}

		// Communication
		public static int _TDCSSUDrvOpen(int mode, string ini, string nsec, int mask)
		{
			// Only one extra argument, mask, reaches the native open. ini and nsec are encoded
			// exactly as in the Comm open.
			return _TDSUDrvOpen(mode, TDS.GetBytes(ini), TDS.GetBytes(nsec), mask);
		}
		// Compatibility
		public static int _UDrvOpen(int mode, string ini, string nsec, int mask)
		{
			return TDS._TDCSSUDrvOpen(mode, ini, nsec, mask);
		}

		/// <summary>
		/// Returns the native code unchanged; fd is not tracked by this class.
		/// </summary>
		public static int _TDCSSUDrvClose(int fd, int mode){ return _TDSUDrvClose(fd, mode); }
		// Compatibility
		public static int _UDrvClose(int fd, int mode){ return TDS._TDCSSUDrvClose(fd, mode); }

		public static int _TDCSSUDrvRecv(int fd, int mode, out int devid, out int sf, out uint xid, ref byte[] msg, int len, ref byte[] hd)
		{
			// Follows the same in-place fill contract as _TDCSSCommRecv: msg and hd must be
			// allocated by the caller beforehand.
			return _TDSUDrvRecv(fd, mode, out devid, out sf, out xid, msg, len, hd);
		}
		// Compatibility
		public static int _UDrvRecv(int fd, int mode, out int devid, out int sf, out uint xid, ref byte[] msg, int len, ref byte[] hd)
		{
			return TDS._TDCSSUDrvRecv(fd, mode, out devid, out sf, out xid, ref msg, len, ref hd);
		}

		public static int _TDCSSUDrvSend(int fd, int mode, int devid, int sf, uint xid, byte[] msg, int len, ref byte[] hd)
		{
			// The caller keeps its hd reference, and only its bytes are passed to native code.
			return _TDSUDrvSend(fd, mode, devid, sf, xid, msg, len, hd);
		}
		// Compatibility
		public static int _UDrvSend(int fd, int mode, int devid, int sf, uint xid, byte[] msg, int len, ref byte[] hd)
		{
			return TDS._TDCSSUDrvSend(fd, mode, devid, sf, xid, msg, len, ref hd);
		}

		public static int _TDCSSUDrvSendError(int fd, int mode, int devid, int sf, byte[] rhd)
		{
			// shd and sdt are fixed at 0, matching _TDCSSCommSendError.
			return _TDSUDrvSendError(fd, mode, devid, sf, rhd, 0, 0);
		}
		// Compatibility
		public static int _UDrvSendError(int fd, int mode, int devid, int sf, byte[] rhd)
		{ 
			return TDS._TDCSSUDrvSendError(fd, mode, devid, sf, rhd); 
		}

		// Compatibility
		public static int _UDrvUserComment(int fd, int mode, string comm)
		{
			return _TDCSSUDrvUserComment(fd, mode, comm);
		}

		/// <summary>
		/// The status is returned as the raw native code, with no translation.
		/// </summary>
		public static int _TDCSSUDrvStatus(int fd, int mode){ return _TDSUDrvStatus(fd, mode); }
		// Compatibility
		public static int _UDrvStatus(int fd, int mode){ return TDS._TDCSSUDrvStatus(fd, mode); }
	}
}
