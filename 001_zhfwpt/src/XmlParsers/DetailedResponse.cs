namespace XmlParsers
{
    /// <summary>
    /// Log-in reply. Fields in reply order: validity flag, validity message, message-server URL,
    /// dispatcher URL, queue name (the terminal's booking id), QR content, and a seventh that no
    /// caller reads.
    /// </summary>
    internal class DetailedResponse : BasicResponse
    {
        protected string field5 = "";
        protected string field6 = "";
        protected string field7 = "";

        public void SetField5(string value) { field5 = value; }

        public void SetField6(string value) { field6 = value; }

        public void SetField7(string value) { field7 = value; }

        public string GetIsValid() { return field1; }

        public string GetValidMsg() { return field2; }

        public string GetMessageServer() { return field3; }

        public string GetDispatcherServer() { return field4; }

        public string GetTermYyId() { return field5; }

        public string GetQrCodeContent() { return field6; }
    }
}
