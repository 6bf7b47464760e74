/*
 * Path helpers for NDLC020: the existence tests pass straight to File and Directory, and
 * GetPathName cuts a path at its last separator.
 */
using System.IO;

namespace CALNONOR
{
    public partial class NDLC020
    {
        //ﾌｧｲﾙが存在するか
        private bool FileExists(string strPath)
        {
            return File.Exists(strPath);
        }
        //ﾌｫﾙﾀﾞが存在するか（末尾の\は有っても無くてもよい）
        private bool DirExists(string strPath)
        {
            return Directory.Exists(strPath);
        }
        //パスのﾌｫﾙﾀﾞ部分を返却（末尾の\は付けない。区切りは\と/のどちらでもよい）
        public string GetPathName(string strPath)
        {
            // Either separator counts, so C:\a/b.txt gives C:\a, and a bare name with no separator
            // gives an empty string.
            int intFind = System.Math.Max(strPath.LastIndexOf('\\'), strPath.LastIndexOf('/'));
            if (intFind < 0)
                return "";
            return strPath.Substring(0, intFind);
        }
    }
}
