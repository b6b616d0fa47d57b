/*
 * Reads and writes string values in one INI file through the Win32 private-profile functions, with
 * the file path fixed when the object is constructed.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace zhfwpt
{
    /// <summary>
    /// 向INI文件中写入内容,操作INI文件
    /// 操作INI文件
    /// </summary>
    public class ClsIniUtil
    {

        //声明ini文件的写操作函数 WritePrivateProfileString()  
        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);

        //声明ini文件的读操作函数 GetPrivateProfileString()  
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

        private string FilePath; //INI文件名 

        /// <summary>
        /// 使用指定路径的INI文件
        /// </summary>
        public ClsIniUtil(string path)
        {
            // Under Win32 profile rules, a path without a folder part is resolved in the Windows
            // directory, not the working directory.
            this.FilePath = path;
        }

        /// <summary>
        /// 写INI文件
        /// </summary>
        /// <param name="section">配置节点名称</param>
        /// <param name="key">键</param>
        /// <param name="value">值</param>
        public void WriteValue(string section, string key, string value)
        {
            // The result of the native call is discarded, so this method reports nothing back to
            // the caller.
            WritePrivateProfileString(section, key, value, this.FilePath);
        }

        /// <summary>
        /// 读取INI文件
        /// </summary>
        /// <param name="section">配置节点名称</param>
        /// <param name="key">键</param>
        /// <returns>返回键值</returns>
        public string ReadValue(string section, string key)
        {
            // The buffer holds 255 characters; longer values come back cut short, and a missing
            // section or key yields the empty default.
            StringBuilder temp = new StringBuilder(255);
            GetPrivateProfileString(section, key, "", temp, 255, FilePath);
            return temp.ToString();
        }

    }
}
