// Stand-in for the Scripting runtime's FileSystemObject (a Windows COM component that can't be had here):
// only GetFile and the File members NorviTro reads, backed by System.IO.
namespace Scripting {
    public class FileSystemObject {
        /// <summary>Throws FileNotFoundException for a missing path, as the COM component raises an error.</summary>
        public File GetFile(string path) {
            var info = new System.IO.FileInfo(path);
            if (!info.Exists) throw new System.IO.FileNotFoundException("File not found", path);
            return new File(info);
        }
    }

    public class File {
        private readonly System.IO.FileInfo info;
        internal File(System.IO.FileInfo info) { this.info = info; }
        public string Name { get { return info.Name; } }
        public long Size { get { return info.Length; } }
    }
}
