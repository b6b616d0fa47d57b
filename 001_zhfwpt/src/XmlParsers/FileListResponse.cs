using System.Collections.Generic;

namespace XmlParsers
{
    /// <summary>
    /// Update-file list reply: one ResponseItem per child of the list node.
    /// </summary>
    internal class FileListResponse : BasicResponse
    {
        private readonly List<ResponseItem> items = new List<ResponseItem>();

        public List<ResponseItem> GetItems() { return items; }
    }
}
