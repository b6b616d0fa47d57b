namespace AppConfig
{
    /// <summary>
    /// Values compared across the program: the web service's success code, and the status that
    /// marks a row once its details were handled (UpdateRowState), which 清理选中记录 removes.
    /// </summary>
    class Constant
    {
        public static readonly string CHECKSUCCESS = Resources2.LocalStrings.GetString(98);
        public const string NULLCHAR = "";
    }
}
