/*
 * Process-wide settings held as public mutable static strings, read directly by other classes;
 * most start empty, while ChannelId and AppVersion carry defaults.
 */
using System;

namespace AppConfig
{
    class AppSettings
    {
        public static String BrokerUri = "";
        public static String UserName = "";
        public static String MessageServer = "";
        public static String ServerHost = "";

        public static String ClientId = "";
        public static String QrCodeUrl = "";
        public static String ChannelId = "gwdc";
        public static String ProductName = "";
        public static String SearchKey = "";
        public static String AppVersion = "1.0.2.0";
    }
}
