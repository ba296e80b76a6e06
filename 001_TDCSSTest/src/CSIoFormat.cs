/*
 * Formats text the way C's printf does. Format walks the format string once and copies plain
 * characters. For each conversion it reads flags, width, precision and length letters, then takes
 * the next argument from args in order. printf writes the result to the console, and sprintf
 * stores it in a byte buffer as ASCII with a terminating zero. Unsigned and Exp are helpers that
 * Format calls for the unsigned, hex, octal and exponent conversions.
 */
using System;
using System.Globalization;
using System.Text;

namespace TDCSSTest
{
    partial class CSIo
    {
        /***********************************************************************/
        /*          printf and sprintf as C has them (Internal function)       */
        /***********************************************************************/
        static void printf(string form, params object[] args)
        {
            // No newline is added, so any line break has to be in the format string.
            System.Console.Write(Format(form, args));
        }

        static void sprintf(byte[] buffer, string form, params object[] args)
        {
            // Characters outside ASCII become '?' in the buffer.
            byte[] b = Encoding.ASCII.GetBytes(Format(form, args));
            Buffer.BlockCopy(b, 0, buffer, 0, b.Length);
            // The buffer must hold b.Length + 1 bytes. With exactly b.Length bytes, this
            // terminator write throws IndexOutOfRangeException.
            buffer[b.Length] = 0;
        }

        /* %[-0][width|*][.precision|*][h|l|ll]{s d x o f e u}; a byte[] for %s is a zero-terminated string */
        static string Format(string form, object[] args)
        {
            StringBuilder sb = new StringBuilder();
            // a is the index of the next unused argument. '*' widths and precisions consume
            // arguments in the same sequence as the values they apply to.
            int a = 0;
            for(int i = 0; i < form.Length; i++) {
                if(form[i] != '%') { sb.Append(form[i]); continue; }
                // '%%' yields one percent sign and uses no argument.
                if(form[++i] == '%') { sb.Append('%'); continue; }
                bool left = false, zero = false;
                for(; form[i] == '-' || form[i] == '0'; i++) {
                    if(form[i] == '-') left = true; else zero = true;
                }
                int width = 0, prec = -1;
                if(form[i] == '*') { width = Convert.ToInt32(args[a++]); i++; }
                else for(; char.IsDigit(form[i]); i++) width = width * 10 + (form[i] - '0');
                // A negative '*' width means left alignment, as in C: width -8 gives left = true
                // and width 8.
                if(width < 0) { left = true; width = -width; }
                if(form[i] == '.') {
                    // prec stays -1 when no '.' is given, and '.' alone means precision 0. A
                    // negative '*' precision passes every later prec >= 0 check as if none was
                    // given.
                    prec = 0; i++;
                    if(form[i] == '*') { prec = Convert.ToInt32(args[a++]); i++; }
                    else for(; char.IsDigit(form[i]); i++) prec = prec * 10 + (form[i] - '0');
                }
                bool half = false;
                // Only the last length letter counts: 'hh' and 'lh' set half, while 'l' and 'll'
                // clear it. half matters only for %u.
                for(; form[i] == 'h' || form[i] == 'l'; i++) half = form[i] == 'h';
                object v = args[a++];
                string s;
                switch(form[i]) {
                    case 's':
                        if(v is byte[] bs) {
                            // A byte[] argument is read up to its first zero byte, or whole if it
                            // has none.
                            int n = Array.IndexOf(bs, (byte)0);
                            s = Encoding.ASCII.GetString(bs, 0, n < 0 ? bs.Length : n);
                        } else s = v.ToString();
                        if(s.IndexOf('\0') >= 0) s = s.Substring(0, s.IndexOf('\0'));
                        if(prec >= 0 && s.Length > prec) s = s.Substring(0, prec);
                        // Strings never pad with zeros, even with the '0' flag.
                        zero = false;
                        break;
                    // Convert.ToInt64 rounds a floating value to the nearest integer with ties to
                    // even, so 2.5 prints as 2.
                    case 'd': s = Convert.ToInt64(v).ToString(CultureInfo.InvariantCulture); break;
                    // %hu keeps the low 16 bits, so -1 prints as 65535. Without h, Unsigned widens
                    // at the argument's own size.
                    case 'u': s = (half ? (ushort)Convert.ToInt64(v) : Unsigned(v)).ToString(CultureInfo.InvariantCulture); break;
                    case 'x': s = Unsigned(v).ToString("x"); break;
                    case 'o': s = Convert.ToString((long)Unsigned(v), 8); break;
                    // Invariant culture keeps '.' as the decimal point whatever the machine's
                    // culture.
                    case 'f': s = Convert.ToDouble(v).ToString("F" + (prec < 0 ? 6 : prec), CultureInfo.InvariantCulture); break;
                    case 'e': s = Exp(Convert.ToDouble(v), prec < 0 ? 6 : prec); break;
                    default:  s = v.ToString(); break;
                }
                // Zero padding goes after a leading minus sign: %05d of -42 gives "-0042", while
                // %-5d gives "-42  ".
                if(s.Length < width) {
                    if(left) s = s.PadRight(width);
                    else if(zero && s.StartsWith("-")) s = "-" + s.Substring(1).PadLeft(width - 1, '0');
                    else s = s.PadLeft(width, zero ? '0' : ' ');
                }
                sb.Append(s);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Reinterprets a signed value as unsigned at its own width, as C does: (sbyte)-1 gives 255
        /// and (int)-1 gives 4294967295. Other types go through Convert.ToUInt64, which throws
        /// OverflowException on negative values.
        /// </summary>
        static ulong Unsigned(object v)
        {
            switch(v) {
                case sbyte x: return (byte)x;
                case short x: return (ushort)x;
                case int x:   return (uint)x;
                case long x:  return (ulong)x;
                default:      return Convert.ToUInt64(v);
            }
        }

        /* d.dddddde+XX, with at least two exponent digits as C prints it */
        static string Exp(double d, int prec)
        {
            // The custom format always prints the exponent sign and at least two digits. For
            // example, 1234.5678 with prec 3 gives "1.235e+03", and with prec 0 gives "1e+03".
            return d.ToString((prec > 0 ? "0." + new string('0', prec) : "0") + "e+00", CultureInfo.InvariantCulture);
        }
    }
}
