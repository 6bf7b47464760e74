// Scripting.FileSystemObject (Microsoft Scripting Runtime, scrrun.dll) の代替 (stand-in)。
// COM の無い Mono で、パートが呼ぶメンバだけを System.IO で行う。
// 型として (FileSystemObject / FileSystemObjectClass / IFileSystem3) も、
// CreateObject("Scripting.FileSystemObject") (ProgId で探される) からも同じクラスを使う。
// エラーは Visual Basic の Err と同じ番号になる例外で返す (53 ファイルが見つからない、76 パスが見つからない、70 書込み禁止)。
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Scripting
{
    public interface IFileSystem3
    {
        bool FileExists(string FileSpec);
        bool FolderExists(string FolderSpec);
        void DeleteFile(string FileSpec, bool Force = false);
        void CopyFolder(string Source, string Destination, bool OverWriteFiles = true);
        void DeleteFolder(string FolderSpec, bool Force = false);
    }

    [ProgId("Scripting.FileSystemObject")]
    public class FileSystemObject : IFileSystem3
    {
        public bool FileExists(string FileSpec) => File.Exists(FileSpec);

        public bool FolderExists(string FolderSpec) => Directory.Exists(FolderSpec);

        /// <summary>
        /// FileSpec is taken as one literal path, so a name with wildcards is reported as not
        /// found, whereas the Scripting Runtime's DeleteFile deletes every file that matches.
        /// </summary>
        public void DeleteFile(string FileSpec, bool Force = false)
        {
            if (!File.Exists(FileSpec)) throw new FileNotFoundException("File not found", FileSpec);
            Unlock(FileSpec, Force);
            File.Delete(FileSpec);
        }

        /// <summary>Destination が \ で終わればその中へ Source と同じ名前で、そうでなければ Destination という名前でコピーする。</summary>
        public void CopyFolder(string Source, string Destination, bool OverWriteFiles = true)
        {
            // Wildcards in Source are not expanded here either, unlike the Scripting Runtime's
            // CopyFolder.
            var src = Source.TrimEnd('\\', '/');
            if (!Directory.Exists(src)) throw new DirectoryNotFoundException("Path not found: " + Source);
            var dst = Destination.EndsWith("\\") || Destination.EndsWith("/") ? Path.Combine(Destination, Path.GetFileName(src)) : Destination;
            Copy(new DirectoryInfo(src), dst, OverWriteFiles);
        }

        public void DeleteFolder(string FolderSpec, bool Force = false)
        {
            var dir = FolderSpec.TrimEnd('\\', '/');
            if (!Directory.Exists(dir)) throw new DirectoryNotFoundException("Path not found: " + FolderSpec);
            foreach (var f in Directory.GetFiles(dir, "*", SearchOption.AllDirectories)) Unlock(f, Force);
            Directory.Delete(dir, true);
        }

        private static void Copy(DirectoryInfo src, string dst, bool overwrite)
        {
            Directory.CreateDirectory(dst);
            foreach (var f in src.GetFiles()) f.CopyTo(Path.Combine(dst, f.Name), overwrite);
            foreach (var d in src.GetDirectories()) Copy(d, Path.Combine(dst, d.Name), overwrite);
        }

        // 読取り専用のファイルは Force のときだけ消す
        private static void Unlock(string file, bool force)
        {
            var attr = File.GetAttributes(file);
            if ((attr & FileAttributes.ReadOnly) == 0) return;
            if (!force) throw new UnauthorizedAccessException("Permission denied: " + file);
            File.SetAttributes(file, attr & ~FileAttributes.ReadOnly);
        }
    }

    public class FileSystemObjectClass : FileSystemObject
    {
    }
}
