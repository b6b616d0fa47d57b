namespace XmlParsers
{
    /// <summary>
    /// One update file: its name (the download URL) and value (its version), then three fields no
    /// caller reads.
    /// </summary>
    internal class ResponseItem : BasicResponse
    {
        protected string field5 = "";

        public void SetField5(string value) { field5 = value; }

        public string GetName() { return field1; }

        public string GetValue() { return field2; }
    }
}
