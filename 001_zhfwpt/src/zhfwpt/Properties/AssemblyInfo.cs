using System.Reflection;

// log4net reads its settings from the program's config file.
[assembly: log4net.Config.XmlConfigurator(Watch = true)]
[assembly: AssemblyTitle("我帮开票")]
[assembly: AssemblyProduct("我帮开票")]
[assembly: AssemblyVersion("1.0.2.0")]
