/*
 * Runs an interactive SECS test console that plays either the host or the equipment side over the
 * TDS library. It builds sample messages, sends them, answers some received primaries and prints
 * the messages it sends and receives. Main turns command-line option bits and timings into static
 * settings, then Host or Equip opens the communication handle, optionally starts RecvProcThread,
 * waits for the selected state and runs a menu loop. Each Send routine builds a body either item
 * by item or from a named definition, sends it through the Comm or UDrv family chosen by FuncType,
 * and hands the result to DispData. DispData holds the Cs1 lock so the receive thread and the menu
 * thread print whole messages. The shared Break flag ends both the continuous send loop and the
 * receive thread.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Text;
using TDCSL;

namespace TDCSSTest
{
    partial class CSIo
    {
        /// <summary>
        /// Positive error numbers. Library calls report them negated, so the code compares results
        /// against -(name). For example, a result of -985 is matched by case E_T5TIMEDOUT after
        /// DispData negates it back to 985.
        /// </summary>
        const int    EBADF          =  9;     /* bad file number */
        const int    EBUSY          = 16;     /* device busy */
        const int    ENOMEM         = 12;     /* Not enough core */
        const int    ENODEV         = 19;     /* no such device */
        const int    E2BIG          =  7;     /* Arg list too long */
        /// <summary>
        /// Codes 980 to 999, plus 951, form the status range. DispData prints them as link events
        /// rather than errors, RecvProcThread turns those above 959 into a nonzero req, and the
        /// menu loops leave them out of their I/O error report.
        /// </summary>
        const int    E_NOTCONNECT   = 999;    /* TDS not connected */
        const int    E_DESELECT     = 998;    /* TDS deselected */
        const int    E_REJECT       = 997;    /* TDS rejected */
        const int    E_SEPARATE     = 996;    /* TDS separate */
        const int    E_SELECT       = 992;    /* TDS select */
        const int    E_CONNECT      = 991;    /* TDS connect */
        const int    E_RETRYOVER    = 989;    /* TDS retry over */
        const int    E_T8TIMEDOUT   = 988;    /* TDS(T8) timed out */
        const int    E_T7TIMEDOUT   = 987;    /* TDS(T7) timed out */
        const int    E_T6TIMEDOUT   = 986;    /* TDS(T6) timed out */
        const int    E_T5TIMEDOUT   = 985;    /* TDS(T5) timed out */
        const int    E_T4TIMEDOUT   = 984;    /* TDS(T4) timed out */
        const int    E_T3TIMEDOUT   = 983;    /* TDS(T3) timed out */
        const int    E_T2TIMEDOUT   = 982;    /* TDS(T2) timed out */
        const int    E_T1TIMEDOUT   = 981;    /* TDS(T1) timed out */
        const int    E_ILLBLOCK     = 980;    /* TDS illegal block */
        const int    E_NODATA       = 951;    /* No receive data */
        /// <summary>
        /// Capacity passed to _MssgNext for the item buffer bc, which DispSECSMssg allocates at the
        /// same 1024*1024 size.
        /// </summary>
        const int    XMSGSIZE       = (1024*1024); /* Maximum capacity of one SECS message */

        /// <summary>
        /// P/Invoke binding to the C runtime printf, declared Cdecl to match that function's
        /// calling convention.
        /// </summary>
        [DllImport("msvcrt", CallingConvention = CallingConvention.Cdecl)]
        public static extern int printf(string form);

        /// <summary>
        /// When nonzero, Host waits for the selected state, and Equip connects, selects and
        /// separates at the end.
        /// </summary>
        static int   SECS_MODE      = 1;
        /// <summary>
        /// Passed as the last argument of _UDrvOpen in both Host and Equip.
        /// </summary>
        static uint  UDRV_MASK      = 0x8383ffff;

        /// <summary>
        /// Defaults for the mutable settings declared further down, which start from these values
        /// and which Main may overwrite from the command line.
        /// </summary>
        static int   FUNC_TYPE      = 1;  /* 0:_TDSCommXxx 1:_TDSUDrvXxx */
        static int   HEADER_BO      = 0;  /* 0:System byte order 1:Network byte order */
        static int   MSSG_DISP_TYPE = 32;    /* 0:Print in the same format as the log file 32: Print in SML format */
        static int   MSSG_USE_NEXTL = 1;    /* 0:Not use MssgNext() 1: Use MssgNextL() when formatting SECS message */
        static int   MSSG_USE_FILE  = 0;    /*   Use MDMssgNext() to format SECS message 128: Use the message definition file */
        static int   USE_RECVTHREAD = 1;    /* 0:Receive with application thread 1:Receive with dedicated thread */
        static int   SYNC_STATUS    = 1;    /* 0:Asynchronous notification to connection status 1: Synchronize notification */
        /// <summary>
        /// Default pause in milliseconds before each pass of continuous mode.
        /// </summary>
        static int   SEND_WAIT      = 200;  /* Interval (milliseconds) for sending messages */
        /// <summary>
        /// In continuous mode, the extra SendSleep pause happens on passes whose counter is a
        /// multiple of this value. With 10 and the default 200 ms interval, a 1000 ms pause comes
        /// at most once every ten passes.
        /// </summary>
        static int   SEND_NO        = 10;
        static int   SEND_SLEEP     =   1*1000;
        /// <summary>
        /// Pause after a failed send in continuous mode, before the next attempt.
        /// </summary>
        static int   ERROR_SLEEP    =   2*1000;

        /// <summary>
        /// Parameter file name given to _CommOpen or _UDrvOpen together with the name HOST or
        /// EQUIP.
        /// </summary>
        static string PARAMFILE     = "Sample.ini";

        /// <summary>
        /// Working settings, initialised from the defaults above. Main replaces all seven flag
        /// settings together when an option word is given. argv[2] and argv[3] override SendWait
        /// and SendSleep.
        /// </summary>
        static int FuncType     = FUNC_TYPE;      /* 0:_TDSCommXxx 1:_TDSUDrvXxx */
        static int HeaderBO     = HEADER_BO;      /* 0:System byte order 1:Network byte order */
        static int MssgDispType = MSSG_DISP_TYPE; /* 0:Log file-like format output 32:SML format output*/
        static int MssgUseNextL = MSSG_USE_NEXTL; /* 0:Not use MssgNext() 1: Use MssgNextL() when formatting SECS message */
        static int MssgUseFile  = MSSG_USE_FILE;  /* Use MDMssgNext() to format SECS message 128:Using the message definition file */
        static int UseRecvThrd  = USE_RECVTHREAD; /* 0:Receive with application thread 1: Receive with dedicated thread */
        static int SyncStatus   = SYNC_STATUS;    /* 0: Asynchronous notification to connection status 1: Synchronize notification */
        static int SendWait     = SEND_WAIT;      /* Interval (milliseconds) for sending messages */
        static int SendSleep    = SEND_SLEEP;     /* Waiting Time (milliseconds) of sending messages */
        /// <summary>
        /// Handle returned by the open call, used by every Comm/UDrv call. At exit, only a positive
        /// value is closed; anything else is printed as the open error.
        /// </summary>
        static int Fd      = 0;    /* TDS Communication Object */
        /// <summary>
        /// Definition handle, created only when MssgUseFile has bit 128. It stays 0 otherwise, and
        /// exit terminates it only when positive.
        /// </summary>
        static int Md      = 0;    /* Message Definition Object */
        /// <summary>
        /// Host sets this to 0 and Equip sets it to 1. CBRecvProc reads it to pick the host or
        /// equipment form of the S1F2 reply.
        /// </summary>
        static int OType   = 0;    /* CSII Type */
                                /* 0:Host(Active) 1: Equipment(Passive) 2: Host(Passive) 3: Equipment(Active) */
        static int Break   = 0;    /* Break or not */
        /// <summary>
        /// Message counters. cnt249 and cnt250 only grow and feed the LOTID text and the S2F49 list
        /// sizes. cnt611 is the S6F11 DATAID and wraps to 0 after 65535.
        /// </summary>
        static int cnt249  = 0;
        static int cnt250  = 0;
        static int cnt611  = 0;

        /// <summary>
        /// Lock object taken by DispData, so output from the receive thread and from the menu
        /// thread is printed one message at a time.
        /// </summary>
        static object Cs1 = new object();

        /***********************************************************************/
        /*                       Message display (Internal function)           */
        /***********************************************************************/
        static unsafe void DispSECSMssg(int tp, byte[] hd, int did, int sf,
                                 uint xid, byte[] msg, int len)
        {
            // f is indexed by tp: 0 is SRES, 1 is RECV and 2 is SEND. The callers here pass 1 for
            // received and 2 for sent messages.
            string[] f = new string[] {"SRES","RECV","SEND"};
            string s, s2, s3;
            // Item output buffer for _MssgNext and byte output for _MDMssgNext. Its 1 MiB size
            // matches XMSGSIZE, the capacity reported to _MssgNext. It is allocated again on every
            // call.
            byte[]   bc = new byte[1024*1024];

            // Each typed array below holds exactly 256 bytes, for example 64 ints or 32 longs.
            // That matches the 256-byte cap on the copy size m, so Buffer.BlockCopy stays within
            // them.
            sbyte[]  sbc   = new sbyte [1024/4];
            short[]  sic   = new short [1024/8];
            int[]    sec   = new int   [1024/16];
            long[]   slc   = new long  [1024/32];

            byte[]   ubc   = new byte  [1024/4];
            ushort[] uic   = new ushort[1024/8];
            uint[]   uec   = new uint  [1024/16];
            ulong[]  ulc   = new ulong [1024/32];
            float[]  flc   = new float [1024/16];
            double[] dlc   = new double[1024/32];

            string  s4, s5, s6;
            byte[] bin, bout, bx;
            int bx0;

            int co, rc, wno, dic;
            int bn, al, m, v, sz, bi, nn, bo, i;

            // Scratch byte buffers for sprintf output: bin holds the device ID text, bx the SxFy
            // text, and bout the definition item names.
            bin  = new byte[16];
            bout = new byte[16];
            bx   = new byte[16];

            bx0  = 0;
            co = rc = wno = 0;
        /* Format flags and accumulators */
            al = MssgUseFile|MssgDispType;
        /* Make a device ID and a stream/function display */
            s2 = " ";
            // Bit 15 of the device ID is shown as R. A negative did, such as the -1 used for
            // primary sends, also has that bit set, so it shows R as well.
            if((did&0x8000)!=0) s2 = "R";
            s3 = " ";
            // Bit 15 of the stream/function word is shown as the W flag.
            if((sf&0x8000)!=0) s3 = "W";
            // Negative device IDs print in decimal; others print as four hex digits.
            if(did<0) sprintf(bin,"%6d", did);
            else      sprintf(bin,"0x%04x", did);
            // The stream comes from bits 8 to 14 and the function from the low byte. For 0x8115,
            // (0x8115&0x7f00)>>8 = 1 and 0x8115&0xff = 0x15 = 21, giving S1F21.
            sprintf(bx, "S%dF%d", (sf&0x7f00)>>8, sf&0xff);
        /* Header display */
            printf("[%s]  Dev=%-6s  %-8s  %s%s  XId=0x%04x.%04x  Len=%4d  Head=0x%02x,%02x,%02x,%02x,%02x,%02x,%02x,%02x,%02x,%02x\n",
                f[tp], bin, bx, s2, s3,
                (xid>>16)&0xffff, (xid)&0xffff, len,
                hd[0],hd[1],hd[2],hd[3],hd[4],hd[5],hd[6],hd[7],hd[8],hd[9]);
        /* If message length is 1 or more, message format display */
            bo = 0;
            // bo and al are option words for the formatter. Bit 128 of MssgUseFile becomes 0x8000
            // in bo. al starts as MssgUseFile|MssgDispType, which is 0|32 = 32 with the defaults.
            // Both then get 0x3000 for received messages and 0x2000 for the others.
            if((MssgUseFile&128)!=0) bo = 0x8000;
            // A zero-length message prints only the header line. That covers empty bodies and the
            // error cases where DispData forced len to 0.
            if(len>0) {
            /* Use MssgFind() to decompose the SECS message and display the log file-like format */
                if(tp==1) {
                    al |= 0x3000;
                    bo |= 0x3000;
                } else {
                    al |= 0x2000;
                    bo |= 0x2000;
                }
                // _MssgFind opens a parse handle on the body. A positive handle starts the item
                // walk and is released by _MssgExit afterwards. Zero or below skips this walk but
                // does not block the definition-file display further down.
                co=TDS._MssgFind(bo, msg, len, Fd, hd, out s4);
                if(co>0) {
                    // Any non-empty text returned by the find call is printed in brackets before
                    // the items.
                    if(s4!="") printf("[%s]\n",s4);
                    // bx0 remembers the previous item's nesting level, so closing brackets can be
                    // printed when the level drops.
                    bx0 = 0;
                    /* Format using MssgNextL() */
                    for(;;) {
                        // Raw path: the item's values are copied into bc and reinterpreted per
                        // format code. Only the first two elements of each array item are printed.
                        if(MssgUseNextL==0) {
                            fixed(byte* pbc = bc) {
                                rc = TDS._MssgNext(co, 0, msg, out wno, out sz, out dic, (void*)pbc, XMSGSIZE, out s4);
                                // The low six bits of wno are the format code the switch uses,
                                // printed in octal. For example, code 28 prints as 034 and selects
                                // the I4 case.
                                bn = wno &0x3f;
                                if(rc<0) break;
                                printf("%03o:%d*%3d:", bn, sz, dic);
                                // The byte count to reinterpret is sz times dic, capped at 256. An
                                // I4 item of 100 elements gives 4*100 = 400, which is cut to 256,
                                // so 64 ints are copied.
                                if((m = sz*dic)>256) m = 256;
                                switch(bn) {
                                    // Format code 0 is a list, and dic is its element count.
                                    case (0  ):  System.Console.WriteLine("L [{0,2:d}]", dic);       break;
                                    case (8  ):  System.Console.WriteLine("B [{0,2:d}]=0x{1,0:x2},{2,0:x2}", dic, bc[0], bc[1]); break;
                                    case (9  ):  System.Console.WriteLine("T [{0,2:d}]={1,0},{2,0}", dic, bc[0], bc[1]); break;
                                /* sbc, sic, sec, slc, ubc, uic, uec, ulc, flc, dlc */
                                    case (16): System.Console.WriteLine("A [{0,2:d}]={1}", dic, s4);   break;
                                    case (17): System.Console.WriteLine("J [{0,2:d}]={1}", dic, s4);   break;
                                    // K items are decoded from the raw bytes as Shift-JIS, with
                                    // dic used as the byte count.
                                    case (18): System.Console.WriteLine("K [{0,2:d}]={1}", dic, Encoding.GetEncoding("SHIFT-JIS").GetString(bc,0,dic)); break;
                                    case (24): Buffer.BlockCopy(bc,0,slc,0,m); System.Console.WriteLine("I8[{0,2:d}]={1},{2}", dic, slc[0], slc[1]);  break;
                                    case (25): Buffer.BlockCopy(bc,0,sbc,0,m); System.Console.WriteLine("I1[{0,2:d}]={1},{2}", dic, sbc[0], sbc[1]);  break;
                                    case (26): Buffer.BlockCopy(bc,0,sic,0,m); System.Console.WriteLine("I2[{0,2:d}]={1},{2}", dic, sic[0], sic[1]);  break;
                                    case (28): Buffer.BlockCopy(bc,0,sec,0,m); System.Console.WriteLine("I4[{0,2:d}]={1},{2}", dic, sec[0], sec[1]);  break;
                                    case (32): Buffer.BlockCopy(bc,0,dlc,0,m); System.Console.WriteLine("F8[{0,2:d}]={1},{2}", dic, dlc[0], dlc[1]);  break;
                                    case (36): Buffer.BlockCopy(bc,0,flc,0,m); System.Console.WriteLine("F4[{0,2:d}]={1},{2}", dic, flc[0], flc[1]);  break;
                                    case (40): Buffer.BlockCopy(bc,0,ulc,0,m); System.Console.WriteLine("U8[{0,2:d}]={1},{2}", dic, ulc[0], ulc[1]);  break;
                                    case (41): Buffer.BlockCopy(bc,0,ubc,0,m); System.Console.WriteLine("U1[{0,2:d}]={1},{2}", dic, ubc[0], ubc[1]);  break;
                                    case (42): Buffer.BlockCopy(bc,0,uic,0,m); System.Console.WriteLine("U2[{0,2:d}]={1},{2}", dic, uic[0], uic[1]);  break;
                                    case (44): Buffer.BlockCopy(bc,0,uec,0,m); System.Console.WriteLine("U4[{0,2:d}]={1},{2}", dic, uec[0], uec[1]);  break;
                                    // Codes without a case print an empty line after the prefix.
                                    default:                                   System.Console.WriteLine("");  break;
                                }
                            }
                        } else {
                            // Formatted path: the library renders the item into s and returns a
                            // level in rc, which the code uses as nesting depth for the closing
                            // brackets.
                            rc = TDS._MssgNextL(co, al, msg, out wno, out dic, out s);
                            bn = wno&0x3f;
                            if(rc<0) break;
                            // Closing brackets are printed only when bits 4 to 6 of al exceed
                            // 0x10. That holds with the SML flag 32, since 32&0x70 = 0x20. One >
                            // is printed per level dropped: going from level 3 to 1 prints > at
                            // indents 6 and 4.
                            if((al&0x0070)>0x0010) {
                                for(bi=bx0; bi>rc; bi--) printf("%*s>\n",bi*2,"");
                            }
                            // The current level becomes the reference for the next item.
                            bx0 = rc;
                            printf("  %s\n",s);
                            // An empty list (code 0 with zero elements) has no children that would
                            // close it later, so its > is printed at once, one level deeper.
                            if((al&0x0070)>0x0010 && bn==0 && dic==0) printf("%*s>\n",(bx0+1)*2,"");
                        }
                    }
                    // After the last item, every level still open is closed down to 0.
                    if(MssgUseNextL!=0) {
                        if((al&0x0070)>0x0010) {
                            for(bi=bx0; bi>0; bi--) printf("%*s>\n",bi*2,"");
                        }
                    }
            /* Release MssgXXX */
                    TDS._MssgExit(co, 0, msg);
                }
                // The named-item display runs only with the definition file on and raw formatting
                // selected. It does not depend on _MssgFind succeeding.
                if((MssgUseFile&128)!=0 && MssgUseNextL==0) {
            /* Format the SECS message and display the output in the format of the definition file */
                    sf &= 0x7fff;
                    // _MDMssgFind matches the body against the definitions. A positive result
                    // prints the definition name, enables the named reads, and is paired with
                    // _MDMssgExit at the end of this block.
                    rc = TDS._MDMssgFind(Md, 0, msg, len, sf, out s5);
                    if(rc>0) {
                        printf("Message Definition Name = '%s'\n",s5);
                        // S1F21 items. Each read returns an element count, or a negative value
                        // that makes the code skip that line.
                        if(sf==0x115) {
                            // Values land in the reused scratch arrays, so only the first nn
                            // entries belong to this item.
                            nn = TDS._MDMssgNext(Md, 0, msg, "VB", 0, ref bc);
                            if(nn>=0) {
                                printf("VB          [%2d]=0x",nn);
                                for(i=0; i<nn; i++) printf("%02x ",bc[i]);
                                printf("\n");
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "MDLN", 0, out s6);
                            if(nn>=0) {
                                printf("MDLN        [%2d]='%s'\n", nn, s6);
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "SOFTREV", 0, out s6);
                            if(nn>=0) {
                                printf("SOFTREV     [%2d]='%s'\n", nn, s6);
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "VI4", 0, ref sec);
                            if(nn>=0) {
                                printf("VI4         [%2d]=", nn);
                                for(i=0; i<nn; i++) printf("%d ",sec[i]);
                                printf("\n");
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "VF4", 0, ref flc);
                            if(nn>=0) {
                                printf("VF4         [%2d]=", nn);
                                // %le expects a double, so each float is widened before printing.
                                for(i=0; i<nn; i++) printf("%le ", (double)flc[i]);
                                printf("\n");
                            }
                        } else if(sf==0x116) {
                            // S1F22 items, read the same way as for S1F21.
                            nn = TDS._MDMssgNext(Md, 0, msg, "VT", 0, ref bc);
                            if(nn>=0) {
                                printf("VT          [%2d]=0x",nn);
                                for(i=0; i<nn; i++) printf("%02x ",bc[i]);
                                printf("\n");
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "COMMENT", 0, out s6);
                            if(nn>=0) {
                                printf("COMMENT     [%2d]='%s'\n", nn, s6);
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "AU8", 0, ref ulc);
                            if(nn>=0) {
                                printf("AU8         [%2d]=", nn);
                                for(i=0; i<nn; i++) printf("%llu ",ulc[i]);
                                printf("\n");
                            }
                            nn = TDS._MDMssgNext(Md, 0, msg, "VF8", 0, ref dlc);
                            if(nn>=0) {
                                printf("VF8         [%2d]=", nn);
                                for(i=0; i<nn; i++) printf("%le ", dlc[i]);
                                printf("\n");
                            }
                        } else if(sf==0x231) {
                            // S2F49: NOI1 holds the number of outer groups, read into sec[0].
                            // Names carry 1-based indexes: group i has its count under NOI2:i and
                            // its wafers under WAFERID:i:m. These are the names SendS2F49 sets
                            // when it builds from the definition file. Unlike the other branches,
                            // these reads require a result above 0.
                            if(TDS._MDMssgNext(Md, 0, msg, "NOI1", 0, ref sec)>0) {
                                printf("NOI1        [%2d]\n",nn = sec[0]);
                                for(i=0; i<nn; i++) {
                                    // sprintf writes each generated name into the 16-byte bout
                                    // buffer, which is then turned into a string for the lookup.
                                    sprintf(bout, "NOI2:%d", i + 1);
                                    s4 = Encoding.ASCII.GetString(bout);
                                    if(TDS._MDMssgNext(Md, 0, msg, s4, 0, ref sec)>0) {
                                        printf("%-12s[%2d]\n",s4,v=sec[0]);
                                        for(m=0; m<v; m++) {
                                            sprintf(bout, "WAFERID:%d:%d", i + 1, m + 1);
                                            s4 = Encoding.ASCII.GetString(bout);
                                            nn = TDS._MDMssgNext(Md, 0, msg, s4, 0, out s5);
                                            if(nn >= 0) {
                                                printf("%-12s[%2d]='%s'\n", s4, nn, s5);
                                            }
                                        }
                                    }
                                }
                            }
                        } else if(sf==0x60b) {
                            // S6F11: DATAID is read as 16-bit values and printed unsigned with
                            // %hu.
                            nn = TDS._MDMssgNext(Md, 0, msg, "DATAID", 0, ref sic);
                            if(nn>=0) {
                                printf("DATAIDB     [%2d]=", nn);
                                for(i=0; i<nn; i++) printf("%hu ",sic[i]);
                                printf("\n");
                            }
                        }
                        // Releases the definition match opened by _MDMssgFind.
                        TDS._MDMssgExit(Md, 0, msg);
                    }
                }
            }
        }			

        /// <summary>
        /// Prints one sent or received message. A negative rtn is a failure or status code; a
        /// non-negative rtn shows the message with len bytes. The return value is always 0.
        /// </summary>
        static int DispData(int tp, byte[] hd, int did, int sf, uint xid, byte[] msg, int len, int rtn)
        {
            int dt;
            int rc;
            dt = 0;
            bool locked = false;
            try {
                // Monitor.Enter with the ref flag, together with the finally block, releases the
                // lock even if printing throws.
                Monitor.Enter(Cs1, ref locked);
                /* Message length */
                if(rtn<0) {
                    // dt set to 1 suppresses the message display unless a branch below clears it.
                    dt = 1;
                    /* Error display */
                    if((rtn<-(E_NOTCONNECT)||-(E_ILLBLOCK)<rtn)&&rtn!=-(E_NODATA)) {
                        printf("ERROR  [%d]",rtn);
                        if(rtn==-(ENODEV)) {
                            printf(" : No such device ID\n");
                            // For ENODEV and E2BIG, the header line is still displayed, but with
                            // length 0 so no body is parsed.
                            len = dt = 0;
                        } else if(rtn==-(E2BIG)) {
                            printf(" : Data size to large\n");
                            len = dt = 0;
                        } else printf("\n");
                    } else {
                        // Status codes: the current link status is fetched and printed beside the
                        // negated code, so -991 prints STATUS = 991,<status> : Connected. dt stays
                        // 1, so no message display follows.
                        if(FuncType==0) rc = TDS._CommStatus(Fd, 0);
                        else            rc = TDS._UDrvStatus(Fd, 0);
                        printf("STATUS = %d,%d : ", -rtn, rc);
                        switch(-rtn) {
                            case (E_NODATA):     printf("No data\n");   break;
                            case (E_ILLBLOCK):   printf("Illegal block#\n"); break;
                            case (E_T1TIMEDOUT): printf("T1 Timeout occur\n"); break;
                            case (E_T2TIMEDOUT): printf("T2 Timeout occur\n"); break;
                            case (E_T3TIMEDOUT): printf("T3 Timeout occur\n"); break;
                            case (E_T4TIMEDOUT): printf("T4 Timeout occur\n"); break;
                            case (E_T5TIMEDOUT): printf("T5 Timeout occur\n"); break;
                            case (E_T6TIMEDOUT): printf("T6 Timeout occur\n"); break;
                            case (E_T7TIMEDOUT): printf("T7 Timeout occur\n"); break;
                            case (E_T8TIMEDOUT): printf("T8 Timeout occur\n"); break;
                            case (E_RETRYOVER):  printf("Retry over\n"); break;
                            case (E_CONNECT):    printf("Connected\n"); break;
                            case (E_SELECT):     printf("Selected   (0x%04x)\n", did); break;
                            case (E_REJECT):     printf("Rejected XId=0x%04x\n", xid); break;
                            case (E_DESELECT):   printf("Deselected (0x%04x)\n", did); break;
                            case (E_SEPARATE):   printf("Separated  (0x%04x)\n", did); break;
                            case (E_NOTCONNECT): printf("Not connected\n"); break;
                            default:        printf("\n"); break;
                        }
                    }
                }
                /* Message display */
                if(dt==0) DispSECSMssg(tp,hd,did,sf,xid,msg, len);
            } finally {
                if(locked) Monitor.Exit(Cs1);
            }
            return(0);
        }

        /// <summary>
        /// Sends S1F1 with the W bit (0x8101) and an empty body as a primary, with device ID -1 and
        /// transaction 0. The 12-byte lbuff filled by the send is what DispData prints as the
        /// header.
        /// </summary>
        static int SendS1F1()
        {
            byte[] lbuff = new byte[12];
            byte[] data  = new byte[16];
            int    rc;
            int    sf=0x8101;
            int   wh=0;
            int   data_len=0;
            // 0x2000 in the send option word is set when network header byte order is selected.
            if(HeaderBO!=0) wh = 0x2000;
            if(FuncType==0) rc=TDS._CommSend(Fd,wh,-1,sf,0,data,data_len,ref lbuff);
            else            rc=TDS._UDrvSend(Fd,wh,-1,sf,0,data,data_len,ref lbuff);
            // The send result is passed both as the transaction ID to show and as rtn. A failure
            // therefore prints through DispData's error path, and success shows the message with
            // XId set to the returned value.
            DispData(2,lbuff,-1,sf,(uint)rc,data,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Host reply to S1F1. The body is an empty list (format 0, count 0) or the S1F2_H
        /// definition. It is sent with the caller's device and transaction IDs so it pairs with the
        /// received primary.
        /// </summary>
        static int SendS1F2H(int did, uint xid)
        {
            byte[] lbuff = new byte[12];
            byte[] data  = new byte[256];
            byte[] m     = new byte[32];
            int    rc,mh;
            int    sf = 0x0102;
            int    wh = 0;
            int    data_len;
            if((MssgUseFile&128)==0) {
                // _MssgInit starts a builder over data with 256 bytes of room. Each _MssgBuild
                // appends one item, and _MssgEnd returns the body length or a negative error.
                mh=TDS._MssgInit(0, ref data, 256, Fd);
                TDS._MssgBuild(mh, 0, ref data, 0, 0, m);
                data_len=TDS._MssgEnd(mh, 0, ref data);
            } else {
                TDS._MDMssgInit(Md, 0, ref data, 256, "S1F2_H");
                data_len=TDS._MDMssgEnd(Md, 0, ref data);
            }
            // A failed build skips the send, and its negative length becomes the result and the
            // displayed error.
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0) wh = 0x2000;
                if(FuncType==0) rc=TDS._CommSend(Fd,wh,did,sf,xid,data,data_len,ref lbuff);
                else            rc=TDS._UDrvSend(Fd,wh,did,sf,xid,data,data_len,ref lbuff);
            }
            DispData(2,lbuff,did,sf,(uint)rc,data,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Equipment reply to S1F1. The body is a two-element list of 6-character ASCII items,
        /// EQUIP1 and 01.000, or the S1F2_E definition.
        /// </summary>
        static int SendS1F2E(int did, uint xid)
        {
            byte[] lbuff = new byte[12];
            byte[] data  = new byte[256];
            byte[] m     = new byte[32];
            int    rc,mh;
            int    sf = 0x0102;
            int    wh = 0;
            int    data_len;
            if((MssgUseFile&128)==0) {
                mh=TDS._MssgInit(0, ref data, 256, Fd);
                TDS._MssgBuild(mh, 0, ref data, 0, 2,        m);
                TDS._MssgBuild(mh, 0, ref data, 16, 6,       "EQUIP1");
                TDS._MssgBuild(mh, 0, ref data, 16, 6,       "01.000");
                data_len=TDS._MssgEnd(mh, 0, ref data);
            } else {
                TDS._MDMssgInit(Md, 0, ref data, 256, "S1F2_E");
                data_len=TDS._MDMssgEnd(Md, 0, ref data);
            }
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0) wh = 0x2000;
                if(FuncType==0) rc=TDS._CommSend(Fd,wh,did,sf,xid,data,data_len,ref lbuff);
                else            rc=TDS._UDrvSend(Fd,wh,did,sf,xid,data,data_len,ref lbuff);
            }
            DispData(2,lbuff,did,sf,(uint)rc,data,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Sends S1F21 with W (0x8115) as a primary carrying one of each item type. The
        /// item-by-item body is a five-element list: L[2]{B,T}, L[3]{A,J,K}, L[9] of signed and
        /// unsigned integers, L[2]{F4,F8}, and L[3] holding a 300-char A, a 300-byte B and a
        /// 150-element U2 filled from a repeating printable pattern.
        /// </summary>
        static int SendS1F21()
        {
            byte[] lbuff = new byte[12];
            byte[] data  = new byte[1024*1024];
            byte[] f     = new byte[] { 0x01, 0xff };
            byte[] f1    = new byte[] { 0x00, 0x01 };
            string s     = "MSG51";
            string s1    = "ｿﾌﾄ 51";
            string s2    = "これは ｺﾒﾝﾄ (CSIo) です";
            sbyte[] d    = new sbyte [] { 2, unchecked((sbyte)0x80) };
            short[] d1   = new short[] { 32767, -32767 - 1       };
            int[] d2     = new int  [] { 2147483646, -2          };
            long[] d3    = new long [] { 9223372036854775807,
                                   -9223231297218904053          };
            byte[] d4    = new byte [] { 127, 0xff               };
            ushort[] d5  = new ushort[] { 32766, 65535 - 1       };
            uint[] d6    = new uint [] { 2147483645, 4294967293  };
            ulong[] d7   = new ulong[] { 9223372036854775807,
                                  9223512776490647563             };
            long[] d8    = new long [] { 7, -6, 5, -4, 3, -2, 1, 0 };
            float[] d9   = new float[] { 9.876543e-021f,
                                        -8.6420975e+013f          };
            double[] d10 = new double[] { -1.92837465748392e+123,
                                           9.182736454637282e-213 };
            // h has one byte more than the 300 filled, so a terminating 0 can be stored after
            // them.
            byte[] h     = new byte[301];
            ushort[] w   = new ushort[151];
            string s3;

            int    rc, i;
            int    sf = 0x8115;
            int    wh = 0;
            int    data_len;
            byte a = 0;
            int mh;

            if((MssgUseFile&128)==0) {
                a = 0x20;
                // Fills h with 0x20..0x7e, repeating. On 0x7e, a is reset to 0x1f and the loop
                // increment brings it back to 0x20, so 95 characters cycle through the 300 bytes.
                for(i=0;i<300;a++,i++) {
                    h[i] = a;
                    if(a==0x7e) a= 0x1f;
                }
                h[i]  = 0;
                // Copies the same 300 bytes into w, which fills 150 ushort values for the U2 item.
                Buffer.BlockCopy(h,0,w,0,300);
                s3 = Encoding.ASCII.GetString(h);
                mh=TDS._MssgInit(0, ref data, 1024*1024, Fd);
                // Format 0 starts a list whose count is how many following items fill it; here the
                // top list holds five nested lists.
                TDS._MssgBuild(mh, 0, ref data, 0,  5,       f);
                TDS._MssgBuild(mh, 0, ref data, 0,  2,       f);
                TDS._MssgBuild(mh, 0, ref data, 8,  2,       f);
                TDS._MssgBuild(mh, 0, ref data, 9,  2,      f1);
                TDS._MssgBuild(mh, 0, ref data, 0,  3,       f);
                TDS._MssgBuild(mh, 0, ref data, 16, 6,       s);
                TDS._MssgBuild(mh, 0, ref data, 17, 0,      s1);
                TDS._MssgBuild(mh, 0, ref data, 18, 0,      s2);
                TDS._MssgBuild(mh, 0, ref data, 0,  9,       f);
                TDS._MssgBuild(mh, 0, ref data, 25, 2,       d);
                TDS._MssgBuild(mh, 0, ref data, 26, 2,      d1);
                TDS._MssgBuild(mh, 0, ref data, 28, 2,      d2);
                TDS._MssgBuild(mh, 0, ref data, 24, 2,      d3);
                TDS._MssgBuild(mh, 0, ref data, 41, 2,      d4);
                TDS._MssgBuild(mh, 0, ref data, 42, 2,      d5);
                TDS._MssgBuild(mh, 0, ref data, 44, 2,      d6);
                TDS._MssgBuild(mh, 0, ref data, 40, 2,      d7);
                TDS._MssgBuild(mh, 0, ref data, 40, 8,      d8);
                TDS._MssgBuild(mh, 0, ref data, 0,  2,       f);
                TDS._MssgBuild(mh, 0, ref data, 36, 2,      d9);
                TDS._MssgBuild(mh, 0, ref data, 32, 2,     d10);
                TDS._MssgBuild(mh, 0, ref data, 0,  3,       f);
                TDS._MssgBuild(mh, 0, ref data, 16, 300,     s3);
                TDS._MssgBuild(mh, 0, ref data, 8,  300,      h);
                TDS._MssgBuild(mh, 0, ref data, 42, 150,      w);
                data_len=TDS._MssgEnd(mh, 0, ref data);
            } else {
                // With the definition file, the whole body comes from the S1F21_HE definition and
                // no values are supplied here.
                TDS._MDMssgInit(Md, 0, ref data, 1024*1024, "S1F21_HE");
                data_len=TDS._MDMssgEnd(Md, 0, ref data);
            }
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0) wh = 0x2000;
                // Primary send: device ID -1 and transaction 0, as in SendS1F1.
                if(FuncType==0) rc=TDS._CommSend(Fd,wh,-1,sf,0,data,data_len,ref lbuff);
                else            rc=TDS._UDrvSend(Fd,wh,-1,sf,0,data,data_len,ref lbuff);
            }
            DispData(2,lbuff,-1,sf,(uint)rc,data,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Reply to S1F21 (0x0116, no W bit) using the caller's device and transaction IDs. The
        /// body has the same shape as S1F21 without the final list of long items, so the outer list
        /// has four elements. Its values sit at or near each type's limits.
        /// </summary>
        static int SendS1F22(int did, uint xid)
        {
            byte[] lbuff = new byte[12];
            byte[] data  = new byte[1024*1024];
            byte[] f     = new byte[] { 0x02, 0xfe };
            byte[] f1    = new byte[] { 0x01, 0x00 };
            string s     = "MSG52";
            string s1    = "ﾚﾋﾞｼﾞｮﾝ";
            string s2    = "This is コメント (CSIo)";
            sbyte[] d    = new sbyte [] { 127, unchecked((sbyte)0xFE) };
            short[] d1   = new short[] { 32767-1, -32767 - 1 };
            int[] d2     = new int  [] { 2147483647-1,
                                         -2147483647 - 1      };
            long[] d3    = new long [] {-9223372036854775807 - 1,
                                         9223372036854775807-1};
            byte[] d4    = new byte [] { 0xfe, 0xff            };
            ushort[] d5  = new ushort[] { 65535-1, 65535      };
            uint[] d6    = new uint [] { 4294967294, 4294967295};
            ulong[] d7   = new ulong[] { 18446744073709551615-1,
                                         18446744073709551615  };
            long[] d8    = new long [] { -1, 2, -3, 4, -5, 6, -7, 0 };
            float[] d9   = new float [] {  7.8901235e-012f,
                                          -4.321099e+031f      };
            double[] d10 = new double[] {  5.647382910192838e+189,
                                          -3.2109876543210986e-179};
            int    rc, wh = 0, mh;
            int    sf  = 0x0116;
            int    data_len;

            if((MssgUseFile&128)==0) {
                mh=TDS._MssgInit(0, ref data, 1024*1024, Fd);
                TDS._MssgBuild(mh, 0, ref data, 0,  4,       f);
                TDS._MssgBuild(mh, 0, ref data, 0,  2,       f);
                TDS._MssgBuild(mh, 0, ref data, 8,  2,       f);
                TDS._MssgBuild(mh, 0, ref data, 9,  2,      f1);
                TDS._MssgBuild(mh, 0, ref data, 0,  3,       f);
                TDS._MssgBuild(mh, 0, ref data, 16, 6,       s);
                TDS._MssgBuild(mh, 0, ref data, 17, 0,      s1);
                TDS._MssgBuild(mh, 0, ref data, 18, 0,      s2);
                TDS._MssgBuild(mh, 0, ref data, 0,  9,       f);
                TDS._MssgBuild(mh, 0, ref data, 25, 2,       d);
                TDS._MssgBuild(mh, 0, ref data, 26, 2,      d1);
                TDS._MssgBuild(mh, 0, ref data, 28, 2,      d2);
                TDS._MssgBuild(mh, 0, ref data, 24, 2,      d3);
                TDS._MssgBuild(mh, 0, ref data, 41, 2,      d4);
                TDS._MssgBuild(mh, 0, ref data, 42, 2,      d5);
                TDS._MssgBuild(mh, 0, ref data, 44, 2,      d6);
                TDS._MssgBuild(mh, 0, ref data, 40, 2,      d7);
                TDS._MssgBuild(mh, 0, ref data, 40, 8,      d8);
                TDS._MssgBuild(mh, 0, ref data, 0,  2,       f);
                TDS._MssgBuild(mh, 0, ref data, 36, 2,      d9);
                TDS._MssgBuild(mh, 0, ref data, 32, 2,     d10);
                data_len=TDS._MssgEnd(mh, 0, ref data);

            } else {
                TDS._MDMssgInit(Md, 0, ref data, 1024*1024, "S1F22_HE");
                data_len=TDS._MDMssgEnd(Md, 0, ref data);
            }
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0) wh = 0x2000;
                if(FuncType==0) rc=TDS._CommSend(Fd,wh,did,sf,xid,data,data_len,ref lbuff);
                else            rc=TDS._UDrvSend(Fd,wh,did,sf,xid,data,data_len,ref lbuff);
            }
            DispData(2,lbuff,did,sf,(uint)rc,data,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Sends S2F49 with W (0x8231) as a primary whose wafer table grows with cnt249. There are
        /// x = cnt249%2+1 outer groups and y = cnt249%10+1 entries per group. The 7th call gives x
        /// = 2 and y = 8, so 16 wafer entries, each holding a WAFER and a PPID string.
        /// </summary>
        static int SendS2F49()
        {
            byte[] lb    = new byte[12];
            byte[] b     = new byte[1024*1024];
            byte[] m     = new byte[32];
            int[]  adic  = new int[4];
            string s,s1;
            int    rc,mh;
            int    x, y, i, j;

            cnt249++;
            x = (cnt249%2)+1;
            y = (cnt249%10)+1;
            // LOTID text: cnt249 = 7 gives LOTID (0007).
            s = string.Format("LOTID ({0,0:d4})", cnt249);

            int sf = 0x8231;
            int data_len;
            if((MssgUseFile&128)==0) {
                mh=TDS._MssgInit(0, ref b, 1024*1024, Fd);
                // The item body is L[3]{B 0, A LOAD, L[4]{B 1, B 0, A LOTID, L[x]{L[y]{L[2]{A
                // wafer, A ppid}}}}}. The B values are taken from m[0], which is set just before
                // each B item.
                TDS._MssgBuild(mh, 0, ref b,  0,   3, m);
                m[0] = 0x00;
                TDS._MssgBuild(mh, 0, ref b,  8,   1, m);
                TDS._MssgBuild(mh, 0, ref b, 16,   0, "LOAD");
                TDS._MssgBuild(mh, 0, ref b,  0,   4, m);
                m[0] = 0x01;
                TDS._MssgBuild(mh, 0, ref b,  8,   1, m);
                m[0] = 0x00;
                TDS._MssgBuild(mh, 0, ref b,  8,   1, m);
                TDS._MssgBuild(mh, 0, ref b, 16,  20, s);
                TDS._MssgBuild(mh, 0, ref b,  0,   x, m);
                for(i=0;i<x;i++) {
                    TDS._MssgBuild(mh, 0, ref b,  0,  y,   m);
                    for(j=0;j<y;j++) {
                        TDS._MssgBuild(mh, 0, ref b,  0,   2, m);
                        // Indexes are 1-based: group 2, entry 3 of call 7 gives WAFER(0007-2-03).
                        s = string.Format("WAFER({0,0:d4}-{1,0:d1}-{2,0:d2})", cnt249, i+1, j+1);
                        TDS._MssgBuild(mh, 0, ref b, 16,  20, s);
                        s = string.Format("PPID ({0,0:d4}-{1,0:d1}-{2,0:d2})", cnt249, i+1, j+1);
                        TDS._MssgBuild(mh, 0, ref b, 16,  16, s);
                    }
                }
                data_len=TDS._MssgEnd(mh, 0, ref b);
            } else {
                // The definition path sets named items instead. NOI1 and NOI2:i carry the counts x
                // and y, and WAFERID:i:j and PPID:i:j carry the strings. These match the names
                // DispSECSMssg reads for S2F49.
                TDS._MDMssgInit(Md, 0, ref b, 1024*1024, "S2F49_H");
                TDS._MDMssgBuild(Md, 0, ref b, "LOTID", 0, s);
                adic[0] = x;
                TDS._MDMssgBuild(Md, 0, ref b, "NOI1", 1, adic);
                for(i=0;i<x;i++) {
                    s = string.Format("NOI2:{0,0:d1}", i+1);
                    adic[0] = y;
                    TDS._MDMssgBuild(Md, 0, ref b, s, 1, adic);
                    for(j=0;j<y;j++) {
                        s = string.Format("WAFERID:{0,0:d1}:{1,0:d1}", i+1, j+1);
                        s1 = string.Format("WAFERID[{0,0:d4}-{1,0:d1}-{2,0:d2}]", cnt249, i+1, j+1);
                        TDS._MDMssgBuild(Md, 0, ref b, s, 0, s1);
                        s = string.Format("PPID:{0,0:d1}:{1,0:d1}", i+1, j+1);
                        s1 = string.Format("PPID [{0,0:d4}-{1,0:d1}-{2,0:d2}]", cnt249, i+1, j+1);
                        TDS._MDMssgBuild(Md, 0, ref b, s, 0, s1);
                    }
                }
                data_len=TDS._MDMssgEnd(Md, 0, ref b);
            }
            int ec;
            if(data_len < 0) {
                rc = data_len;
            } else {
                // ec plays the same role that wh has in the other senders.
                if(HeaderBO!=0)
                    ec = 0x2000;
                else
                    ec = 0x0000;
                if(FuncType==0)
                    rc=TDS._CommSend(Fd,ec,-1,sf,0,b,data_len,ref lb);
                else
                    rc=TDS._UDrvSend(Fd,ec,-1,sf,0,b,data_len,ref lb);
            }
            
            DispData(2,lb,-1,sf,(uint)rc,b,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Equipment reply to S2F49 (0x0232), with its own counter cnt250. The body is L[2]{B 0,
        /// L[2]{A PPID, A LOTID}}, or the S2F50_E definition with only LOTID set.
        /// </summary>
        static int SendS2F50(int did, uint xid)
        {
            byte[] lb   = new byte[12];
            byte[] b    = new byte[256];
            byte[] m    = new byte[32];
            string s;
            int    rc,mh;
            int    sf = 0x0232;
            int    data_len;
            cnt250++;
            s = string.Format("LOTID ({0,0:d4})", cnt250);
            if((MssgUseFile&128)==0) {
                mh=TDS._MssgInit(0, ref b, 256, Fd);
                TDS._MssgBuild(mh, 0, ref b,  0,   2, m);
                m[0] = 0x00;
                TDS._MssgBuild(mh, 0, ref b,  8,   1, m);
                TDS._MssgBuild(mh, 0, ref b,  0,   2, m);
                TDS._MssgBuild(mh, 0, ref b, 16,  16, "PPID");
                TDS._MssgBuild(mh, 0, ref b, 16,  20, s);
                data_len=TDS._MssgEnd(mh, 0, ref b);
            } else {
                TDS._MDMssgInit(Md, 0, ref b, 256, "S2F50_E");
                TDS._MDMssgBuild(Md, 0, ref b, "LOTID", 0, s);
                data_len=TDS._MDMssgEnd(Md, 0, ref b);
            }
            int ec;
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0)
                    ec = 0x2000;
                else
                    ec = 0x0000;
                if(FuncType==0)
                    rc=TDS._CommSend(Fd,ec,did,sf,xid,b,data_len,ref lb);
                else
                    rc=TDS._UDrvSend(Fd,ec,did,sf,xid,b,data_len,ref lb);
            }

            DispData(2,lb,did,sf,(uint)rc,b,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Sends S6F11 with W (0x860b) as a primary. The body is L[3]{U2 DATAID, U2 8, L[3]{A
        /// DATA1, A DATA2, A YYYYMMDDhhmmss}}; the definition path sets DATAID only.
        /// </summary>
        static int SendS6F11()
        {
            byte[] lb   = new byte[12];
            byte[] b    = new byte[256];
            ushort[] arr= new ushort[4];
            int    rc, mh;
            int    sf=0x860b;
            int    wh=0;
            int    data_len;
            // cnt611 is bumped before use and reset at 65536, so successive calls send 1, 2 ...
            // 65535, 0, 1 and the value always fits the ushort cast.
            if((++cnt611)==65536) cnt611 = 0;
            if((MssgUseFile&128)==0) {
                mh=TDS._MssgInit(0, ref b, 256, Fd);
                TDS._MssgBuild(mh, 0, ref b,  0,   3, arr);
                arr[0] = (ushort)cnt611;
                TDS._MssgBuild(mh, 0, ref b,  42,  1, arr);
                arr[0] = 8;
                TDS._MssgBuild(mh, 0, ref b,  42,  1, arr);
                TDS._MssgBuild(mh, 0, ref b,  0,   3, arr);
                TDS._MssgBuild(mh, 0, ref b, 16,  16, "DATA1");
                TDS._MssgBuild(mh, 0, ref b, 16,  16, "DATA2");
                TDS._MssgBuild(mh, 0, ref b, 16,  14, "YYYYMMDDhhmmss");
                data_len=TDS._MssgEnd(mh, 0, ref b);
            } else {
                TDS._MDMssgInit(Md, 0, ref b, 256, "S6F11_E0");
                arr[0] = (ushort)cnt611;
                TDS._MDMssgBuild(Md, 0, ref b, "DATAID", 1, arr);
                data_len=TDS._MDMssgEnd(Md, 0, ref b);
            }
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0) wh = 0x2000;
                if(FuncType==0) rc=TDS._CommSend(Fd,wh,-1,sf,0,b,data_len,ref lb);
                else            rc=TDS._UDrvSend(Fd,wh,-1,sf,0,b,data_len,ref lb);
            }
            DispData(2,lb,-1,sf,(uint)rc,b,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Host reply to S6F11 (0x060c): a single one-byte B item with value 0, or the S6F12_H
        /// definition.
        /// </summary>
        static int SendS6F12(int did, uint xid)
        {
            byte[] lb   = new byte[12];
            byte[] b    = new byte[256];
            byte[] arr  = new byte[32];
            int    rc, mh;
            int    sf  = 0x060c;
            int    wh = 0;
            int    data_len;
            if((MssgUseFile&128)==0) {
                mh=TDS._MssgInit(0, ref b, 256, Fd);
                arr[0] = 0;
                TDS._MssgBuild(mh, 0, ref b,  8,   1, arr);
                data_len=TDS._MssgEnd(mh, 0, ref b);
            } else {
                TDS._MDMssgInit(Md, 0, ref b, 256, "S6F12_H");
                data_len=TDS._MDMssgEnd(Md, 0, ref b);
            }
            if(data_len < 0) {
                rc = data_len;
            } else {
                if(HeaderBO!=0) wh = 0x2000;
                if(FuncType==0) rc=TDS._CommSend(Fd,wh,did,sf,xid,b,data_len,ref lb);
                else            rc=TDS._UDrvSend(Fd,wh,did,sf,xid,b,data_len,ref lb);
            }
            DispData(2,lb,did,sf,(uint)rc,b,data_len,rc);
            return(rc);
        }
        /// <summary>
        /// Handles one receive result from RecvProcThread: it displays the result, then replies
        /// only when req is 0 and rtn is non-negative. Without the definition file, it matches
        /// decimal stream/function words: 33025 = 0x8101 is S1F1 (S1F2H reply when OType is 0,
        /// S1F2E when 1), 33045 = 0x8115 is S1F21, 33329 = 0x8231 is S2F49, and 34315 = 0x860b is
        /// S6F11. With the file, any W-bit message goes to _MDMssgAutoRes. It returns 0.
        /// </summary>
        static int CBRecvProc(int req, int rtn, int did, int xsf, uint xid, byte[] xhd, byte[] xmsg)
        {
            byte[] rb = new byte[1024*12];
            byte[] data  = new byte[1024*1024];
            int rc, wh;
            int dsf1, did1;
            string s1, s2;

            did1 = did;
/* Display of received message */
            DispData(1, xhd, did, xsf, xid, xmsg, rtn, rtn);
/* Send message corresponding to received message */
            if(req==0 && rtn>=0) {
                if((MssgUseFile&128)==0) {
                    if     (xsf==33025 && OType==0) SendS1F2H(did1, xid);
                    else if(xsf==33025 && OType==1) SendS1F2E(did1, xid);
                    else if(xsf==33045            ) SendS1F22(did1, xid);
                    else if(xsf==33329            ) SendS2F50(did1, xid);
                    else if(xsf==34315            ) SendS6F12(did1, xid);
                } else if((xsf&0x8000)!=0) {
                    // After this assignment, data refers to the same array as xmsg. That array is
                    // passed by ref to _MDMssgAutoRes together with the received length.
                    data = xmsg;
                    // On success, rc is the reply length, s1 and s2 are texts printed below, and
                    // dsf1 is the reply's stream/function word. For example, 0x0102 prints as
                    // [S1F2], from 0x0102/256 = 1 and 0x0102&0xff = 2.
                    rc=TDS._MDMssgAutoRes(Md,0,xhd,ref data,rtn,1024*1024,out s1,out s2,out dsf1);
                    if(rc>=0) {
                        printf("RECV %s ..  Auto respond %s [S%dF%d]\n", s1, s2, dsf1/256, dsf1&0xff);
                        wh = 0;
                        if(HeaderBO!=0) wh = 0x2000;
                        if(FuncType==0) rtn=TDS._CommSend(Fd, wh, did1, dsf1, xid, data, rc, ref rb);
                        else            rtn=TDS._UDrvSend(Fd, wh, did1, dsf1, xid, data, rc, ref rb);
                        // The reply is displayed with the received xid rather than with the send
                        // result.
                        DispData(2, rb, did1, dsf1, xid, data, rc, rtn);
                    } else {
                        // Results -930 and -931 are passed over silently; any other negative
                        // result is reported.
                        if(rc!=-930 && rc!=-931) {
                            printf("RECV Auto response error (%d)\n", rc);
                        }
                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// Polls for incoming data until Break becomes nonzero. Host and Equip set Break on exit,
        /// and the Ctrl+C handler sets it in continuous mode. The 1 MiB body buffer and 12-byte
        /// header buffer are reused on every pass.
        /// </summary>
        static void RecvProcThread(object param)
        {
            byte[] lr = new byte[1024*1024];
            byte[] lb = new byte[12];

            while(Break==0) {
                uint xid;
                int  rc,req = 0;
                int did,wh=0; int xsf;
                if(HeaderBO!=0) wh = 0x2000;
                if(FuncType==0) {
                    rc=TDS._CommRecv(Fd,wh,out did,out xsf,out xid,ref lr,1024*1024,ref lb);
                } else {
                    rc=TDS._UDrvRecv(Fd,wh,out did,out xsf,out xid,ref lr,1024*1024,ref lb);
                }
                // With no data, the thread waits 100 ms before polling again, so an idle link does
                // not spin.
                if(rc==-(E_NODATA)) {  // No receive data
                    Thread.Sleep(100);    
                    continue;
                }
                else if(-1000<rc && rc<-959)
                    req = -rc - 900;
                // req is nonzero only for results from -999 to -960; for example, rc = -991 gives
                // req = 91. CBRecvProc replies only when req is 0 and rc is not negative.
                CBRecvProc(req, rc, did, xsf, xid, lb, lr);
            }
        }

        /// <summary>
        /// Prints library version data and derives the option word from the current settings.
        /// argv[1] may replace it (hex with an x or 0x prefix, decimal otherwise), and argv[2] and
        /// argv[3] set the send timings. It then runs Host for h, Equip for e, or prints usage.
        /// With the defaults, the option word is 1|4|8|32|0x8000 = 0x802d.
        /// </summary>
        static int Main(string[] argv)
        {
            int  flg = 0, rc;
            string s, s1, s2, s3, s4, s5;

            // The return value of the version call is printed as the bit count.
            rc = TDS._GetVersion(out s, out s1, out s2, out s3, out s4, out s5);
            printf("Version = %-20s %-20s\n", s, s1);
            printf("Date    = %-20s %-20s\n", s2, s3);
            printf("Compile = %-20s %-20s\n", s4, s5);
            printf("#of Bit = %d\n", rc);

            if(FuncType !=0) flg |= 1;
            if(HeaderBO !=0) flg |= 2;
            if(MssgDispType>0) flg |= 4;
            if(MssgUseNextL !=0) flg |= 8;
            if(MssgUseFile !=0) flg |= 16;
            if(UseRecvThrd !=0) flg |= 32;
            if(SyncStatus !=0) flg |= 0x8000;
            // argv[1] is parsed whenever it is present. For example, x11 and 0x11 both give 17,
            // which sets FuncType = 1 and MssgUseFile = 128 and clears every other flag, including
            // SyncStatus.
            if(argv.Length>1) {
                if(argv[1].Length>1 && string.Compare(argv[1].Substring(0,1),"x",true)==0) {
                    flg = Convert.ToInt32(argv[1].Substring(1),16);
                } else if(argv[1].Length>2 && string.Compare(argv[1].Substring(0, 1), "0", true) == 0 && string.Compare(argv[1].Substring(1, 1), "x", true) == 0) {
                    flg = Convert.ToInt32(argv[1].Substring(2),16);
                }  else {
                    flg = Convert.ToInt32(argv[1]);
                }
                // Each bit maps to a fixed setting value, and an absent bit sets its setting to 0.
                // The option word therefore replaces all seven flags at once.
                FuncType     = ((flg&1)!=0)         ? 1  :  0;
                HeaderBO     = ((flg&2)!=0)         ? 1  :  0;
                MssgDispType = ((flg&4)!=0)         ? 32 :  0;
                MssgUseNextL = ((flg&8)!=0)         ? 1  :  0;
                MssgUseFile  = ((flg&16)!=0)        ? 128  :  0;
                UseRecvThrd  = ((flg&32)!=0)        ? 1  :  0;
                SyncStatus   = ((flg&0x8000)!=0)    ? 1  :  0;
            }
            // Timings are read as decimal milliseconds.
            if(argv.Length>2) SendWait = Convert.ToInt32(argv[2]);
            if(argv.Length>3) SendSleep = Convert.ToInt32(argv[3]);

            printf("option      =0x%02x,%d\n", flg, flg);
            printf("FuncType    =%d\n", FuncType);
            printf("HeaderBO    =%d\n", HeaderBO);
            printf("MssgDispType=0x%02x\n", MssgDispType);
            printf("MssgUseNextL=%d\n", MssgUseNextL);
            printf("MssgUseFile =0x%02x\n", MssgUseFile);
            printf("UseRecvThrd =%d\n", UseRecvThrd);
            printf("SyncStatus  =%d\n", SyncStatus);
            printf("SendWait    =%d\n", SendWait);
            printf("SendSleep   =%d\n", SendSleep);

            // Usage is printed when no mode is given or the mode is neither h nor e. && binds
            // tighter than ||, so the test reads as no args or (not h and not e).
            if(argv.Length<1 || argv[0]!="h" && argv[0]!="e") {
                printf("\nUsage: CSIo {h|e} [option [send_wait [send_sleep]]]\n");
                printf("\n  option\n");
                printf("   F           54 3210\n");
                printf("  +----+----+----+----+\n");
                printf("   |           || |||+-- Function to use\n");
                printf("   |           || |||    =0: _TDSCommXxxxx()           1:_TDSUDrvXxxx()\n");
                printf("   |           || ||+--- SECS Header Byte order\n");
                printf("   |           || ||     =0: System order              1: Network order\n");
                printf("   |           || |+---- Format for displaying messages in SECS list format\n");
                printf("   |           || |      =0: TDS Format                1: SML Format\n");
                printf("   |           || +----- Whether to use MssgNextL() for SECS message display\n");
                printf("   |           ||        =0: Not use                   1: Use\n");
                printf("   |           |+------- Whether to use the SECS message definition file\n");
                printf("   |           |         =0: Not use                   1: Use\n");
                printf("   |           +-------- Whether to execute SECS message reception in a dedicated thread\n");
                printf("   |                     =0: No                        1: Yes\n");
                printf("   +-------------------- Synchronize connection status\n");
                printf("                         =0: No                        1: Yes\n");
                printf("  send_wait   : Message sending interval     (%5dms)\n", SendWait);
                printf("  send_sleep  : Wait time                    (%5dms)\n", SendSleep);
                printf("\n");
            } else {
                if(argv[0]=="h")    Host();
                else                Equip();
            }
            return 0;
        }
        /// <summary>
        /// Runs the host side: opens as HOST, optionally creates the definition handle and the
        /// receive thread, waits for status 3 (printed as Selected), then serves the menu. The menu
        /// ends on 0, non-numeric input, or the end of continuous mode. Reply options 6 to 8 reuse
        /// the device and transaction IDs saved from the last successful menu receive.
        /// </summary>
        static void Host()
        {
            int    rc;
            int    r,r1=0,r2,req,lr=0;
            int    dsf;
            byte[] wh = new byte[1024*12];
            byte[] wb = new byte[1024*1024];
            uint   xid;
            uint   lxid=0;
            OType = 0;
            Break = 0;
            // Open mode is 2, or 0x1002 when synchronous status notification is chosen.
            if(SyncStatus==0) r2 = 2;
            else              r2 = 0x1002;
            Thread thread;

            if(FuncType==0) Fd = TDS._CommOpen(r2, PARAMFILE, "HOST");
            else            Fd = TDS._UDrvOpen(r2, PARAMFILE, "HOST",(int)UDRV_MASK);
            // A negative handle skips the whole session and goes straight to the error print at
            // exit.
            if(Fd<0) { }
            else {
                printf("(H) Opened (%d)\n", Fd);
                if((MssgUseFile&128)!=0)
                    Md = TDS._MDMssgInitialize(16384, Fd, "");
                if(UseRecvThrd!=0) {
                    thread = new Thread(RecvProcThread);
                    // The string argument is not read by RecvProcThread.
                    thread.Start("");
                }
                if(SECS_MODE!=0) {
                /* Wait until connection is selected */
                    for(;;) {
                        // With asynchronous status and no receive thread, no other code path calls
                        // the receive function here. This loop therefore performs one receive per
                        // pass, discarding its result, before reading the status.
                        if(SyncStatus==0 && UseRecvThrd==0) {
                            if(FuncType==0) TDS._CommRecv(Fd,0,out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                            else            TDS._UDrvRecv(Fd,0,out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                        }
                        if(FuncType==0) rc=TDS._CommStatus(Fd,0);
                        else            rc=TDS._UDrvStatus(Fd,0);
                        // A negative status aborts the session. Status 3 is what this code treats
                        // as selected, and it is polled every 100 ms.
                        if(rc<0) goto exit;
                        if(rc==3) break;
                        Thread.Sleep(100);
                    }
                    printf("(H) Selected\n");
                }
                for(;;) {
                    rc = 0;
                    if(UseRecvThrd==0) printf("Req (0:Exit 1:Recv 2:Send 4:Statistic Report) : ");
                    else               printf("Req (0:Exit 2:Send 3:Continuous 4:Statistic Report) : ");
                    
                    // Non-numeric input or 0 leaves the menu.
                    if(!int.TryParse(System.Console.ReadLine(), out req) || req==0) break;
                    // Manual receive. The header is converted with the HeaderBO call when network
                    // order is chosen. The device and transaction IDs are kept for later replies
                    // only when the receive succeeded.
                    if(req==1) {
                        if(FuncType==0) rc=TDS._CommRecv(Fd,r1, out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                        else            rc=TDS._UDrvRecv(Fd,r1, out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                        if(HeaderBO!=0) {
                            if(FuncType==0) TDS._CommHeaderBO(Fd,0,wh); 
                            else            TDS._UDrvHeaderBO(Fd,0,wh); 
                        }
                        if(rc>=0) {
                            lr = r;
                            lxid = xid;
                        }
                        // rc serves as both the length and the status for display.
                        DispData(1,wh,r,dsf,xid,wb,rc,rc);
                    } else if(req==2) {
                        if(UseRecvThrd==0)
                            printf("Message(1:S1F1 2:S1F21 3:S2F49   6:S1F2 7:S1F22 8:S6F12) : ");
                        else
                            printf("Message(1:S1F1 2:S1F21 3:S2F49) : ");

                        // Unparsable input maps to 0, which sends nothing.
                        switch(int.TryParse(System.Console.ReadLine(), out int m) ? m : 0) {
                            case  (1): rc = SendS1F1(); break;
                            case  (2): rc = SendS1F21(); break;
                            case  (3): rc = SendS2F49(); break;
                            case  (6): rc = SendS1F2H(lr, lxid); break;
                            case  (7): rc = SendS1F22(lr, lxid); break;
                            case  (8): rc = SendS6F12(lr, lxid); break;
                            default :  break;
                        }
                    } else if(req==3) {
                        // Continuous mode: every SendWait ms, while status is 3, the loop sends
                        // S2F49. A failure adds an ERROR_SLEEP pause, and a SendSleep pause
                        // follows when xx is a multiple of SEND_NO. xx counts every pass, selected
                        // or not, so the extra pause only comes on passes 0, 10, 20 ... that find
                        // the link selected.
                        int c,xx;
                        Break=xx=0;
                        /* Ctrl+C (Break) ends the sending and the program */
                        System.Console.CancelKeyPress += (o, a) => { a.Cancel = true; Break = 1; };
                        while(Break==0) {
                            Thread.Sleep(SendWait);
                            if(FuncType==0) c=TDS._CommStatus(Fd,0);
                            else            c=TDS._UDrvStatus(Fd,0);
                            if(c==3) {
                                if((rc=SendS2F49())<0) {
                                    printf("(H) Send error (%d)\n", rc); 
                                    Thread.Sleep(ERROR_SLEEP);
                                }
                                if(xx%SEND_NO==0) Thread.Sleep(SendSleep);
                            }
                            xx++;
                        }
                        break;
                    } else if(req==4) {
                        // Statistics: for the sent table (i=0) and the received table (i=1), every
                        // stream 0 to 127 is queried across functions. A zero result prints one
                        // row and counts toward exc.
                        int[] werr = new int[64];
                        int num, exc, i, j, j2, k;
                        num=exc = 0;
                        for(i=0; i<2; i++) {
                            if(i==0) printf("\n[Sent Primary Message Table]\n");
                            else     printf("\n[Received Primary Message Table]\n");
                            printf("   SC  FC: Primary: Second.:Async T3TO: S9F1   F3   F5   F7   F9  F11  F13:  Total.ms (   Ave. ms)\n");
                            for(j=0; j<128; j++) {
                                for(k=0; k<256; k++) {
                                    if(FuncType==0)
                                        rc=TDS._CommSInfoGet(Fd,i,(j<<8)|k,werr);
                                    else
                                        rc=TDS._UDrvSInfoGet(Fd,i,(j<<8)|k,werr);
                                    if(rc==0) {
                                        exc++;
                                        // After function 0, each query advances k by one extra
                                        // whether it hits or misses, so only functions 0, 1, 3, 5
                                        // ... are queried. A hit on k = 1 keeps j2 = 1, moves k to
                                        // 2, and the loop increment takes it to 3.
                                        if((j2=k)!=0) k++;
                                        // The average divides werr[14] by werr[1], using 1 when
                                        // werr[1] is 0 to avoid division by zero.
                                        if((num=werr[1])==0) num = 1;
                                        printf("  %3d %3d:%8d:%8d:%5d%5d:%5d%5d%5d%5d%5d%5d%5d:%8dms (%8.1fms)\n",
                                        j, j2, werr[0], werr[1], werr[2], werr[3],
                                        werr[4], werr[5], werr[6], werr[7], werr[8],
                                        werr[9], werr[10], werr[14], (double)werr[14]/(double)num);
                                    } else {
                                        if(k!=0) k++;
                                    }
                                }
                            }
                        }
                        // When no row was found at all, a hint about the STATISINFO setting is
                        // printed.
                        if(exc==0) printf("\nSet STATISINFO=1 in the .ini file when using this function.\n\n");
                        else       printf("\n");
                        // Reset so the statistics pass is not reported as an I/O error below.
                        rc=0;
                    }
                    // Results below -999, or from -899 to -1, are reported as I/O errors. The
                    // range -999 to -900 holds status codes and is not reported here.
                    if(rc<-999 || -900<rc && rc<0) {
                        printf("(H) I/O Error (%d)\n", rc);
                    }
                }
            }
        exit:;
            // Setting Break before closing ends RecvProcThread's loop.
            Break = 1;
            // Only a positive handle is closed; otherwise the open result is printed as the error.
            if(Fd>0) {
                if(FuncType==0) TDS._CommClose(Fd,0);
                else            TDS._UDrvClose(Fd,0);
            } else printf("(H) Error (%d)\n",Fd);
            
            // Releases the definition handle if one was created.
            if(Md>0) TDS._MDMssgTerminate(Md,0);
        }

        /// <summary>
        /// Equipment counterpart of Host. It opens as EQUIP with OType 1, so automatic S1F1 replies
        /// use SendS1F2E. Its menu sends S6F11 in continuous mode and offers S2F50 as a reply. Only
        /// the Comm path makes the explicit connect and select sends and waits for status 3; with
        /// UDrv it goes straight to the menu. After the menu, a still-selected link gets one more
        /// send before closing.
        /// </summary>
        static void Equip()
        {
            int    rc;
            int    r,r1=0,r2,req,lr=0;
            int    dsf;
            byte[] wh = new byte[1024*12];
            byte[] wb = new byte[1024*1024];
            uint   xid;
            uint   lxid=0;
            OType = 1;
            Break = 0;
            if(SyncStatus==0) r2 = 2;
            else              r2 = 0x1002;
            Thread thread;

            if(FuncType==0) Fd = TDS._CommOpen(r2, PARAMFILE, "EQUIP");
            else            Fd = TDS._UDrvOpen(r2, PARAMFILE, "EQUIP",(int)UDRV_MASK);
            if(Fd<0) { }
            else {
                printf("(E) Opened (%d)\n", Fd);
                if((MssgUseFile&128)!=0)
                    Md = TDS._MDMssgInitialize(16384, Fd, "");
                if(UseRecvThrd!=0) {
                    thread = new Thread(RecvProcThread);
                    thread.Start("");
                }

                if(SECS_MODE!=0 && FuncType==0) {
                    // Send with option 256 and no body; success is printed as Connected, and
                    // failure jumps to exit.
                    rc=TDS._CommSend(Fd,256,0,0,0,wb,0,ref wh);
                    if(rc<0) goto exit;
                    printf("(E) Connected\n");
            /* Send select.req(SType=1) */
                    rc=TDS._CommSend(Fd,512,0,0,0,wb,0,ref wh);
                    // The send with option 512 follows the connect. A failure aborts the session;
                    // success is printed as Select request before the status wait.
                    if(rc<0) goto exit;
                    printf("(E) Select request\n");
                    for(;;) {
                        // The same selected wait as in Host, with a receive made by this loop when
                        // no other path receives.
                        if(SyncStatus==0 && UseRecvThrd==0) {
                            if(FuncType==0) TDS._CommRecv(Fd,0,out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                            else            TDS._UDrvRecv(Fd,0,out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                        }
                        if(FuncType==0) rc=TDS._CommStatus(Fd,0);
                        else            rc=TDS._UDrvStatus(Fd,0);
                        if(rc<0) goto exit;
                        if(rc==3) break;
                        Thread.Sleep(100);
                    }
                    printf("(E) Selected\n");
                }
                for(;;) {
                    rc = 0;
                    if(UseRecvThrd==0) printf("Req (0:Exit 1:Recv 2:Send 4:Statistic Report) : ");
                    else               printf("Req (0:Exit 2:Send 3:Continuous 4:Statistic Report) : ");
                    if(!int.TryParse(System.Console.ReadLine(), out req) || req==0) break;
                    if(req==1) {
                        if(FuncType==0) rc=TDS._CommRecv(Fd,r1,out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                        else            rc=TDS._UDrvRecv(Fd,r1,out r,out dsf,out xid,ref wb,1024*1024,ref wh);
                        if(HeaderBO!=0) {
                            if(FuncType==0) TDS._CommHeaderBO(Fd,0,wh); 
                            else            TDS._UDrvHeaderBO(Fd,0,wh); 
                        }
                        if(rc>=0) {
                            lr = r;
                            lxid = xid;
                        }
                        if(rc>=0) {
                            lr = r;
                            lxid = xid;
                        }
                        // Shows the manual receive with rc as both length and status, as in Host.
                        DispData(1,wh,r,dsf,xid,wb,rc,rc);
                    } else if(req==2) {
                        if(UseRecvThrd==0)
                            printf("Message(1:S1F1 2:S1F21 3:S6F11   6:S1F2 7:S1F22 8:S2F50) : ");
                        else
                            printf("Message(1:S1F1 2:S1F21 3:S6F11) : ");
                        switch(int.TryParse(System.Console.ReadLine(), out int m) ? m : 0) {
                            case  (1): rc = SendS1F1(); break;
                            case  (2): rc = SendS1F21(); break;
                            case  (3): rc = SendS6F11(); break;
                            // Reply options reuse the IDs from the last successful menu receive;
                            // before any receive they are 0.
                            case  (6): rc = SendS1F2E(lr, lxid); break;
                            case  (7): rc = SendS1F22(lr, lxid); break;
                            case  (8): rc = SendS2F50(lr, lxid); break;
                            default :  break;
                        }
                    } else if(req==3) {
                        int c, xx;
                        Break=xx=0;
                        /* Ctrl+C (Break) ends the sending and the program */
                        System.Console.CancelKeyPress += (o, a) => { a.Cancel = true; Break = 1; };
                        while(Break==0) {
                            Thread.Sleep(SendWait);
                            if(FuncType==0) c=TDS._CommStatus(Fd,0);
                            else            c=TDS._UDrvStatus(Fd,0);
                            if(c==3) {
                                // Continuous mode sends S6F11 with the same timing rules as the
                                // host's S2F49 loop.
                                if((rc=SendS6F11())<0) {
                                    printf("(E) Send error (%d)\n", rc); 
                                    Thread.Sleep(ERROR_SLEEP);
                                }
                                if(xx%SEND_NO==0) Thread.Sleep(SendSleep);
                            }
                            xx++;
                        }
                        break;
                    } else if(req==4) {
                        int[] werr = new int[64];
                        int num, exc, i, j, j2, k;
                        num=exc = 0;
                        for(i=0; i<2; i++) {
                            if(i==0) printf("\n[Sent Primary Message Table]\n");
                            else     printf("\n[Received Primary Message Table]\n");
                            printf("   SC  FC: Primary: Second.:Async T3TO: S9F1   F3   F5   F7   F9  F11  F13:  Total.ms (   Ave. ms)\n");
                            for(j=0; j<128; j++) {
                                for(k=0; k<256; k++) {
                                    if(FuncType==0)
                                        rc=TDS._CommSInfoGet(Fd,i,(j<<8)|k,werr);
                                    else
                                        rc=TDS._UDrvSInfoGet(Fd,i,(j<<8)|k,werr);
                                    if(rc==0) {
                                        exc++;
                                        if((j2=k)!=0) k++;
                                        if((num=werr[1])==0) num = 1;
                                        printf("  %3d %3d:%8d:%8d:%5d%5d:%5d%5d%5d%5d%5d%5d%5d:%8dms (%8.1fms)\n",
                                        j, j2, werr[0], werr[1], werr[2], werr[3],
                                        werr[4], werr[5], werr[6], werr[7], werr[8],
                                        werr[9], werr[10], werr[14], (double)werr[14]/(double)num);
                                    } else {
                                        if(k!=0) k++;
                                    }
                                }
                            }
                        }
                        if(exc==0) printf("\nSet STATISINFO=1 in the .ini file when using this function.\n\n");
                        else       printf("\n");
                        rc=0;
                    }
                    if(rc<-999 || -900<rc && rc<0) {
                        printf("(E) I/O Error (%d)\n", rc);
                    }
                }
                // If the link is still at status 3 after the menu, a send with option 0x0900 and
                // no body is made and Separated is printed. A failure jumps to exit without
                // printing.
                if(SECS_MODE!=0) {
                    if(FuncType==0) rc=TDS._CommStatus(Fd, 0);
                    else            rc=TDS._UDrvStatus(Fd, 0);
                    if(rc==3) {
                        if(FuncType==0) rc=TDS._CommSend(Fd, 0x0900, 0, 0, 0, wb, 0, ref wh);
                        else            rc=TDS._UDrvSend(Fd, 0x0900, 0, 0, 0, wb, 0, ref wh);
                        if(rc<0) goto exit;
                        printf("(E) Separated\n");
                    }
                }
            }
        exit:;
            // Setting Break ends the receive thread before the handle is closed.
            Break = 1;
            if(Fd>0) {
                if(FuncType==0) TDS._CommClose(Fd,0);
                else            TDS._UDrvClose(Fd,0);
            } else printf("(E) Error (%d)\n",Fd);
            
            // Releases the definition handle if one was created.
            if(Md>0) TDS._MDMssgTerminate(Md,0);
        }
    }
}
