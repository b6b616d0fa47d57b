namespace XmlParsers
{
    /// <summary>
    /// Notice reply. The first two fields are the published version and its update flag; the
    /// other six are read from the reply but used by no caller.
    /// </summary>
    internal class ExtendedResponse : DetailedResponse
    {
        protected string field8 = "";

        public void SetField8(string value) { field8 = value; }

        public string GetVersion() { return field1; }

        public string GetUpdateFlag() { return field2; }
    }
}
