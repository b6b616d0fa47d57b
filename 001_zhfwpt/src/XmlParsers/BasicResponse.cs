namespace XmlParsers
{
    /// <summary>
    /// A web-service reply: return code and message, then the fields ResponseParser sets when the
    /// code is the success value. Everything starts empty, so a failed parse reads as "".
    /// </summary>
    internal class BasicResponse
    {
        private string returnCode = "";
        private string returnMessage = "";
        protected string field1 = "";
        protected string field2 = "";
        protected string field3 = "";
        protected string field4 = "";

        public void SetReturnCode(string value) { returnCode = value; }

        public void SetReturnMessage(string value) { returnMessage = value; }

        public string GetReturnCode() { return returnCode; }

        public string GetMsg() { return returnMessage; }

        public void SetField1(string value) { field1 = value; }

        public void SetField2(string value) { field2 = value; }

        public void SetField3(string value) { field3 = value; }

        public void SetField4(string value) { field4 = value; }
    }
}
