/*
 * Exposes a native messaging library to C#. Each public method converts managed arguments into
 * what a native entry point takes and returns its int result unchanged. Strings become byte arrays
 * through TDS.GetBytes, and numeric arrays are pinned with fixed and passed as a pointer to their
 * first element. The version call splits one native buffer into six strings. Methods prefixed
 * _TDCSS do the work, and each name marked Compatibility forwards to one of them with the same
 * arguments.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace TDCSL
{
	public partial class TDS
	{
		/// <summary>
		/// Entry points are resolved on first call, so a missing library or export surfaces as
		/// DllNotFoundException or EntryPointNotFoundException at that call.
		/// </summary>
		[DllImport("TDS.dll")]
		private static extern int _TDSGetVersion(byte[] inf);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommHeaderBO(int fd, int mode, byte[] hd);
		[DllImport("TDS.dll")]
		private static extern int _TDSCommSInfoGet(int fd, int mode, int sf, int[] stinf);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvHeaderBO(int fd, int mode, byte[] hd);
		[DllImport("TDS.dll")]
		private static extern int _TDSUDrvSInfoGet(int fd, int mode, int sf, int[] stinf);

		/// <summary>
		/// Runs once before any member of TDS is used and registers the code-page encodings, which
		/// .NET Core does not offer by default. After that, encodings beyond the built-in few can
		/// be obtained in this process.
		/// </summary>
		static TDS(){ Encoding.RegisterProvider(CodePagesEncodingProvider.Instance); }

		// Common
		public static int _TDCSSGetVersion(out string tvers, out string svers, out string tdate, out string sdate, out string tcomp, out string scomp)
		{
			// Six 32-byte fields sit at offsets 0, 32, 64, 96, 128 and 160, and the buffer is
			// larger than the 192 bytes they span. The native call fills it.
			byte[] inf = new byte[257];
			int rtn = _TDSGetVersion(inf);
			// Each string is read from a copy of the buffer that starts at its field offset. A
			// field therefore ends where TDS.GetString stops, not at the 32-byte slot boundary.
			tvers = TDS.GetString(inf[0..]); svers = TDS.GetString(inf[32..]); tdate = TDS.GetString(inf[64..]);
			sdate = TDS.GetString(inf[96..]); tcomp = TDS.GetString(inf[128..]); scomp = TDS.GetString(inf[160..]);
			// The native result is passed back as is; LibraryTests expect 64 here, not zero.
			return rtn;
		}
		// Compatibility
		public static int _GetVersion(out string tvers, out string svers, out string tdate, out string sdate, out string tcomp, out string scomp)
		{
			// Forwards the same out variables, so both names fill the six strings identically.
			return TDS._TDCSSGetVersion(out tvers, out svers, out tdate, out sdate, out tcomp, out scomp);
		}

		public static unsafe int _TDCSSCommUserComment(int fd, int mode, string comm)
		{
			// A two-byte stack buffer whose first byte is zero serves as an empty zero-terminated
			// string for the file argument. It lives only until this method returns, so the native
			// call must not keep the pointer.
			byte* file = stackalloc byte[2]; file[0] = 0;
			return _TDSCommSendComment(fd, mode, TDS.GetBytes(comm), file, 0);
		}

		/// <summary>
		/// A byte[] is marshalled as a reference to its contents, so changes the native call makes
		/// to hd are seen by the caller.
		/// </summary>
		public static int _TDCSSCommHeaderBO(int fd, int mode, byte[] hd){ return _TDSCommHeaderBO(fd, mode, hd); }
		// Compatibility
		public static int _CommHeaderBO(int fd, int mode, byte[] hd){ return TDS._TDCSSCommHeaderBO(fd, mode, hd); }

		/// <summary>
		/// stinf receives the native results; LinkTests pass an int[15] and read its first three
		/// entries.
		/// </summary>
		public static int _TDCSSCommSInfoGet(int fd, int mode, int sf, int[] stinf){ return _TDSCommSInfoGet(fd, mode, sf, stinf); }
		// Compatibility
		public static int _CommSInfoGet(int fd, int mode, int sf, int[] stinf){ return TDS._TDCSSCommSInfoGet(fd, mode, sf, stinf); }

		/// <summary>
		/// Matches the Comm comment call but uses the UDrv entry point, again with an empty file
		/// string and 0.
		/// </summary>
		public static unsafe int _TDCSSUDrvUserComment(int fd, int mode, string comm)
		{
			byte* file = stackalloc byte[2]; file[0] = 0;
			return _TDSUDrvSendComment(fd, mode, TDS.GetBytes(comm), file, 0);
		}

		/// <summary>
		/// LinkTests call this on a received header and then find it equal to the header the sender
		/// saw, so the call rewrites hd in place.
		/// </summary>
		public static int _TDCSSUDrvHeaderBO(int fd, int mode, byte[] hd){ return _TDSUDrvHeaderBO(fd, mode, hd); }
		// Compatibility
		public static int _UDrvHeaderBO(int fd, int mode, byte[] hd){ return TDS._TDCSSUDrvHeaderBO(fd, mode, hd); }

		public static int _TDCSSUDrvSInfoGet(int fd, int mode, int sf, int[] stinf){ return _TDSUDrvSInfoGet(fd, mode, sf, stinf); }
		// Compatibility
		public static int _UDrvSInfoGet(int fd, int mode, int sf, int[] stinf){ return TDS._TDCSSUDrvSInfoGet(fd, mode, sf, stinf); }

		/// <summary>
		/// The string is encoded on each call, and the encoded array stays pinned only while the
		/// native call runs. nop is the item count: with "MSG51" and nop 6 the item reads back as
		/// 'MSG51 ', while nop 0 takes the length from the string.
		/// </summary>
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, string item)
		{
			fixed(byte* ptr = TDS.GetBytes(item)){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		/// <summary>
		/// fixed gives a null pointer for a null or empty array, and the native call receives that
		/// null.
		/// </summary>
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, byte[] item)
		{
			fixed(byte* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		/// <summary>
		/// This sbyte[] form is the one the compatibility name _MssgBuild reaches.
		/// </summary>
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, sbyte[] item)
		{
			fixed(sbyte* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		/// <summary>
		/// The numeric forms differ only in element type. The native call gets a raw pointer with
		/// no length, so the array must hold at least as many elements as form and nop make it
		/// read.
		/// </summary>
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, short[] item)
		{
			fixed(short* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, ushort[] item)
		{
			fixed(ushort* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, int[] item)
		{
			fixed(int* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, uint[] item)
		{
			fixed(uint* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, long[] item)
		{
			fixed(long* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, ulong[] item)
		{
			fixed(ulong* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, float[] item)
		{
			fixed(float* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		/// <summary>
		/// Like every overload here, this returns the native result without checking it, and the
		/// pin ends as soon as the call returns.
		/// </summary>
		public static unsafe int _TDCSSMssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, double[] item)
		{
			fixed(double* ptr = item){
				return _TDSMssgBuild(md, mode, smsg, form, nop, ptr);
			}
		}
		// Compatibility
		public static int _MssgBuild(int md, int mode, ref byte[] smsg, int form, int nop, sbyte[] item)
		{
			return TDS._TDCSSMssgBuild(md, mode, ref smsg, form, nop, item);
		}

		/// <summary>
		/// MD builds name the item instead of giving a format code. iname is encoded on each call
		/// and noi passed through, with the item data pinned as in the _TDCSSMssgBuild family. For
		/// strings, LinkTests show noi 0 reading back padded to 20 characters and noi 2000 reading
		/// back as 2000.
		/// </summary>
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, string item)
		{
			fixed(byte* ptr = TDS.GetBytes(item)){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		/// <summary>
		/// byte[] data is pinned directly without encoding.
		/// </summary>
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, byte[] item)
		{
			fixed(byte* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, short[] item)
		{
			fixed(short* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ushort[] item)
		{
			fixed(ushort* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		/// <summary>
		/// LinkTests pass a one-element int[] with noi 1 for count items.
		/// </summary>
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, int[] item)
		{
			fixed(int* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, uint[] item)
		{
			fixed(uint* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, long[] item)
		{
			fixed(long* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ulong[] item)
		{
			fixed(ulong* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, float[] item)
		{
			fixed(float* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		/// <summary>
		/// Last of the MD family; the SM and TS families below repeat it with other native entry
		/// points.
		/// </summary>
		public static unsafe int _TDCSSMDMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, double[] item)
		{
			fixed(double* ptr = item){
				return _TDSMDMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}

		/// <summary>
		/// SM builds mirror the MD family argument for argument and differ only in the entry point
		/// called. The handle comes from _SMMssgInitialize, which LinkTests give a definition file
		/// path.
		/// </summary>
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, string item)
		{
			fixed(byte* ptr = TDS.GetBytes(item)){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, byte[] item)
		{
			fixed(byte* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, short[] item)
		{
			fixed(short* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		/// <summary>
		/// LinkTests use this form with a one-element ushort[] and noi 1.
		/// </summary>
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ushort[] item)
		{
			fixed(ushort* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, int[] item)
		{
			fixed(int* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, uint[] item)
		{
			fixed(uint* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, long[] item)
		{
			fixed(long* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ulong[] item)
		{
			fixed(ulong* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, float[] item)
		{
			fixed(float* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSSMMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, double[] item)
		{
			fixed(double* ptr = item){
				return _TDSSMMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}

		/// <summary>
		/// TS builds repeat the same conversions for a third entry point.
		/// </summary>
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, string item)
		{
			fixed(byte* ptr = TDS.GetBytes(item)){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, byte[] item)
		{
			fixed(byte* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, short[] item)
		{
			fixed(short* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ushort[] item)
		{
			fixed(ushort* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, int[] item)
		{
			fixed(int* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, uint[] item)
		{
			fixed(uint* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, long[] item)
		{
			fixed(long* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, ulong[] item)
		{
			fixed(ulong* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, float[] item)
		{
			fixed(float* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
		/// <summary>
		/// The pin ends with the fixed block, right after the native call returns.
		/// </summary>
		public static unsafe int _TDCSSTSMssgBuild(int md, int mode, ref byte[] msg, string iname, int noi, double[] item)
		{
			fixed(double* ptr = item){
				return _TDSTSMssgBuild(md, mode, msg, TDS.GetBytes(iname), noi, ptr);
			}
		}
	}
}
