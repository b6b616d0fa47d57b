// Stand-in for the program's hidden string table (Resources2.LocalStrings). It holds no text and
// decodes nothing: every id stands as the token ".//s<id>".
namespace Resources2
{
    public static class LocalStrings
    {
        public static string GetString(int id)
        {
            return ".//s" + id;
        }
    }
}
