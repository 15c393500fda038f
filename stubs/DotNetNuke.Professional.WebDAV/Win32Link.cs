// Stand-in for the WebDAV helper library: builds a plain Windows shell link (.lnk) whose relative path is the file's address.
using System;
using System.IO;
using System.Text;

namespace DotNetNuke.Professional.WebDAV
{
    public partial class Win32Link
    {
        private string _title;
        private string _filePath;
        private string _folderPath;

        public void setWebfile(string title, string filePath, string folderPath)
        {
            _title = title;
            _filePath = filePath;
            _folderPath = folderPath;
        }

        public byte[] getBytes()
        {
            using (var stream = new MemoryStream())
            using (var writer = new BinaryWriter(stream))
            {
                // ShellLinkHeader: size, CLSID, flags HasName | HasRelativePath | HasWorkingDir | IsUnicode.
                writer.Write(0x4C);
                writer.Write(new Guid("00021401-0000-0000-C000-000000000046").ToByteArray());
                writer.Write(0x04 | 0x08 | 0x10 | 0x80);
                writer.Write(new byte[76 - 24]);
                WriteString(writer, _title);
                WriteString(writer, _filePath);
                WriteString(writer, _folderPath);
                writer.Write(0);
                writer.Flush();
                return stream.ToArray();
            }
        }

        private static void WriteString(BinaryWriter writer, string value)
        {
            value = value ?? string.Empty;
            writer.Write((ushort)value.Length);
            writer.Write(Encoding.Unicode.GetBytes(value));
        }
    }
}
