/*
 * Looks up the icon Windows associates with a file extension and returns it as PNG data, either
 * printed as a Base64 data URI or written to a file. Main matches the whole argument list against
 * a few fixed shapes, makes sure the extension begins with a dot, and passes it to SysFileInfo.
 * SysFileInfo gets an icon handle from the shell, copies it into a managed Icon, frees the handle,
 * then encodes the copy as PNG. The icon is large unless "-s" is given, in which case false is
 * passed for isLargeIcon.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;

namespace icon
{
    internal class Program
    {
        /// <summary>
        /// Each branch requires an exact argument count, so an extra or missing argument falls
        /// through to the error message at the end.
        /// </summary>
        private static void Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("\r\n请输入 icon -h 查看帮助\r\n");

                return;
            }

            if (args.Length == 1 && args[0] == "-h")
            {
                Console.WriteLine("\r\n获取系统关联图标\r\n");

                Console.WriteLine("用法: (扩展名可以带\".\"或不带,例如 .zip 或 zip)\r\n");

                Console.WriteLine("    icon -b zip\r\n");
                Console.WriteLine("    icon -b -s .zip\r\n");
                Console.WriteLine("    icon -f zip -o c:\\1.png\r\n");

                Console.WriteLine("参数:\r\n");
                Console.WriteLine("    -b\t\t输出 Base64 字符串\r\n");
                Console.WriteLine("    -f\t\t保存为图片文件,成功返回1,失败返回0\r\n");
                Console.WriteLine("    -o\t\t保存路径(绝对路径)\r\n");
                Console.WriteLine("    -s\t\t获取小图标(16*16),默认(32*32)\r\n");

                return;
            }

            if (args.Length == 2 && args[0] == "-b")
            {
                // A bare "zip" becomes ".zip", while ".zip" is kept as it is.
                string ext = args[1].StartsWith(".") ? args[1] : "." + args[1];
                Console.Write(SysFileInfo.IconToBase64(ext));
                return;
            }

            // Only the order "-f", extension, "-o", path is accepted here. The five-argument form
            // with "-s" is handled further down.
            if (args.Length == 4 && args[0] == "-f" && args[2] == "-o")
            {
                string path = args[Array.IndexOf(args, "-o") + 1];
                string ext = args[1].StartsWith(".") ? args[1] : "." + args[1];
                Console.Write(SysFileInfo.IconToFile(ext, path));
                return;
            }

            // "-b", "-s" and the extension may come in any order. The first argument that is
            // neither flag becomes the extension, so "icon -s zip -b" yields ".zip".
            if (args.Length == 3 && Array.IndexOf(args, "-b") >= 0 && Array.IndexOf(args, "-s") >= 0 && Array.IndexOf(args, "-f") < 0)
            {
                string ext = "";
                for (int i = 0; i < args.Length; i++)
                {
                    if (args[i] != "-b" && args[i] != "-s" && args[i] != "-f")
                    {
                        ext = args[i].StartsWith(".") ? args[i] : "." + args[i];
                        break;
                    }
                }
                Console.Write(SysFileInfo.IconToBase64(ext, false));
                return;
            }

            // With five arguments, "-o" and the path after it are skipped in this scan, so they
            // may stand before the extension too.
            if (args.Length == 5 && Array.IndexOf(args, "-f") >= 0 && Array.IndexOf(args, "-s") >= 0 && Array.IndexOf(args, "-b") < 0 && Array.IndexOf(args, "-o") >= 0)
            {
                // The path is the argument right after the first "-o".
                string path = args[Array.IndexOf(args, "-o") + 1];

                string ext = "";
                for (int i = 0; i < args.Length; i++)
                {
                    // For example, with "-o c:\1.png -s zip -f", index 0 is "-o", index 1 is the
                    // path, index 2 is "-s", and index 3 gives ".zip".
                    if (args[i] != "-b" && args[i] != "-s" && args[i] != "-f" && args[i] != "-o" && i != Array.IndexOf(args, "-o") + 1)
                    {
                        ext = args[i].StartsWith(".") ? args[i] : "." + args[i];
                        break;
                    }
                }

                Console.Write(SysFileInfo.IconToFile(ext, path, false));
                return;
            }



            
            Console.WriteLine("\r\n参数错误! 请输入 icon -h 查看帮助\r\n");
        }
    }






    /// <summary>
    /// Both encoders call GetIcon, render the result through a Bitmap, and dispose every object
    /// they create.
    /// </summary>
    internal class SysFileInfo
    {
        private const uint SHGFI_ICON = 0x000000100;
        private const uint SHGFI_LARGEICON = 0x000000000; // get large icon                         
        private const uint SHGFI_SMALLICON = 0x000000001;// get small icon            
        /// <summary>
        /// This flag makes the shell work out the icon from the name's extension, so no file with
        /// that name has to exist.
        /// </summary>
        private const uint SHGFI_USEFILEATTRIBUTES = 0x000000010;// use passed dwFileAttribute                            

        /// <summary>
        /// Sequential layout keeps hIcon first, which is where the shell writes the handle.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        private struct SHFILEINFO
        {
            public IntPtr hIcon; //返回该文件的图标句柄
            public int iIcon;
        }

        [DllImport("Shell32.dll", EntryPoint = "SHGetFileInfo", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern IntPtr SHGetFileInfo(
                string pszPath,
                uint dwFileAttributes, ref SHFILEINFO psfi, uint cbFileInfo, uint uFlags);

        /// <summary>
        /// The two branches differ only in the size flag. The caller must dispose the returned
        /// Icon.
        /// </summary>
        public static Icon GetIcon(string fileName, bool isLargeIcon = true)
        {
            var shfi = new SHFILEINFO();
            if (isLargeIcon)
            {
                SHGetFileInfo(fileName, 0, ref shfi,
                              (uint)Marshal.SizeOf(shfi), SHGFI_ICON | SHGFI_USEFILEATTRIBUTES | SHGFI_LARGEICON);
            }
            else
            {
                SHGetFileInfo(fileName, 0, ref shfi,
                              (uint)Marshal.SizeOf(shfi), SHGFI_ICON | SHGFI_USEFILEATTRIBUTES | SHGFI_SMALLICON);
            }

            // Icon.FromHandle does not take ownership of the handle, so the clone is made before
            // DestroyIcon. Returning the uncloned Icon would leave it tied to a freed handle.
            var myIcon = (Icon.FromHandle(shfi.hIcon).Clone()) as Icon;
            DestroyIcon(shfi.hIcon); //释放资源
            return myIcon;
        }


        [DllImport("User32.dll", EntryPoint = "DestroyIcon")]
        private static extern int DestroyIcon(IntPtr hIcon); //销毁图标句柄                              


        /// <summary>
        /// The data URI prefix lets the result be used directly as an image source.
        /// </summary>
        public static string IconToBase64(string ext, bool isLargeIcon = true)
        {
            using (Icon icon = GetIcon(ext, isLargeIcon))
            using (Bitmap bitmap = icon.ToBitmap())
            using (MemoryStream ms = new MemoryStream())
            {
                bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                byte[] arr = new byte[ms.Length];
                // Save leaves the position at the end of the stream. Without rewinding, Read would
                // copy nothing and the array would stay zero-filled.
                ms.Position = 0;
                ms.Read(arr, 0, (int)ms.Length);
                ms.Close();

                return "data:image/png;base64," + Convert.ToBase64String(arr);
            }
        }




        /// <summary>
        /// Write errors produce 0 instead of an exception, and Main prints the number. PNG encoding
        /// happens before the try, so a failure there is not turned into 0.
        /// </summary>
        public static int IconToFile(string ext, string path, bool isLargeIcon = true)
        {
            using (Icon icon = GetIcon(ext, isLargeIcon))
            using (Bitmap bitmap = icon.ToBitmap())
            using (MemoryStream ms = new MemoryStream())
            {
                bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                byte[] arr = new byte[ms.Length];
                ms.Seek(0,SeekOrigin.Begin);
                ms.Read(arr, 0, Convert.ToInt32(ms.Length));
                ms.Close();

                try
                {
                    // 判断文件夹是否存在
                    FileInfo fileInfo = new FileInfo(path);
                    // Missing parent folders are created, so a path into a new folder still
                    // succeeds.
                    if (!Directory.Exists(fileInfo.DirectoryName))
                    {
                        Directory.CreateDirectory(fileInfo.DirectoryName);
                    }

                    // FileMode.Create overwrites any existing file at the path.
                    FileStream fs = new FileStream(path, FileMode.Create);
                    fs.Write(arr, 0, arr.Length);
                    fs.Close();

                    return 1;
                }
                catch
                {
                    // Any failure while creating the folder or writing the file ends up here.
                    return 0;
                }
 
            }
        }


    }
}
