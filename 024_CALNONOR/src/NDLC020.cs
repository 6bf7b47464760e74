/*
 * Wraps two archive back ends behind one COM-visible class: LZH work goes through command strings
 * sent to the UnLHA32 DLL, and ZIP work goes through the DotNetZip library. The pack and
 * ZIP-extract methods check their paths, copy the source into a work folder, run the back end on
 * that copy and delete it. The LZH extract methods instead write an empty response file into the
 * work folder and delete it at the end. Every int-returning entry point returns 0 on success and
 * -1 on failure, and most failures leave a message in OutPut for the caller to read. Assigning the
 * private CommandLine property is what runs an LZH command, so ReturnCode and ErrString are read
 * right after it. The listing methods fill mArcFileList, which the FileName indexer and the
 * get_File* accessors read back by index.
 */
using Ionic.Zip;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace CALNONOR
{
    [ProgId("NDLC020_NET.NDLC020")]
    public partial class NDLC020
    {
        /// <summary>
        /// Status codes the Unlha call can return into ReturnCode; ErrString compares ReturnCode
        /// against them to pick a message. Several of them, such as ERROR_NOT_SUPPORT, have no
        /// message of their own and end up in the generic unknown-error text with the code in hex.
        /// </summary>
        private const int ERROR_DISK_SPACE = 32773;
        private const int ERROR_READ_ONLY = 32774;
        private const int ERROR_USER_SKIP = 32775;
        private const int ERROR_UNKNOWN_TYPE = 32776;
        private const int ERROR_METHOD = 32777;
        private const int ERROR_PASSWORD_FILE = 32778;
        private const int ERROR_VERSION = 32779;
        private const int ERROR_FILE_CRC = 32780;
        private const int ERROR_FILE_OPEN = 32781;
        private const int ERROR_MORE_FRESH = 32782;
        private const int ERROR_NOT_EXIST = 32783;
        private const int ERROR_ALREADY_EXIST = 32784;
        private const int ERROR_TOO_MANY_FILES = 32785;
        private const int ERROR_MAKEDIRECTORY = 32786;
        private const int ERROR_CANNOT_WRITE = 32787;
        private const int ERROR_HUFFMAN_CODE = 32788;
        private const int ERROR_COMMENT_HEADER = 32789;
        private const int ERROR_HEADER_CRC = 32790;
        private const int ERROR_HEADER_BROKEN = 32791;
        private const int ERROR_ARC_FILE_OPEN = 32792;
        private const int ERROR_NOT_ARC_FILE = 32793;
        private const int ERROR_CANNOT_READ = 32794;
        private const int ERROR_FILE_STYLE = 32795;
        private const int ERROR_COMMAND_NAME = 32796;
        private const int ERROR_MORE_HEAP_MEMORY = 32797;
        private const int ERROR_ENOUGH_MEMORY = 32798;
        private const int ERROR_ALREADY_RUNNING = 32799;
        private const int ERROR_USER_CANCEL = 32800;
        private const int ERROR_HARC_ISNOT_OPENED = 32801;
        private const int ERROR_NOT_SEARCH_MODE = 32802;
        private const int ERROR_NOT_SUPPORT = 32803;
        private const int ERROR_TIME_STAMP = 32804;
        private const int ERROR_TMP_OPEN = 32805;
        private const int ERROR_LONG_FILE_NAME = 32806;
        private const int ERROR_ARC_READ_ONLY = 32807;
        private const int ERROR_SAME_NAME_FILE = 32808;
        private const int ERROR_NOT_FIND_ARC_FILE = 32809;
        private const int ERROR_RESPONSE_READ = 32810;
        private const int ERROR_NOT_FILENAME = 32811;
        private const int ERROR_TMP_COPY = 32812;

        /// <summary>
        /// Fixed messages written to OutPut by the path checks that run before any archive work
        /// starts; each one says the operation was stopped, so a caller can show OutPut as it
        /// stands.
        /// </summary>
        private const string ERROR_DIREXISTS_E = "指定された作業ディレクトリが存在しません。解凍処理を中断します。";
        private const string ERROR_FILE_EXISTS = "指定された圧縮ファイルが存在しません。処理を中断します。";
        private const string ERROR_DIREXESTS_PRE_A = "指定された圧縮先が存在しません。圧縮処理を中断します。";
        private const string ERROR_SAME_NAME = "指定された圧縮先に同名のZIPファイルが存在します。圧縮処理を中断します。";
        private const string ERROR_FILE_EXISTS_A = "指定されたフォルダが存在しません。圧縮処理を中断します。";
        private const string ERROR_INPUT = "入力情報に不備があります。圧縮処理を中断します。";
        private const string ERROR_DIREXISTS_A = "指定された作業ディレクトリが存在しません。圧縮処理を中断します。";

        /// <summary>
        /// Window handle passed as the first argument to Unlha and UnlhaOpenArchive; it holds
        /// whatever a caller last set through the hwnd property.
        /// </summary>
        private int mlnghWnd;
        /// <summary>
        /// Last command string that went through the CommandLine setter.
        /// </summary>
        private string mstrCommandLine;
        /// <summary>
        /// Status Unlha returned for the last command, written by the CommandLine setter; 0 means
        /// success, and any other value is turned into text by ErrString.
        /// </summary>
        private int mlngReturnCode;
        /// <summary>
        /// Message slot shared by the methods: either the DLL's own text after a command, or a
        /// validation or exception message after a failure. Later calls overwrite it, so read it
        /// right after the call it belongs to.
        /// </summary>
        private string mstrOutPut;
        /// <summary>
        /// Entry list rebuilt by SetArcFile and SearchArcFileZip and read by index through FileName
        /// and the get_File* accessors.
        /// </summary>
        private ArcFileList[] mArcFileList;
        /// <summary>
        /// Working copy of the last warning text, cleared at the start of most operations and
        /// copied into OutPut when a warning is produced.
        /// </summary>
        private string strMsg;
        /// <summary>
        /// Message style kept as a short: reset to 0 at the start of an operation and set to
        /// MsgBoxStyle.Exclamation whenever a warning message is built.
        /// </summary>
        private short intType;

        //▼--------------------LHA用の処理

        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaGetBackGroundMode", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaGetBackGroundMode();
        /// <summary>
        /// Setter for the DLL's background mode; BackGroundMode passes 1 or 0 and ignores the
        /// result.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaSetBackGroundMode", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaSetBackGroundMode(int BackGroundMode);

        /// <summary>
        /// Cursor mode getter and setter pair used by CursorMode, following the same 1 or 0
        /// convention as the background mode calls.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaGetCursorMode", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaGetCursorMode();
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaSetCursorMode", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaSetCursorMode(int CursorMode);

        /// <summary>
        /// Runs one command string. The output buffer is marshalled as VBByRefStr, so the DLL
        /// writes its text into the passed string in place, and dwSize tells it how many characters
        /// it may fill. The return value is the status kept in ReturnCode.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "Unlha", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int Unlha(int hwnd, [MarshalAs(UnmanagedType.LPStr)] string szCmdLine, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szOutput, int dwSize);

        /// <summary>
        /// A nonzero result means the DLL accepts the file as an archive; ActionLhaFile calls it
        /// with mode 4.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaCheckArchive", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaCheckArchive([MarshalAs(UnmanagedType.LPStr)] string szFileName, int iMode);
        /// <summary>
        /// Returns a handle used for listing entries, or 0 when the archive cannot be opened;
        /// SetArcFile checks for that 0.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaOpenArchive", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaOpenArchive(int hwnd, [MarshalAs(UnmanagedType.LPStr)] string szFileName, int dwMode);
        /// <summary>
        /// Both search calls fill lpSubInfo with an entry and return 0 while an entry was found, so
        /// SetArcFile loops until it gets a nonzero result.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaFindFirst", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaFindFirst(int harc, [MarshalAs(UnmanagedType.LPStr)] string szWildName, ref INDIVIDUALINFO lpSubInfo);
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaFindNext", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaFindNext(int harc, ref INDIVIDUALINFO lpSubInfo);
        /// <summary>
        /// Releases a handle from UnlhaOpenArchive; SetArcFile calls it after a nonzero handle,
        /// once the search loop ends.
        /// </summary>
        [DllImport("UnLHA32.DLL", EntryPoint = "UnlhaCloseArchive", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int UnlhaCloseArchive(int harc);

        /// <summary>
        /// Win32 call that changes the process working directory. The LZH pack methods set it to
        /// the work folder before a command and set it back to the saved CurDir afterwards.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "SetCurrentDirectoryA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int SetCurrentDirectory([MarshalAs(UnmanagedType.LPStr)] string CurrentDir);
        //▲--------------------LHA用の処理


        //▼--------------------プロパティ
        public int hwnd
        {
            //ｳｨﾝﾄﾞｳﾊﾝﾄﾞﾙのﾌﾟﾛﾊﾟﾃｨ
            get
            {
                return mlnghWnd;
            }
            //ｳｨﾝﾄﾞｳﾊﾝﾄﾞﾙのﾌﾟﾛﾊﾟﾃｨ
            set
            {
                mlnghWnd = value;
            }
        }
        /// <summary>
        /// Reads and sets the DLL's global background mode. The pack and extract methods set it to
        /// false just before each command, and the getter maps any nonzero result to true.
        /// </summary>
        private bool BackGroundMode
        {
            //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞのﾌﾟﾛﾊﾟﾃｨ
            //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞとは、待っている間に他のﾀｽｸを実行できるﾓｰﾄﾞ
            get
            {
                int lngResult;
                //FALSEがﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞでない
                lngResult = UnlhaGetBackGroundMode();
                //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞか?
                if ((lngResult != 0))
                {
                    //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞです
                    return true;
                }
                else
                {
                    //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞではありません
                    return false;
                }
            }
            //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞのﾌﾟﾛﾊﾟﾃｨ
            //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞとは、待っている間に他のﾀｽｸを実行できるﾓｰﾄﾞ
            set
            {
                int lngResult;
                //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞか?
                if (value)
                {
                    //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞに設定する
                    lngResult = UnlhaSetBackGroundMode(1);
                }
                else
                {
                    //ﾊﾞｯｸｸﾞﾗｳﾝﾄﾞﾓｰﾄﾞにしない
                    lngResult = UnlhaSetBackGroundMode(0);
                }
            }
        }
        /// <summary>
        /// Same pattern as BackGroundMode, for the DLL's cursor setting: a nonzero result reads as
        /// true, and the setter sends 1 or 0 and discards what comes back.
        /// </summary>
        private bool CursorMode
        {
            //TRUEならﾏｳｽを砂時計にする
            get
            {
                int lngResult;
                //FALSEはﾏｳｽを砂時計にしない
                lngResult = UnlhaGetCursorMode();
                //ﾏｳｽを砂時計にするか?
                if ((lngResult != 0))
                {
                    //ﾏｳｽを砂時計にする
                    return true;
                }
                else
                {
                    //ﾏｳｽを砂時計にしない
                    return false;
                }
            }
            //TRUEならﾏｳｽを砂時計にする
            set
            {
                int lngResult;
                //ﾏｳｽを砂時計にするか?
                if (value)
                {
                    //ﾏｳｽを砂時計にする
                    lngResult = UnlhaSetCursorMode(1);
                }
                else
                {
                    //ﾏｳｽを砂時計にしない
                    lngResult = UnlhaSetCursorMode(0);
                }
            }
        }
        /// <summary>
        /// Assigning a value runs it through Unlha at once and records the command, the output text
        /// and the status. ReturnCode and OutPut therefore have to be read after the assignment,
        /// and the getter only returns the last command sent.
        /// </summary>
        private string CommandLine
        {
            //解凍,圧縮用のｺﾏﾝﾄﾞ文字列を指定
            //OutputﾌﾟﾛﾊﾟﾃｨにUnlhaで返す文書を格納します
            get
            {
                return mstrCommandLine;
            }
            //解凍,圧縮用のｺﾏﾝﾄﾞ文字列を指定
            //OutputﾌﾟﾛﾊﾟﾃｨにUnlhaで返す文書を格納します
            set
            {
                int lngResult;
                string strVBOut;
                // A buffer of 20800 NUL characters gives the DLL room to write into; its length is
                // passed as dwSize, so the two always agree.
                strVBOut = new string('\0', 20800);
                lngResult = Unlha(mlnghWnd, value, ref strVBOut, strVBOut.Length);
                // Only the text before the first NUL is kept, because the rest of the buffer is
                // still padding. For a buffer beginning with A, B and NUL, InStr finds position 3
                // and Left takes 2 characters, giving "AB".
                mstrOutPut = Strings.Left(strVBOut, Strings.InStr(strVBOut, "\0") - 1);
                mstrCommandLine = value;
                mlngReturnCode = lngResult;
            }
        }
        /// <summary>
        /// Maps the current ReturnCode to a message. The pack and extract methods read it after a
        /// nonzero ReturnCode and copy the result into OutPut.
        /// </summary>
        private string ErrString
        {
            //Unlhaからのｴﾗｰ値に対する文字列に変換します
            get
            {
                switch (ReturnCode)
                {
                    case ERROR_DISK_SPACE:
                        return "展開する為のﾃﾞｨｽｸの空きが足りません。";
                    case ERROR_READ_ONLY:
                        return "展開先のﾌｧｲﾙはﾘｰﾄﾞｵﾝﾘｰです。";
                    case ERROR_USER_SKIP:
                        return "ﾕｰｻﾞｰによって展開をｽｷｯﾌﾟされました。";
                    case ERROR_UNKNOWN_TYPE:
                        return "格納ﾌｧｲﾙの種類がMS-DOSで扱える形式(BINARY 及び TEXT)以外です。";
                    case ERROR_METHOD:
                        return "UnLHA32.DLLで扱えない格納ﾓｰﾄﾞで格納されています。";
                    case ERROR_PASSWORD_FILE:
                        return "格納ﾌｧｲﾙにﾊﾟｽﾜｰﾄﾞがかかっています。";
                    case ERROR_VERSION:
                        return "格納ﾌｧｲﾙがUnLHA32.DLLが対応していないﾊﾞｰｼﾞｮﾝの形式です。";
                    case ERROR_FILE_CRC:
                        return "格納ﾌｧｲﾙのﾁｪｯｸｻﾑが合っていません。";
                    case ERROR_FILE_OPEN:
                        return "展開時にﾌｧｲﾙを開けませんでした。";
                    case ERROR_MORE_FRESH:
                        return "より新しいﾌｧｲﾙが展開先に存在しています。";
                    case ERROR_NOT_EXIST:
                        return "ﾌｧｲﾙは解凍先に存在していません。";
                    case ERROR_ALREADY_EXIST:
                        return "ﾌｧｲﾙが展開先に既に存在しています。";
                    case ERROR_TOO_MANY_FILES:
                        return "格納ﾌｧｲﾙ数が限界を超えている。処理は正常に行われているが、限界を超えた部分については情報は得られない。";
                    case ERROR_MAKEDIRECTORY:
                        return "ﾃﾞｨﾚｸﾄﾘが作成できません。";
                    case ERROR_CANNOT_WRITE:
                        return "展開中に書き込みｴﾗｰが生じました。";
                    case ERROR_HUFFMAN_CODE:
                        return "Lzhﾌｧｲﾙのﾊﾌﾏﾝｺｰﾄﾞが壊れています。";
                    case ERROR_COMMENT_HEADER:
                        return "Lzhﾌｧｲﾙのｺﾒﾝﾄﾍｯﾀﾞが壊れています。";
                    case ERROR_HEADER_CRC:
                        return "Lzhﾌｧｲﾙのﾍｯﾀﾞのﾁｪｯｸｻﾑが合っていません。";
                    case ERROR_HEADER_BROKEN:
                        return "Lzhﾌｧｲﾙのﾍｯﾀﾞが壊れています。";
                    case ERROR_ARC_FILE_OPEN:
                        return "Lzhﾌｧｲﾙを開く事が出来ません。";
                    case ERROR_NOT_ARC_FILE:
                        return "Lzhﾌｧｲﾙ名の指定がされていません。";
                    case ERROR_CANNOT_READ:
                        return "Lzhﾌｧｲﾙの読み込み時に読み込みｴﾗｰが出ました。";
                    case ERROR_FILE_STYLE:
                        return "指定されたﾌｧｲﾙはLzhﾌｧｲﾙではありません。";
                    case ERROR_COMMAND_NAME:
                        return "ｺﾏﾝﾄﾞ指定が間違っています。";
                    case ERROR_MORE_HEAP_MEMORY:
                        return "作業用のためのﾋｰﾌﾟﾒﾓﾘが不足しています。";
                    case ERROR_ENOUGH_MEMORY:
                        return "ｸﾞﾛｰﾊﾞﾙﾒﾓﾘが不足しています。";
                    case ERROR_ALREADY_RUNNING:
                        return "既に別のﾌﾟﾛｾｽからUnLHA32.DLLが呼ばれています。";
                    case ERROR_USER_CANCEL:
                        return "ﾕｰｻﾞｰによって解凍を中断されました。";
                    case ERROR_TMP_OPEN:
                        return "作業ﾌｧｲﾙがｵｰﾌﾟﾝできません。";
                    case ERROR_NOT_FIND_ARC_FILE:
                        return "指定された書庫ﾌｧｲﾙがみつかりません。";
                    default:
                        {
                            // Codes without their own message land here. A 0 returns an empty
                            // string; every other value, the listed ones included, leaves the
                            // switch and falls through to the generic message below.
                            switch (ReturnCode)
                            {
                                case 0:
                                    return "";
                                case ERROR_HARC_ISNOT_OPENED:
                                case ERROR_NOT_SEARCH_MODE:
                                case ERROR_NOT_SUPPORT:
                                case ERROR_TIME_STAMP:
                                case ERROR_LONG_FILE_NAME:
                                case ERROR_ARC_READ_ONLY:
                                case ERROR_SAME_NAME_FILE:
                                    break;
                            }

                            break;
                        }
                }

                // Generic message with the status in hex; for example ERROR_NOT_SUPPORT, 32803,
                // ends in "&H8023".
                return "未知のｴﾗｰです。&H" + Conversion.Hex(mlngReturnCode);
            }
        }
        /// <summary>
        /// Read-only view of the status that the CommandLine setter stores, so it still holds the
        /// last command's status when another method reads it.
        /// </summary>
        private int ReturnCode
        {
            //返却値のﾌﾟﾛﾊﾟﾃｨ
            get
            {
                return mlngReturnCode;
            }
        }
        /// <summary>
        /// Public message slot: the DLL's output after a command, or the text of a failed check or
        /// caught exception. The setter lets callers clear or replace it between calls.
        /// </summary>
        public string OutPut
        {
            //Unlha関数で取得した値
            //解凍,圧縮処理を実行後にﾁｪｯｸすることで、処理の成否を判断出来る
            //このﾌﾟﾛﾊﾟﾃｨに格納されている文字列を元にﾁｪｯｸ
            get
            {
                return mstrOutPut;
            }
            //Unlha関数で取得した値
            //解凍,圧縮処理を実行後にﾁｪｯｸすることで、処理の成否を判断出来る
            //このﾌﾟﾛﾊﾟﾃｨに格納されている文字列を元にﾁｪｯｸ
            set
            {
                mstrOutPut = value;
            }
        }

        /// <summary>
        /// Returns the entry name at a zero-based index into the last list built by SetArcFile or
        /// SearchArcFileZip. Filled indexes run from 0 to the count those methods reported minus
        /// one. Reading before any list exists throws NullReferenceException, and an index past the
        /// array throws IndexOutOfRangeException.
        /// </summary>
        [IndexerName("FileName")]
        public string this[short intIndex]
        {
            //ﾌｧｲﾙ名のﾌﾟﾛﾊﾟﾃｨ
            get
            {
                return mArcFileList[intIndex].strName;
            }
        }
        /// <summary>
        /// The accessors below read the same entry as FileName at the same index. For LZH entries
        /// the path ends in a backslash, or is a lone backslash for root entries. ZIP listings fill
        /// only the name and path, so the other fields are not set by them.
        /// </summary>
        public string get_FilePath(short intIndex)
        {
            //ﾌｧｲﾙ相対ﾊﾟｽのﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strPath;
        }
        /// <summary>
        /// Uncompressed size with thousands separators. A zero size reads back as an empty string
        /// because SetArcFile formats it with "#,###".
        /// </summary>
        public string get_FileOriginal(short intIndex)
        {
            //展開時のｻｲｽﾞのﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strOriginal;
        }
        public string get_FilePacked(short intIndex)
        {
            //圧縮時のｻｲｽﾞのﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strPacked;
        }
        /// <summary>
        /// Ratio with one decimal and a percent sign; a stored wRatio of 456 reads back as "45.6%".
        /// </summary>
        public string get_FileRatio(short intIndex)
        {
            //圧縮率のﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strRatio;
        }
        /// <summary>
        /// Two-digit year, month and day joined by slashes, as built by SetArcFile from the packed
        /// date.
        /// </summary>
        public string get_FileDate(short intIndex)
        {
            //日付のﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strDate;
        }
        /// <summary>
        /// Hours, minutes and seconds joined by colons; seconds are always even because the packed
        /// time stores them halved.
        /// </summary>
        public string get_FileTime(short intIndex)
        {
            //時間のﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strTime;
        }
        public string get_FileAttr_Renamed(short intIndex)
        {
            //属性のﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strAttr;
        }
        public string get_FileType(short intIndex)
        {
            //圧縮ﾓｰﾄﾞのﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strType;
        }
        /// <summary>
        /// Four hex digits of the entry's CRC, zero-padded on the left.
        /// </summary>
        public string get_FileCRC(short intIndex)
        {
            //CRCのﾌﾟﾛﾊﾟﾃｨ
            return mArcFileList[intIndex].strCRC;
        }
        //▲--------------------プロパティ

        //▼--------------------圧縮
        // ----------
        //パラメータ:
        //strFileName, 対象ﾌｧｲﾙのﾌﾙﾊﾟｽ名
        //intArcMode, Lzhﾌｧｲﾙのときは1が返ってくる
        //strArcFile, Lzhﾌｧｲﾙのときはそのﾌｧｲﾙ名が返ってくる
        //blnReadOnlyFile, 書庫ﾌｧｲﾙが読み取り専用のときTRUEが返ってくる
        //
        //戻り値:
        //Lzhﾌｧｲﾙと判断したときはTRUE、それ以外はFALSE
        // ----------
        private bool ArchiveFile(ref string strFileName, ref short intArcMode, ref string strArcFile, ref bool blnReadOnlyFile)
        {
            // The result starts as false, so an empty or null file name returns false without
            // touching OutPut. A name that does not exist, or that exists but fails the LZH check,
            // also returns false, but with a message in OutPut.
            bool blnReturn = false;
            string strTemp;
            try
            {
                blnReturn = false;
                strMsg = "";
                intType = 0;
                // 何かﾌｧｲﾙ名が渡されているか?
                if ((strFileName ?? "") != "")
                {
                    // Set to true before the checks, but each branch below reassigns it, so the
                    // final value comes from the existence and LZH checks.
                    blnReturn = true;
                    // ﾌｧｲﾙが実際にあるか?
                    if (FileExists(strFileName))
                    {
                        // A separate local is passed by ref, so ActionLhaFile works on its own
                        // variable and the caller's strFileName stays as passed.
                        string strLhaFile = Conversions.ToString(strFileName.Clone());
                        if (ActionLhaFile(ref strLhaFile, ref intArcMode, ref strArcFile, ref blnReadOnlyFile))
                        {
                            blnReturn = true;
                        }
                        else
                        {
                            blnReturn = false;
                            strMsg = "'" + strFileName + "'\rは、圧縮ﾌｧｲﾙではありません。";
                            intType = (short)MsgBoxStyle.Exclamation;
                            OutPut = strMsg;
                        }
                    }
                    else
                    {
                        blnReturn = false;
                        // A missing file sets OutPut only; strMsg and intType keep the values they
                        // were reset to above.
                        OutPut = ERROR_FILE_EXISTS;
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                blnReturn = false;
                // Builds "Code=<number> Reason=<text>" from the VB Err object, which
                // SetProjectError filled from the caught exception. Most catch blocks in this
                // class use the same pattern.
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            return blnReturn;
        }
        //ﾌｧｲﾙがLzhﾌｧｲﾙと判断した場合に実行
        private bool ActionLhaFile(ref string strFileName, ref short intArcMode, ref string strArcFile, ref bool blnReadOnlyFile)
        {
            // ﾌｧｲﾙがLzhﾌｧｲﾙであるか?
            if ((UnlhaCheckArchive(Conversions.ToString(strFileName.Clone()), 4) != 0))
            {
                //Lzhﾌｧｲﾙです
                intArcMode = 1;
                // On success the archive path, mode 1 and the read-only flag are passed back
                // through the ref parameters. Nothing is written when the check fails, so callers
                // keep the values they passed in.
                strArcFile = strFileName;
                // Read-only is found by masking the ReadOnly bit out of the file's attributes, so
                // other bits such as Archive do not affect the result.
                blnReadOnlyFile = (FileSystem.GetAttr(strArcFile) & FileAttribute.ReadOnly) != 0;
                return true;
            }
            else
            {
                //Lzhﾌｧｲﾙではない
                return false;
            }
        }
        //ﾊﾟｽが入力された場合に、"で囲む
        private string AddQuotesToFN(object strFileName)
        {
            //Space,Commaを含んでいたら、"で囲む
            //「,」でも囲まないと、書庫の読み込みでｴﾗｰになる。
            if ((Strings.InStr(Conversions.ToString(strFileName), " ") | Strings.InStr(Conversions.ToString(strFileName), ",")) != 0)
                return Conversions.ToString(("\"" + strFileName) + "\"");
            // Each InStr gives a position or 0, so OR-ing the two is nonzero exactly when a space
            // or a comma is present. A path like C:\My Data\ comes back wrapped in double quotes,
            // and C:\data comes back unchanged.
            return Conversions.ToString(strFileName);
        }
        /// <summary>
        /// Scans backwards from the last character and stops at the first dot or path separator, so
        /// only a dot in the final segment counts. "C:\out\data.lzh" gives "LZH", "C:\v1.0\data"
        /// meets the backslash first and gives "", and an empty name skips the loop and gives "".
        /// </summary>
        public string Extension(ref string strFileName)
        {
            string Extension = "";
            short intLoopCounter;
            var loopTo = (short)Strings.Len(strFileName);
            for (intLoopCounter = loopTo; intLoopCounter >= 1; intLoopCounter -= 1)
            {
                string strChar = Strings.Mid(strFileName, intLoopCounter, 1);
                if ((strChar ?? "") != ".")
                {
                    if ((strChar ?? "") == @"\" || (strChar ?? "") == "/")
                    {
                        break;
                    }
                }
                else
                {
                    // Takes everything after the dot and upper-cases it; a trailing dot, as in
                    // "name.", leaves nothing and returns "".
                    Extension = Strings.StrConv(Strings.Mid(strFileName, intLoopCounter + 1), VbStrConv.Uppercase, 0);
                    break;
                }
            }

            return Extension;
        }
        //圧縮先のﾊﾟｽ名の最後が\でなければ、\を追加処理
        private string AddDirSep(ref string strPathName)
        {
            // Trims trailing spaces, then adds a backslash unless one is already last: "C:\work "
            // gives "C:\work\". The ref argument is never reassigned, so callers must use the
            // return value.
            string strLastChar = Strings.Right(Strings.RTrim(strPathName), 1);
            if ((strLastChar ?? "") != @"\")
                return Strings.RTrim(strPathName) + @"\";
            return Strings.RTrim(strPathName);
        }
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        //指定の階層までのﾌｫﾙﾀﾞを作成
        private bool MakeDirs(ref string strDirs)
        {
            // Walks the path from just after the drive colon and, at each backslash, creates the
            // prefix up to it when Dir reports no such directory. For "C:\a\b" a backslash is
            // appended first, intFirstStep is 3, and the prefixes C:\, C:\a\ and C:\a\b\ are
            // checked in turn. Any exception, such as a refused MkDir, makes the result false.
            bool MakeDirsRet = default;
            try
            {
                if (Strings.Left(strDirs, 1) != @"\")
                    strDirs += @"\";

                int i;
                string strPath;
                // 判断を始める場所は指定のﾚﾍﾞﾙまで
                short intFirstStep = (short)(Strings.InStr(strDirs, @":", Microsoft.VisualBasic.CompareMethod.Binary) + 1);
                short intDirLength = (short)Strings.Len(strDirs);
                for (i = intFirstStep; i <= intDirLength; i++)
                {
                    if ((Strings.Mid(strDirs, i, 1) ?? "") == @"\")
                    {
                        strPath = Strings.Left(strDirs, i);
                        if (FileSystem.Dir(strPath, FileAttribute.Directory) == "")
                            FileSystem.MkDir(strPath);
                    }
                }

                MakeDirsRet = true;
            }
            catch (Exception)
            {
                MakeDirsRet = false;
            }

            return MakeDirsRet;
        }
        //パスの最後のﾌｧｲﾙ名のみを返却
        public string GetFileName(string strPath)
        {
            // Turns forward slashes into backslashes, then keeps dropping everything up to the
            // first backslash, or up to the first colon once no backslash is left, until neither
            // remains. "C:\a/b.txt" becomes "C:\a\b.txt", then "a\b.txt", then "b.txt"; "C:file"
            // gives "file"; a path ending in a backslash gives "".
            string GetFileName;
            short i;
            short intFind;
            string strTemp = strPath;
            // スラッシュを￥記号に変換
            short iFind = (short)Strings.Len(strTemp);
            for (i = 1; i <= iFind; i++)
            {
                if ((Strings.Mid(strTemp, i, 1) ?? "") == "/")
                    StringType.MidStmtStr(ref strTemp, i, 1, @"\");
            }

            while (true)
            {
                // 区切りを見つける
                intFind = (short)Strings.InStr(strTemp, @"\", Microsoft.VisualBasic.CompareMethod.Binary);
                // なかったら
                if (intFind == 0)
                    intFind = (short)Strings.InStr(strTemp, @":", Microsoft.VisualBasic.CompareMethod.Binary);
                // 最後の一片だったら
                if (intFind == 0)
                {
                    GetFileName = strTemp;
                    break;
                }
                // 右（一片つまり）だけを保持
                strTemp = Strings.Right(strTemp, Strings.Len(strTemp) - intFind);
            }

            return GetFileName;
        }
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public int ArchivePackFiles(string strArchiveFolder, string strOutPath, string strWorkDir, int lngOptionCheck, int lngFileCheck)
        {
            // Packs one file into an LZH archive. The checks run in a fixed order (output folder,
            // same-name archive, source file, work folder), and the first failure returns -1 with
            // its message in OutPut before anything is copied.
            int lngReturnValue = -1;
            string strArcFileName;
            string strCommandLine;
            bool blnBoolean;
            string strOldDir;
            string strTemp = "";
            string strOption;
            try
            {
                lngReturnValue = -1;
                blnBoolean = false;
                strArcFileName = "";
                strCommandLine = "";
                strOldDir = "";
                strTemp = "";
                strOption = "";
                strMsg = "";
                intType = 0;
                //***ｵﾌﾟｼｮﾝを判別する***
                if (lngOptionCheck == 0)
                {
                    // lngOptionCheck chooses -n1 when it is 0 and -n0 otherwise, and lngFileCheck
                    // chooses -jn when it is 0 and -c1 otherwise; for example, 0 and 1 give " -n1
                    // -c1 ".
                    if (lngFileCheck == 0)
                    {
                        //囲まない-jnを付加, 拡張子なし-n1を付加
                        strOption = @" -n1 -jn ";
                    }
                    else
                    {
                        //囲まない-jnを付加, 圧縮のみ-c1を付加
                        strOption = @" -n1 -c1 ";
                    }
                }
                else if (lngFileCheck == 0)
                {
                    //囲まない-jnを付加, 拡張子あり-n0を付加
                    strOption = @" -n0 -jn ";
                }
                else
                {
                    //囲まない-jnを付加, 圧縮のみ-c1を付加
                    strOption = @" -n0 -c1 ";
                }

                //指定された出力ﾌｧｲﾙ名に拡張子があるか判断
                if ((Extension(ref strOutPath) ?? "") == "")
                {
                    //拡張子がない場合はﾌｧｲﾙ名のみ取得
                    strArcFileName = GetFileName(strOutPath);

                    //圧縮先のﾊﾟｽ名
                    strOutPath = GetPathName(strOutPath);
                }
                else
                {
                    //拡張子がある場合はﾌｧｲﾙ名のみ取得
                    strArcFileName = Strings.Mid(GetFileName(strOutPath), 1, Strings.Len(GetFileName(strOutPath)) - 4);

                    //圧縮先のﾊﾟｽ名
                    strOutPath = GetPathName(strOutPath);
                }
                //保存先のﾌｵﾙﾀﾞが存在しない場合はｴﾗｰで返す
                blnBoolean = DirExists(strOutPath);
                // By this point strArcFileName carries no extension. When an extension is present,
                // four characters are cut from the file name, so "C:\out\backup.lzh" yields
                // "backup". strOutPath holds GetPathName's result for the same path.
                if ((blnBoolean == false))
                {
                    lngReturnValue = -1;
                    OutPut = ERROR_DIREXESTS_PRE_A;
                    return lngReturnValue;
                }
                //***同名ﾌｧｲﾙ確認***
                if (lngFileCheck == 0)
                {
                    //拡張子をつけて判断
                    blnBoolean = FileExists(AddDirSep(ref strOutPath) + strArcFileName + ".lzh");
                    // The same-name test runs only when lngFileCheck is 0; with any other value an
                    // existing archive of that name is not checked for here.
                    if ((blnBoolean == true))
                    {
                        lngReturnValue = -1;
                        OutPut = "指定された圧縮先に同名のLZHファイルが存在します。圧縮処理を中断します。";
                        return lngReturnValue;
                    }
                }
                // The source is tested after the output checks, so a missing output folder is
                // reported even when the source is missing as well.
                blnBoolean = FileExists(strArchiveFolder);
                // 圧縮するものが存在するか?
                if ((blnBoolean == false))
                {
                    //圧縮するﾌｧｲﾙが存在しない
                    lngReturnValue = -1;
                    OutPut = "指定されたファイルが存在しません。圧縮処理を中断します。";
                    return lngReturnValue;
                }
                //***処理開始***
                if ((strArchiveFolder ?? "") != "")
                {
                    //作業ﾌｫﾙﾀﾞの存在を判断
                    strWorkDir = AddDirSep(ref strWorkDir);
                    // The work folder already ends in a backslash here, so the copy target below
                    // is simply the work folder plus the file name.
                    blnBoolean = DirExists(strWorkDir);
                    if ((blnBoolean == false))
                    {
                        lngReturnValue = -1;
                        OutPut = ERROR_DIREXISTS_A;
                        return lngReturnValue;
                    }
                    //圧縮するﾌｧｲﾙの作業ﾌｫﾙﾀﾞへの移動
                    if (strWorkDir.EndsWith(@"\"))
                        FileSystem.FileCopy(strArchiveFolder, strWorkDir + GetFileName(strArchiveFolder));
                    else
                        FileSystem.FileCopy(strArchiveFolder, strWorkDir + @"\" + GetFileName(strArchiveFolder));
                    // The current directory is saved before it is changed, so it can be restored
                    // once the command has finished.
                    strOldDir = FileSystem.CurDir();
                    SetCurrentDirectory(AddQuotesToFN(strWorkDir));

                    BackGroundMode = false;
                    // Command layout: fixed switches, the option string, the quoted output folder
                    // with its backslash, the archive name, then GetPathName of the source
                    // followed by a backslash and a space, then the source file name. Each path
                    // goes through AddQuotesToFN, so spaces or commas do not split arguments.
                    strCommandLine = @"u -+ -a1 -x0 -f0 -y1 -jm2 -jp1 -gm1" + strOption + AddQuotesToFN(AddDirSep(ref strOutPath)) + AddQuotesToFN(strArcFileName) + @" " + AddQuotesToFN(GetPathName(strArchiveFolder)) + @"\ " + AddQuotesToFN(GetFileName(strArchiveFolder));
                    // This assignment runs the command; the ReturnCode test below reads its
                    // status.
                    CommandLine = strCommandLine;
                    // 成功すると0が返ってくる
                    if ((ReturnCode != 0))
                    {
                        strMsg = ErrString;
                        intType = (short)MsgBoxStyle.Exclamation;
                        OutPut = strMsg;
                        lngReturnValue = -1;
                    }
                    else
                    {
                        lngReturnValue = 0;
                    }
                    // The work copy is deleted and the directory restored whether the command
                    // succeeded or not, because both steps follow the status check.
                    FileSystem.Kill(strWorkDir + GetFileName(strArchiveFolder));
                    SetCurrentDirectory(strOldDir);
                }
                else
                {
                    OutPut = ERROR_INPUT;
                    lngReturnValue = -1;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を返します
            return lngReturnValue;
        }
        public int ArchivePackFolder(string strArchiveFolder, string strOutPath, string strWorkDir, int lngOptionCheck, int lngFileCheck)
        {
            // Packs a folder into an LZH archive. It uses the same check order as ArchivePackFiles
            // but tests the source with DirExists, copies the whole folder into the work folder
            // with Scripting.FileSystemObject, and deletes that copy afterwards.
            int lngReturnValue = -1;
            string strArcFileName;
            string strCommandLine;
            bool blnBoolean;
            string strOldDir;
            object objFileSystem;
            string strTemp = "";
            string strOption;
            // Holds the source path without a trailing backslash; both the command and the cleanup
            // below take the folder name from it.
            string strOriginalFolder = strArchiveFolder;
            try
            {
                lngReturnValue = -1;
                blnBoolean = false;
                strArcFileName = "";
                strCommandLine = "";
                strOldDir = "";
                strTemp = "";
                strOption = "";
                strMsg = "";
                intType = 0;
                //***ｵﾌﾟｼｮﾝを判別する***
                if (lngOptionCheck == 0)
                {
                    if (lngFileCheck == 0)
                    {
                        //囲まない-jnを付加, 拡張子なし-n1を付加
                        strOption = @" -n1 -jn ";
                    }
                    else
                    {
                        //囲まない-jnを付加, 圧縮のみ-c1を付加
                        strOption = @" -n1 -c1 ";
                    }
                }
                else if (lngFileCheck == 0)
                {
                    //囲まない-jnを付加, 拡張子あり-n0を付加
                    strOption = @" -n0 -jn ";
                }
                else
                {
                    //囲まない-jnを付加, 圧縮のみ-c1を付加
                    strOption = @" -n0 -c1 ";
                }

                //指定された出力ﾌｧｲﾙ名に拡張子があるか判断
                if ((Extension(ref strOutPath) ?? "") == "")
                {
                    //拡張子がない場合はﾌｧｲﾙ名のみ取得
                    strArcFileName = GetFileName(strOutPath);

                    //圧縮先のﾊﾟｽ名
                    strOutPath = GetPathName(strOutPath);
                }
                else
                {
                    //拡張子がある場合はﾌｧｲﾙ名のみ取得
                    strArcFileName = Strings.Mid(GetFileName(strOutPath), 1, Strings.Len(GetFileName(strOutPath)) - 4);

                    //圧縮先のﾊﾟｽ名
                    strOutPath = GetPathName(strOutPath);
                }
                //保存先のﾌｵﾙﾀﾞが存在しない場合はｴﾗｰで返す
                blnBoolean = DirExists(strOutPath);
                if ((blnBoolean == false))
                {
                    OutPut = ERROR_DIREXESTS_PRE_A;
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                //***同名ﾌｧｲﾙ確認***
                if (lngFileCheck == 0)
                {
                    // ﾌｧｲﾙの検索を実行
                    blnBoolean = FileExists(AddDirSep(ref strOutPath) + strArcFileName + ".lzh");
                    // 同名のﾌｧｲﾙが見つかったか?
                    if ((blnBoolean == true))
                    {
                        lngReturnValue = -1;
                        OutPut = "指定された圧縮先に同名のLZHファイルが存在します。圧縮処理を中断します。";
                        return lngReturnValue;
                    }
                }
                // 圧縮するﾌｵﾙﾀﾞが存在するか?
                blnBoolean = DirExists(strArchiveFolder);
                if ((blnBoolean == false))
                {
                    //指定されたﾌｫﾙﾀﾞが存在しない
                    lngReturnValue = -1;
                    OutPut = ERROR_FILE_EXISTS_A;
                    return lngReturnValue;
                }
                //***処理開始***
                if ((strArchiveFolder ?? "") != "")
                {
                    // Unlike ArchivePackFiles, the work folder is tested as given, without
                    // AddDirSep.
                    blnBoolean = DirExists(strWorkDir);
                    // 作業ﾌｫﾙﾀﾞは存在するか?
                    if ((blnBoolean == false))
                    {
                        //作業ﾌｫﾙﾀﾞが存在しない
                        lngReturnValue = -1;
                        OutPut = ERROR_DIREXISTS_A;
                        return lngReturnValue;
                    }
                    //圧縮するﾌｵﾙﾀﾞの末尾に\がついている場合は、外す
                    if (strArchiveFolder.EndsWith(@"\"))
                        strOriginalFolder = Strings.Left(strArchiveFolder, strArchiveFolder.Length - 1);
                    //OK --- ﾌｫﾙﾀﾞのｺﾋﾟｰ ---
                    objFileSystem = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("Scripting.FileSystemObject", ""));
                    // The destination is given with a trailing backslash, which
                    // FileSystemObject.CopyFolder treats as copying the source folder into it, so
                    // the copy lands at work folder plus folder name. The final true allows
                    // overwriting.
                    object[] argParameters = new object[] { strOriginalFolder, strWorkDir + @"\", true };
                    // Copy-back flags for the late-bound call: only the first argument may be
                    // written back, and the check below reads it back when the call changed it.
                    bool[] argbIsWriteDone = new bool[] { true, false, false };
                    NewLateBinding.LateCall(objFileSystem, null, "CopyFolder", argParameters, null, null, argbIsWriteDone, true);
                    if (argbIsWriteDone[0])
                    {
                        strOriginalFolder = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(argParameters[0]), typeof(string));
                    }

                    objFileSystem = null;
                    strOldDir = FileSystem.CurDir();
                    SetCurrentDirectory(AddQuotesToFN(strWorkDir));
                    BackGroundMode = false;
                    // The source is named as the folder plus "..\" and then the folder name with
                    // "\*.*". For "D:\src\proj" that gives D:\src\proj\..\ and proj\*.*, so the
                    // parent folder and the folder's own name go in as separate arguments.
                    strCommandLine = @"u -+ -a1 -f0 -jm2 -jp1 -x1 -r2 -d -gm1" + strOption + AddQuotesToFN(AddDirSep(ref strOutPath)) + AddQuotesToFN(strArcFileName) + @" " + AddQuotesToFN(AddDirSep(ref strOriginalFolder) + @"..\") + @" " + AddQuotesToFN(GetFileName(strOriginalFolder)) + @"\*.*";
                    CommandLine = strCommandLine;
                    if ((ReturnCode != 0))
                    {
                        strMsg = ErrString;
                        intType = (short)MsgBoxStyle.Exclamation;
                        OutPut = strMsg;
                        lngReturnValue = -1;
                    }
                    else
                    {
                        //圧縮に成功
                        lngReturnValue = 0;
                    }
                    objFileSystem = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("Scripting.FileSystemObject", ""));
                    // Removes the work copy at work folder plus folder name; the true argument
                    // makes FileSystemObject delete read-only files too.
                    NewLateBinding.LateCall(objFileSystem, null, "DeleteFolder", new object[] { AddDirSep(ref strWorkDir) + GetFileName(strOriginalFolder), true }, null, null, null, true);
                    objFileSystem = null;
                    SetCurrentDirectory(strOldDir);
                }
                else
                {
                    OutPut = ERROR_INPUT;
                    lngReturnValue = -1;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を返します
            return lngReturnValue;
        }
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public int ExtractFiles(string strExtractFile, string strExtractDir, string strWorkDir, int lngOptionCheck, int lngFileCheck)
        {
            // Extracts an LZH archive with the e command. ArchiveFile validates the file first,
            // then the work folder is checked, an empty response file is written there, the
            // command runs, and the response file is removed if it is still present.
            int lngReturnValue = -1;
            bool blnBoolean;
            string strOption;
            int intTmpFile;
            string strTmpFile;
            string strTemp = "";
            try
            {
                lngReturnValue = -1;
                blnBoolean = false;
                strTemp = "";
                strOption = "";
                strMsg = "";
                intType = 0;
                //***Lzhﾌｧｲﾙを開く***
                short intArcMode;
                string strArchiveFile = "";
                intArcMode = 0;
                bool blnReadOnlyFile = false;
                // ArchiveFile writes its own message to OutPut on failure, except for an empty
                // name, where -1 comes back with OutPut unchanged.
                blnBoolean = ArchiveFile(ref strExtractFile, ref intArcMode, ref strArchiveFile, ref blnReadOnlyFile);
                // ﾌｧｲﾙがなかったり、ｴﾗｰが出たらおしまい
                if ((blnBoolean == false))
                {
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                //***ｵﾌﾟｼｮﾝを判別する***
                blnBoolean = false;
                // The same choice as in the pack methods, with -jse2 added in all four cases.
                if (lngOptionCheck == 0)
                {
                    if (lngFileCheck == 0)
                    {
                        //囲まない-jnを付加, 拡張子なし-n1を付加
                        strOption = @" -n1 -jse2 -jn ";
                    }
                    else
                    {
                        //囲まない-jnを付加, 圧縮のみ-c1を付加
                        strOption = @" -n1 -c1 -jse2 ";
                    }
                }
                else if (lngFileCheck == 0)
                {
                    //囲まない-jnを付加, 拡張子あり-n0を付加
                    strOption = @" -n0 -jse2 -jn ";
                }
                else
                {
                    //囲まない-jnを付加, 圧縮のみ-c1を付加
                    strOption = @" -n0 -c1 -jse2 ";
                }
                //***一時ﾌｧｲﾙの作成***
                strWorkDir = AddDirSep(ref strWorkDir);
                blnBoolean = DirExists(strWorkDir);
                if ((blnBoolean == false))
                {
                    lngReturnValue = -1;
                    OutPut = ERROR_DIREXISTS_E;
                    return lngReturnValue;
                }
                // An empty response file named after the archive, with .tmp added so that it is
                // never the archive itself, is written into the work folder. It is then passed to
                // the DLL with "@" as its list-file argument, and it is deleted at the end.
                intTmpFile = FileSystem.FreeFile();
                strTmpFile = strWorkDir + GetFileName(strArchiveFile) + ".tmp";
                FileSystem.FileOpen(intTmpFile, strTmpFile, OpenMode.Output, OpenAccess.Default, OpenShare.LockReadWrite, -1);
                strTemp = null;
                // Printing a null value writes nothing before the line break, so the file holds a
                // single empty line.
                FileSystem.PrintLine(intTmpFile, new object[] { strTemp });
                FileSystem.FileClose(new int[] { intTmpFile });
                //***処理開始***
                // intArcMode is always 1 as it can only be set to 1 by ActionLhaFile, and the if statement above kills the function if ArchiveFile fails
                if (intArcMode != 1)
                {
                }
                else
                {
                    //Lzhﾌｧｲﾙなので
                    //引数の最後が\で終わってない場合は、\を付け加える
                    //strExtractDirはﾌｵﾙﾀﾞのつもりで渡される引数
                    if ((Strings.Right(strExtractDir, 1) ?? "") != @"\")
                        strExtractDir += @"\";
                    string strDir;
                    strDir = strExtractDir;
                    BackGroundMode = false;
                    // LZHファイルを展開(ver2.3Ⅺより-jseｵﾌﾟｼｮﾝを付加,指定した場所に存在するファイルは強制的に展開処理を中止)
                    CommandLine = @"e -+  -a1 -x0 -f0 -m1 -jp1 -gm1" + strOption + AddQuotesToFN(strArchiveFile) + @" " + AddQuotesToFN(AddDirSep(ref strDir)) + @" @" + AddQuotesToFN(strTmpFile);
                    if ((ReturnCode != 0))
                    {
                        strMsg = ErrString;
                        intType = (short)MsgBoxStyle.Exclamation;
                        OutPut = strMsg;
                        lngReturnValue = -1;
                    }
                    else
                    {
                        lngReturnValue = 0;
                    }
                }
                // The delete is guarded by FileExists, so a response file that is already gone
                // raises no error.
                if (FileExists(strTmpFile))
                    FileSystem.Kill(strTmpFile);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を返します
            return lngReturnValue;
        }
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public int ExtractAll(string strExtractFolder, string strExtractDir, string strWorkDir, int lngOptionCheck, int lngFileCheck)
        {
            // Follows the same flow as ExtractFiles. The command uses -d1 in place of -x0 and ends
            // with "*.*" after the response file, and the response file name is built from
            // strArcFile.
            int lngReturnValue = -1;
            string strDir;
            bool blnBoolean;
            string strOption;
            short intTmpFile;
            string strTmpFile;
            string strTemp = "";
            try
            {
                lngReturnValue = -1;
                blnBoolean = false;
                strDir = "";
                strOption = "";
                strTemp = "";
                strMsg = "";
                intType = 0;
                //***Lzhﾌｧｲﾙを開く***
                short intArcMode;
                string strArcFile = "";
                intArcMode = 0;
                bool blnReadOnlyFile = false;
                // ArchiveFile takes the name by ref but does not reassign it, so strExtractFolder
                // is still the caller's path afterwards.
                blnBoolean = ArchiveFile(ref strExtractFolder, ref intArcMode, ref strArcFile, ref blnReadOnlyFile);
                if ((blnBoolean == false))
                {
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                //***ｵﾌﾟｼｮﾝを判別する***
                blnBoolean = false;
                if (lngOptionCheck == 0)
                {
                    if (lngFileCheck == 0)
                    {
                        //囲まない-jnを付加, 拡張子なし-n1を付加
                        strOption = @" -n1 -jse2 -jn ";
                    }
                    else
                    {
                        //囲まない-jnを付加, 圧縮のみ-c1を付加
                        strOption = @" -n1 -c1 -jse2 ";
                    }
                }
                else if (lngFileCheck == 0)
                {
                    //囲まない-jnを付加, 拡張子あり-n0を付加
                    strOption = @" -n0 -jse2 -jn ";
                }
                else
                {
                    //囲まない-jnを付加, 圧縮のみ-c1を付加
                    strOption = @" -n0 -c1 -jse2 ";
                }
                //***一時ﾌｧｲﾙの作成***
                strWorkDir = AddDirSep(ref strWorkDir);
                blnBoolean = DirExists(strWorkDir);
                if ((blnBoolean == false))
                {
                    lngReturnValue = -1;
                    OutPut = ERROR_DIREXISTS_E;
                    return lngReturnValue;
                }
                intTmpFile = (short)FileSystem.FreeFile();
                strTmpFile = strWorkDir + GetFileName(strArcFile) + ".tmp";
                FileSystem.FileOpen(intTmpFile, strTmpFile, OpenMode.Output, OpenAccess.Default, OpenShare.LockReadWrite, -1);
                strTemp = null;
                FileSystem.PrintLine(intTmpFile, new object[] { strTemp });
                FileSystem.FileClose(new int[] { intTmpFile });
                //***処理開始***
                // can only be of value intArcMode = 1 as ArchiveFile will always return 1 to it
                if (intArcMode != 1)
                {
                }
                else
                {
                    //Lzhﾌｧｲﾙなので
                    //引数の最後が\で終わってない場合は、\を付け加える
                    //strExtractDirはﾌｵﾙﾀﾞのつもりで渡される引数
                    if ((Strings.Right(strExtractDir, 1) ?? "") != @"\")
                        strExtractDir += @"\";
                    strDir = strExtractDir;
                    BackGroundMode = false;
                    //LZHﾌｧｲﾙを展開(ver2.3Ⅺより-jseｵﾌﾟｼｮﾝを付加,指定した場所に存在するﾌｧｲﾙは強制的に展開処理を中止)
                    CommandLine = @"e -+  -a1 -d1 -f0 -m1 -jp1 -gm1" + strOption + AddQuotesToFN(strArcFile) + @" " + AddQuotesToFN(AddDirSep(ref strDir)) + @" @" + AddQuotesToFN(strTmpFile) + @" *.*";
                    if ((ReturnCode != 0))
                    {
                        strMsg = ErrString;
                        intType = (short)MsgBoxStyle.Exclamation;
                        OutPut = strMsg;
                        lngReturnValue = -1;
                    }
                    else
                    {
                        lngReturnValue = 0;
                    }
                }
                if (FileExists(strTmpFile))
                    FileSystem.Kill(strTmpFile);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を返します
            return lngReturnValue;
        }
        public int SearchArcFile(string strOpenFile, ref short intFileCount)
        {
            // Lists an LZH archive into mArcFileList. It returns 0 once ArchiveFile accepts the
            // file, even when SetArcFile then cannot open it; in that case intFileCount is 0 and
            // OutPut holds SetArcFile's message.
            int lngReturnValue = 0;
            string blnBoolean;
            string strTemp = "";
            try
            {
                lngReturnValue = 0;
                // blnBoolean is a string here: ArchiveFile's bool is stored as "True" or "False"
                // and turned back into a bool by ToBoolean below.
                blnBoolean = Conversions.ToString(false);
                strTemp = "";
                strMsg = "";
                intType = 0;
                short intArcMode;
                string strArchiveFile = "";
                intArcMode = 0;
                bool blnReadOnlyFile = false;
                string strTargetFile = Conversions.ToString(strOpenFile.Clone());
                blnBoolean = Conversions.ToString(ArchiveFile(ref strTargetFile, ref intArcMode, ref strArchiveFile, ref blnReadOnlyFile));
                // ﾌｧｲﾙがなかったり、ｴﾗｰが出たらおしまい
                if (!Conversions.ToBoolean(blnBoolean))
                {
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                // 書庫ﾌｧｲﾙは存在するので，
                //書庫ﾌｧｲﾙを開いてその中を調べる
                strTargetFile = Conversions.ToString(strArchiveFile.Clone());
                // intFileCount is written on this path alone; when ArchiveFile fails, the caller's
                // value stays as passed.
                intFileCount = SetArcFile(ref strTargetFile);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を設定
            return lngReturnValue;
        }
        public short SetArcFile(ref string strArcFile)
        {
            // Opens the archive, walks its entries with FindFirst and FindNext, appends one
            // formatted ArcFileList per entry and closes the handle. The return value is the
            // number of entries added, and the exception path returns the count reached so far.
            short SetArcFileRet;
            int lngHandle;
            INDIVIDUALINFO lpSubInfo;
            short intFileCount = 0;
            string strTemp;
            try
            {
                strTemp = "";
                strMsg = "";
                intType = 0;
                //(1)書庫ﾌｧｲﾙを開く
                lngHandle = UnlhaOpenArchive(mlnghWnd, Conversions.ToString(strArcFile.Clone()), 0);

                intFileCount = 0;
                // The list is reset to one empty slot before the handle is checked, so a failed
                // open or an empty archive leaves no entries from an earlier call.
                mArcFileList = new ArcFileList[1];
                if ((lngHandle == 0))
                {
                    strMsg = "'" + strArcFile + "' のﾊﾝﾄﾞﾙの取得に失敗しました\r";
                    intType = (short)MsgBoxStyle.Exclamation;
                    OutPut = strMsg;
                }
                else
                {
                    //lpSubInfoを初期化
                    lpSubInfo = new INDIVIDUALINFO();

                    // FindFirst returns 0 when an entry was found, so the loop body runs once for
                    // the first entry before FindNext is asked for more.
                    if ((UnlhaFindFirst(lngHandle, "*.*", ref lpSubInfo) == 0))
                    {
                        do
                        {
                            // Grows the array to count plus one while keeping the earlier entries,
                            // so each pass fills the new last slot.
                            mArcFileList = (ArcFileList[])Utils.CopyArray(mArcFileList, new ArcFileList[intFileCount + 1]);
                            ref ArcFileList fileEntry = ref mArcFileList[intFileCount];
                            // The name is the fixed character buffer cut at its first NUL.
                            fileEntry.strName = Strings.Left(new string(lpSubInfo.szFileName), Strings.InStr(new string(lpSubInfo.szFileName), "\0") - 1);
                            // Names containing / or \ are split: the path becomes GetPathName's
                            // result plus a backslash, and the name keeps only the part after the
                            // last separator, so "docs/a.txt" gets the name "a.txt". Names without
                            // a separator get a lone backslash as their path.
                            if ((Strings.InStr(fileEntry.strName, "/") | Strings.InStr(fileEntry.strName, @"\")) != 0)
                            {
                                fileEntry.strPath = GetPathName(fileEntry.strName) + @"\";
                                fileEntry.strName = GetFileName(fileEntry.strName);
                            }
                            else
                            {
                                fileEntry.strPath = @"\";
                            }

                            // "#,###" groups thousands, so 1234567 gives "1,234,567"; a size of 0
                            // gives an empty string because the format has no zero placeholder.
                            fileEntry.strOriginal = lpSubInfo.dwOriginalSize.ToString("#,###");
                            fileEntry.strPacked = lpSubInfo.dwCompressedSize.ToString("#,###");
                            // wRatio is in tenths of a percent: 456 becomes 45.6 and then "45.6%".
                            fileEntry.strRatio = Strings.Format(lpSubInfo.wRatio / 10.0, "0.0") + "%";
                            // Bits 9–15 of wDate hold years since 1980, bits 5–8 the month and
                            // bits 0–4 the day, in the packed DOS date layout. For example, 9386 =
                            // 18*512 + 5*32 + 10 gives "98/05/10", and 2024 gives "24". Each field
                            // is masked before dividing, so the division leaves no fraction.
                            fileEntry.strDate = Strings.Format(((lpSubInfo.wDate & 65024) / 512.0 + 80.0) % 100, "00") + "/" + Strings.Format((lpSubInfo.wDate & 480) / 32.0, "00") + "/" + Strings.Format(lpSubInfo.wDate & 31, "00");
                            // Time uses the packed DOS layout: bits 11–15 hold hours, bits 5–10
                            // minutes and bits 0–4 seconds halved. For 23151 = 11*2048 + 19*32 +
                            // 15 this gives "11:19:30". wTime is a short, but masking with an int
                            // constant clears the sign-extended high bits, so hours of 16 or more
                            // still decode.
                            fileEntry.strTime = Strings.Format((lpSubInfo.wTime & 63488) / 2048.0, "00") + ":" + Strings.Format((lpSubInfo.wTime & 2016) / 32.0, "00") + ":" + Strings.Format((lpSubInfo.wTime & 31) * 2, "00");
                            // Attribute text is the first four characters of the buffer,
                            // lower-cased.
                            fileEntry.strAttr = Strings.StrConv(Strings.Left(new string(lpSubInfo.szAttribute), 4), VbStrConv.Lowercase, 0);
                            fileEntry.strType = Strings.Left(new string(lpSubInfo.szMode), 5);
                            // The CRC is written in hex, padded with zeros and cut to its last
                            // four digits: 26 gives "1A" and then "001A".
                            fileEntry.strCRC = Strings.Right("0000" + Conversion.Hex(lpSubInfo.dwCRC), 4);
                            // 変数をﾘｾｯﾄ
                            lpSubInfo = new INDIVIDUALINFO();
                            intFileCount += 1;
                        }
                        while (UnlhaFindNext(lngHandle, ref lpSubInfo) == 0);
                    }

                    //書庫ﾌｧｲﾙを閉じる
                    UnlhaCloseArchive(lngHandle);
                }

                // When the open failed, the count is still 0 here, and the failure is reported in
                // OutPut.
                SetArcFileRet = intFileCount;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetArcFileRet = intFileCount;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を返します
            return SetArcFileRet;
        }
        //▲--------------------圧縮

        //▼--------------------zip圧縮解凍

        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        // 書庫展開のエントリ(追加Ver2.04Bより)
        public int ExtractAllZip(string strExtractFile, string strExtractDir, string strWorkDir, int lngFileCheck)
        {
            // Extracts a ZIP archive and keeps its folder structure. ExistsZipChk checks the file
            // and the work folder, the archive is copied into the work folder, ExtractZipFile runs
            // on that copy with flattening off, and the copy is deleted if present.
            bool blnBoolean;
            short intArcMode;
            string strTemp;
            string strChkFile;
            //返却値
            int lngReturnValue = -1;
            try
            {
                blnBoolean = false;
                intArcMode = 0;
                strTemp = "";
                strMsg = "";
                strChkFile = "";
                lngReturnValue = -1;
                // intArcMode is set to 1 by ArchiveZipFile when DotNetZip recognises the file; a
                // true result with any other mode is still rejected below.
                blnBoolean = ExistsZipChk(strExtractFile, strWorkDir, ref intArcMode);
                if ((blnBoolean == false))
                {
                    //Zipﾌｧｲﾙではない
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                else if (!(intArcMode == 1))
                {
                    //書庫ﾌｧｲﾙではない。
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                // The archive is copied into the work folder, with .tmp added so that the copy is
                // never the archive itself, and extracted from that copy. The copy is removed
                // afterwards.
                strChkFile = AddDirSep(ref strWorkDir) + GetFileName(strExtractFile) + ".tmp";
                FileSystem.FileCopy(strExtractFile, strChkFile);
                //***処理開始***
                //Zipﾌｧｲﾙを解凍
                blnBoolean = false;
                // The extraction folder gets a trailing backslash here. A lngFileCheck of 1
                // overwrites existing files, and any other value keeps them.
                blnBoolean = ExtractZipFile(strChkFile, AddDirSep(ref strExtractDir), lngFileCheck, false);
                if ((blnBoolean == true))
                    lngReturnValue = 0;
                else
                    lngReturnValue = -1;
                blnBoolean = false;
                blnBoolean = FileExists(strChkFile);
                if ((blnBoolean == true))
                    FileSystem.Kill(strChkFile);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を設定
            return lngReturnValue;
        }
        //zipﾌｧｲﾙであるかをﾁｪｯｸする
        private bool ArchiveZipFile(string strFileName, ref short intArcMode)
        {
            // Returns true and sets intArcMode to 1 when the file exists and ZipFile.IsZipFile
            // accepts it. An empty name returns false with no message; a missing file or a non-ZIP
            // file returns false with a message in OutPut, and intArcMode is then left as passed.
            strMsg = "";
            bool blnZipFile;
            bool blnBool = false;
            blnZipFile = false;
            if ((strFileName ?? "") == "")
                blnZipFile = false;
            else
            {
                blnBool = FileExists(strFileName);
                if ((blnBool == false))
                {
                    blnZipFile = false;
                    OutPut = ERROR_FILE_EXISTS;
                }
                else
                {
                    blnBool = false;
                    using (var lzipfile = new ZipFile())
                    {
                        // The decision comes from the static IsZipFile on the path itself.
                        blnBool = ZipFile.IsZipFile(strFileName);
                    }

                    if (blnBool == true)
                    {
                        //Zipﾌｧｲﾙです
                        intArcMode = 1;
                        blnZipFile = true;
                    }
                    else
                    {
                        blnZipFile = false;
                        strMsg = "'" + strFileName + "'\rは、圧縮ﾌｧｲﾙではありません。";
                        OutPut = strMsg;
                    }
                }
            }

            //返却値
            return blnZipFile;
        }
        private bool ExistsZipChk(string strFileName, string strWorkDir, ref short intArcMode)
        {
            //返却値
            bool blnZipFile;
            // Runs the ZIP check first, so a problem with the file is reported before a missing
            // work folder. The work folder gets a backslash only for its own existence test; the
            // caller's string is not changed.
            bool blnBool = false;
            blnZipFile = false;
            //Zipﾌｧｲﾙであるかﾁｪｯｸ
            blnBool = ArchiveZipFile(strFileName, ref intArcMode);
            if ((blnBool == false))
            {
                blnZipFile = false;
            }
            else
            {
                //解凍に進める
                strWorkDir = AddDirSep(ref strWorkDir);
                blnBool = false;
                blnBool = DirExists(strWorkDir);
                if ((blnBool == false))
                {
                    blnZipFile = false;
                    OutPut = ERROR_DIREXISTS_E;
                }
                else
                {
                    blnZipFile = true;
                }
            }

            return blnZipFile;
        }
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public int ExtractFileZip(string strExtractFile, string strExtractDir, string strWorkDir, int lngFileCheck)
        {
            // Same flow as ExtractAllZip, but ExtractZipFile is called with flattening on, so each
            // file lands directly in strExtractDir, which is passed without adding a backslash.
            bool blnBoolean;
            short intArcMode;
            string strTemp;
            string strChkFile;
            //返却値
            int lngReturnValue = -1;
            try
            {
                blnBoolean = false;
                intArcMode = 0;
                strTemp = "";
                strMsg = "";
                strChkFile = "";
                lngReturnValue = -1;
                blnBoolean = ExistsZipChk(strExtractFile, strWorkDir, ref intArcMode);
                if ((blnBoolean == false))
                {
                    //Zipﾌｧｲﾙではない
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                else if (!(intArcMode == 1))
                {
                    //書庫ﾌｧｲﾙではない
                    lngReturnValue = -1;
                    return lngReturnValue;
                }

                strChkFile = AddDirSep(ref strWorkDir) + GetFileName(strExtractFile) + ".tmp";
                FileSystem.FileCopy(strExtractFile, strChkFile);

                //***処理開始***
                //Zipﾌｧｲﾙを解凍
                blnBoolean = false;
                blnBoolean = ExtractZipFile(strChkFile, strExtractDir, lngFileCheck, true);
                if ((blnBoolean == true))
                    lngReturnValue = 0;
                else
                    lngReturnValue = -1;

                blnBoolean = false;
                blnBoolean = FileExists(strChkFile);
                if ((blnBoolean == true))
                    FileSystem.Kill(strChkFile);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を設定
            return lngReturnValue;
        }

        //Zip圧縮エントリ(Ver2.04Bより)
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public int ArchivePackFilesZip(string strArchiveFolder, string strOutPath, string strWorkDir, int lngFileCheck)
        {
            // Zips one file. The archive name is the output path with its extension dropped and
            // .zip added, so "C:\out\backup.lzh" produces backup.zip in GetPathName's folder. The
            // source is copied into the work folder, zipped from there at the archive root, and
            // the copy is deleted whatever MakeZipFile returned.
            string strArcFileName;
            bool blnBoolean;
            string strTemp;
            //返却値
            int lngReturnValue = -1;
            try
            {
                strArcFileName = "";
                blnBoolean = false;
                strTemp = "";
                lngReturnValue = -1;
                //***対象ﾌｧｲﾙの存在を確認する***
                strArcFileName = Path.GetFileNameWithoutExtension(strOutPath);
                // 圧縮先のパス名
                strOutPath = GetPathName(strOutPath);
                //保存先のﾌｵﾙﾀﾞが存在しない場合はｴﾗｰで返す
                blnBoolean = DirExists(strOutPath);
                if ((blnBoolean == false))
                {
                    lngReturnValue = -1;
                    OutPut = ERROR_DIREXESTS_PRE_A;
                    return lngReturnValue;
                }
                //***同名ﾌｧｲﾙ確認***
                if (lngFileCheck == 0)
                {
                    // The same-name test for the .zip runs only when lngFileCheck is 0.
                    blnBoolean = false;
                    // ﾌｧｲﾙの検索
                    blnBoolean = FileExists(AddDirSep(ref strOutPath) + strArcFileName + ".zip");
                    // 同名ﾌｧｲﾙは在るか?
                    if ((blnBoolean == true))
                    {
                        lngReturnValue = -1;
                        OutPut = ERROR_SAME_NAME;
                        return lngReturnValue;
                    }
                }
                // 圧縮するものが存在するか?
                blnBoolean = false;
                blnBoolean = FileExists(strArchiveFolder);
                if ((blnBoolean == false))
                {
                    //ﾌｧｲﾙが存在しない
                    lngReturnValue = -1;
                    OutPut = ERROR_FILE_EXISTS_A;
                    return lngReturnValue;
                }
                //***処理開始***
                if ((strArchiveFolder ?? "") != "")
                {
                    strWorkDir = AddDirSep(ref strWorkDir);
                    blnBoolean = false;
                    blnBoolean = DirExists(strWorkDir);
                    // 作業ﾌｫﾙﾀﾞは存在するか?
                    if ((blnBoolean == false))
                    {
                        lngReturnValue = -1;
                        OutPut = ERROR_DIREXISTS_A;
                        return lngReturnValue;
                    }
                    //圧縮するﾌｧｲﾙの作業ﾌｫﾙﾀﾞへのｺﾋﾟｰ
                    FileSystem.FileCopy(strArchiveFolder, strWorkDir + GetFileName(strArchiveFolder));
                    // zipファイルを作成
                    // true が返ってきたとき、生成成功
                    // false が返ってきたとき、生成失敗
                    blnBoolean = false;
                    // The third argument 1 selects AddFile, so the archive holds the one file at
                    // its root with no folder part.
                    blnBoolean = MakeZipFile(strWorkDir + GetFileName(strArchiveFolder), AddDirSep(ref strOutPath) + strArcFileName + ".zip", 1);
                    if ((blnBoolean == true))
                        lngReturnValue = 0;
                    else
                        lngReturnValue = -1;

                    // Deleting the work copy follows the result check, so it happens on success
                    // and failure alike.
                    FileSystem.Kill(strWorkDir + GetFileName(strArchiveFolder));
                }
                else
                {
                    OutPut = ERROR_INPUT;
                    lngReturnValue = -1;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            return lngReturnValue;
        }
        //Zipﾌｧｲﾙの作成ｻﾌﾞﾙｰﾁﾝ（intArcType 0:ﾌｫﾙﾀﾞ 1:ﾌｧｲﾙ）
        private bool MakeZipFile(string strArchiveFolder, string strOutPath, int intArcType)
        {
            //返却値
            bool blnProcessResult = false;
            // Builds a new archive and saves it to strOutPath. Any exception, from a missing
            // source to a failed Save, gives false with ex.Message in OutPut rather than the
            // Code/Reason text used elsewhere.
            strMsg = "";
            try
            {
                using (var lzipfile = new ZipFile())
                {
                    // A threshold of -1 turns off DotNetZip's parallel deflate, so entries are
                    // compressed on the calling thread.
                    lzipfile.ParallelDeflateThreshold = -1;
                    // Entry names are always written in Shift_JIS, the same encoding that the
                    // listing and extraction methods use to read them back.
                    lzipfile.AlternateEncoding = System.Text.Encoding.GetEncoding("shift_jis");
                    lzipfile.AlternateEncodingUsage = ZipOption.Always;
                    // intArcType 0 adds the folder's contents under the archive root; any other
                    // value adds a single file at the root.
                    if (intArcType == 0)
                        lzipfile.AddDirectory(strArchiveFolder, "");
                    else
                        lzipfile.AddFile(strArchiveFolder, "");
                    lzipfile.Save(strOutPath);
                }

                blnProcessResult = true;
            }
            catch (Exception ex)
            {
                strMsg = ex.Message;
                OutPut = strMsg;
                blnProcessResult = false;
            }

            return blnProcessResult;
        }
        public int ArchivePackFolderZip(string strArchiveFolder, string strOutPath, string strWorkDir, int lngFileCheck)
        {
            // Zips a folder through a copy. After the output, same-name, source and work-folder
            // checks, FileSystemObject copies the folder into the work folder, MakeZipFile packs
            // that copy with its contents at the archive root, and the copy is deleted. For
            // "D:\src\proj\" and a work folder W:\work, the trailing backslash is removed and
            // W:\work\proj is both zipped and then removed.
            int lngReturnValue = -1;
            object objFileSystem;
            string strArcFileName;
            bool blnBoolean;
            string strTemp;
            try
            {
                //返却値
                lngReturnValue = -1;
                strArcFileName = "";
                blnBoolean = false;
                strTemp = "";
                strArcFileName = Path.GetFileNameWithoutExtension(strOutPath);
                strOutPath = GetPathName(strOutPath);
                blnBoolean = DirExists(strOutPath);
                if ((blnBoolean == false))
                {
                    OutPut = ERROR_DIREXESTS_PRE_A;
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                // ***同名ﾌｧｲﾙ確認***
                if (lngFileCheck == 0)
                {
                    blnBoolean = false;
                    blnBoolean = FileExists(AddDirSep(ref strOutPath) + strArcFileName + ".zip");
                    if ((blnBoolean == true))
                    {
                        OutPut = ERROR_SAME_NAME;
                        lngReturnValue = -1;
                        return lngReturnValue;
                    }
                }
                // ***対象ﾌｫﾙﾀﾞの存在を確認する***
                blnBoolean = false;
                blnBoolean = DirExists(strArchiveFolder);
                if ((blnBoolean == false))
                {
                    OutPut = ERROR_FILE_EXISTS_A;
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                if ((strArchiveFolder ?? "") != "")
                {
                    blnBoolean = false;
                    // The work folder is tested as given; AddDirSep is applied only when the copy
                    // and zip paths are built.
                    blnBoolean = DirExists(strWorkDir);
                    if ((blnBoolean == false))
                    {
                        OutPut = ERROR_DIREXISTS_A;
                        lngReturnValue = -1;
                        return lngReturnValue;
                    }
                    // 圧縮するﾌｫﾙﾀﾞの末尾に\がついている場合は、外す
                    if (strArchiveFolder.EndsWith(@"\"))
                        strArchiveFolder = Strings.Left(strArchiveFolder, strArchiveFolder.Length - 1);
                    // OK --- ﾌｫﾙﾀﾞのｺﾋﾟｰ ---
                    objFileSystem = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("Scripting.FileSystemObject", ""));
                    object[] argParameters = new object[] { strArchiveFolder, AddDirSep(ref strWorkDir), true };
                    bool[] argbIsWriteDone = new bool[] { true, false, false };
                    // argbIsWriteDone lets the late-bound call write back the first argument
                    // alone; when it does, strArchiveFolder is refreshed from it.
                    NewLateBinding.LateCall(objFileSystem, null, "CopyFolder", argParameters, null, null, argbIsWriteDone, true);
                    if (argbIsWriteDone[0])
                        strArchiveFolder = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(argParameters[0]), typeof(string));
                    objFileSystem = null;
                    blnBoolean = false;
                    blnBoolean = MakeZipFile(AddDirSep(ref strWorkDir) + GetFileName(strArchiveFolder), AddDirSep(ref strOutPath) + strArcFileName + ".zip", 0);
                    if ((blnBoolean == true))
                        lngReturnValue = 0;
                    else
                        lngReturnValue = -1;

                    // 作業ﾌｫﾙﾀﾞのｺﾋﾟｰを削除する
                    objFileSystem = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("Scripting.FileSystemObject", ""));
                    // The true argument forces deletion of read-only files in the work copy; this
                    // runs whether zipping succeeded or not.
                    NewLateBinding.LateCall(objFileSystem, null, "DeleteFolder", new object[] { AddDirSep(ref strWorkDir) + GetFileName(strArchiveFolder), true }, null, null, null, true);
                    objFileSystem = null;
                }
                else
                {
                    OutPut = ERROR_INPUT;
                    lngReturnValue = -1;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            return lngReturnValue;
        }

        public int SearchArcFileZip(string strOpenFile, ref short intFileCount)
        {
            // Lists a ZIP archive into mArcFileList, reading names as Shift_JIS. Directory entries
            // are skipped and only file entries are counted; intFileCount and the 0 result are set
            // only after the whole archive has been read.
            int lngReturnValue = -1;
            short intArcMode;
            string strTemp;
            try
            {
                lngReturnValue = -1;
                intArcMode = 0;
                strTemp = "";

                if (!ArchiveZipFile(strOpenFile, ref intArcMode))
                {
                    lngReturnValue = -1;
                    return lngReturnValue;
                }
                // Zipを開いて調べる
                short i = 0;
                using (var lzipfile = new ZipFile(strOpenFile, System.Text.Encoding.GetEncoding("shift_jis")))
                {
                    foreach (ZipEntry lzipentry in lzipfile)
                    {
                        // The array is resized to i+1 for every entry, directories included. Since
                        // i only grows for files, a directory adds an empty slot that the next
                        // file fills; if the archive ends with directories, one slot beyond
                        // intFileCount stays empty.
                        mArcFileList = (ArcFileList[])Utils.CopyArray(mArcFileList, new ArcFileList[i + 1]);
                        if (lzipentry.IsDirectory == false)
                        {
                            // A name with "/" is split into its folder part ending in \; an entry at
                            // the root gets "\", as in the LZH list.
                            if ((Strings.InStr(lzipentry.FileName, "/") != 0))
                                mArcFileList[i].strPath = GetPathName(lzipentry.FileName) + @"\";
                            else
                                mArcFileList[i].strPath = @"\";
                            // The name keeps only the part after the last separator, through
                            // GetFileName.
                            mArcFileList[i].strName = GetFileName(lzipentry.FileName);
                            i += 1;
                        }
                    }
                }

                intFileCount = i;
                lngReturnValue = 0;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                lngReturnValue = -1;
                strTemp = "Code=" + Conversions.ToString(Information.Err().Number) + " Reason=" + Information.Err().Description;
                OutPut = strTemp;
                ProjectData.ClearProjectError();
            }

            //関数の返却値を返します
            return lngReturnValue;
        }
        //Zipの解凍ｻﾌﾞﾙｰﾁﾝ
        private bool ExtractZipFile(string strExtractFile, string strExtractDir, int lngFileCheck, bool blnExtractMode)
        {
            //返却値
            bool blnProcessResult;
            // Opens the archive with Shift_JIS names and extracts every entry into strExtractDir;
            // blnExtractMode true drops the stored folders. A lngFileCheck of 1 overwrites
            // silently, and any other value, 0 or 2 alike, keeps existing files. Exceptions give
            // false with ex.Message in OutPut.
            strMsg = "";
            blnProcessResult = false;
            try
            {
                using (var lzipfile = new ZipFile(strExtractFile, System.Text.Encoding.GetEncoding("shift_jis")))
                {
                    // ﾌｫﾙﾀﾞ構成を無視して展開するか
                    lzipfile.FlattenFoldersOnExtract = blnExtractMode;
                    // 強制上書き確認
                    if ((lngFileCheck == 1))
                        lzipfile.ExtractAll(strExtractDir, ExtractExistingFileAction.OverwriteSilently);
                    else
                        lzipfile.ExtractAll(strExtractDir, ExtractExistingFileAction.DoNotOverwrite);
                }

                blnProcessResult = true;
            }
            catch (Exception ex)
            {
                strMsg = ex.Message;
                OutPut = strMsg;
                blnProcessResult = false;
            }

            return blnProcessResult;
        }
        //▲--------------------zip圧縮解凍

        private struct ArcFileList
        {
            /// <summary>
            /// Each field is display text prepared by SetArcFile; SearchArcFileZip fills only
            /// strName and strPath.
            /// </summary>
            public string strName;
            /// <summary>
            /// Folder part ending in a backslash, or a lone backslash for an entry at the root.
            /// </summary>
            public string strPath;
            public string strOriginal;
            public string strPacked;
            public string strRatio;
            public string strDate;
            public string strTime;
            public string strAttr;
            public string strType;
            public string strCRC;
        }

        private struct INDIVIDUALINFO
        {
            /// <summary>
            /// Receives one entry from UnlhaFindFirst or UnlhaFindNext. Fields follow in declared
            /// order, since C# structs are sequential by default, and with no CharSet given the
            /// char arrays marshal as ANSI, one byte per character.
            /// </summary>
            public int dwOriginalSize;
            public int dwCompressedSize;
            public int dwCRC;
            public int uFlag;
            public int uOSType;
            /// <summary>
            /// Ratio in tenths of a percent, divided by 10 in SetArcFile.
            /// </summary>
            public short wRatio;
            /// <summary>
            /// Packed DOS date and time, decoded by masking and dividing in SetArcFile.
            /// </summary>
            public short wDate;
            public short wTime;
            /// <summary>
            /// Fixed-size text buffers: SetArcFile cuts the name at its first NUL and takes fixed
            /// prefixes of the attribute and mode buffers.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 513)]
            [VBFixedString(513)]
            public char[] szFileName;
            /// <summary>
            /// Sits between szFileName and szAttribute and takes up its 3 characters, so the
            /// buffers after it start at the positions that follow.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
            [VBFixedString(3)]
            public char[] dummy1;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            [VBFixedString(8)]
            public char[] szAttribute;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            [VBFixedString(8)]
            public char[] szMode;
        }
    }
}
